' Builds a summary of sales to buyers with no registration number for the report period, grouped
' by state and tax rate, and writes it into dtMain. The routine reads limits from parameter2 and
' can ask the user which document kinds to include. It then refills the scratch table temp with
' each tax name, rate and type, and runs a union query chosen by prjname. Rows come back sorted by
' state, rate and tax name. A first pass adds one dtMain row per state-and-rate run. A second pass
' fills those rows through pmsCalTaxAmt, nets out matched credit notes, and puts the totals in row
' 1.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
#Region "DATA TABLE GAMBHAR"


    ''' <summary>
    ''' Group rows are appended to dtMain, but the second pass writes them from index 3 onward. So
    ''' dtMain must already hold exactly three rows for the two to line up, and row 1 takes the
    ''' totals. prjname picks the source tables (PMS or JMS, TRA, HMS). useCusParty shows the
    ''' document-kind picker, and b2cscdnr turns on credit-note netting for PMS and JMS. The
    ''' FromDate and ToDate arguments are overwritten below, so they do not affect the result.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR3_ChangeForCess_12062019_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional useCusParty As Boolean = True, Optional b2cscdnr As Boolean = False)

        ' With this in effect, a statement that raises an error is skipped and execution carries
        ' on. A failed query therefore leaves its table as it was, and the loops still run.
        On Error Resume Next

        Dim dtReg As New DataTable
        Dim dtReg1 As New DataTable
        Dim dtunreg As New DataTable

        Dim mdr As DataRow

        Dim iGrossTotal As Double
        Dim ajcess As Double
        Dim iGrandTotal As Double
        Dim iTotal As Double
        Dim ajcesscr As Double
        Dim ajdbl2 As Double
        Dim ajdbl1 As Double
        Dim ajdbl191 As Double
        Dim ajdbl4 As Double
        Dim ajdbl31 As Double
        Dim ajdbl3 As Double
        Dim UnBlkLMT As Double

        Dim aji11 As Integer
        Dim aji5 As Integer
        Dim aji6 As Integer
        Dim aji7 As Integer
        Dim ajg As Integer
        Dim ajI111 As Integer

        Dim ajs1 As String
        Dim ajs3 As String
        Dim ajs4 As String
        Dim ajs5 As String
        Dim ajs6 As String
        Dim ajs7 As String
        Dim ajs30 As String
        Dim ajs16 As String
        Dim ajs201 As String
        Dim ajs31 As String
        Dim ajs32 As String
        Dim ajs25 As String
        Dim ajs26 As String
        Dim ajs39 As String
        Dim ajs40 As String
        Dim ajs12 As String
        Dim ajs33 As String
        Dim ajs8 As String
        Dim ajs9 As String
        Dim ajs10 As String
        Dim ajs11 As String
        Dim ajs14 As String
        Dim ajs13 As String
        Dim ajs251 As String

        Dim dtpjstr As New DataTable
        Dim dtPjStructure As New DataTable
        Dim dtPjParty As New DataTable
        Dim dtPjcompany As New DataTable
        Dim dtTaxPlan1 As New DataTable
        Dim dtCredit As New DataView
        Dim dttemp4 As New DataTable

        Dim ajs15 As String
        Dim ajs18 As String
        Dim ajs17 As String

        ' Set to 1 only through b2cscdnr. It decides whether the credit-note query is built and
        ' dtA4 filled. aji4 marks, per source row, whether a matching credit must be subtracted.
        Dim iNonComposite As Integer = 0
        Dim aji4 As Boolean = False

        If b2cscdnr = True Then
            iNonComposite = 1
        End If

        ' The whole tax plan, and below its structure table, are handed to pmsCalTaxAmt for every
        ' source row.
        dtpjstr = pmsFillTable("Select * from taxplan", asCon)
        ajs1 = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtunreg = pmsFillTable(ajs1, asCon)
        ' UnBlkLMT is the gross limit for buyers outside the company's state. The parameter value
        ' is used only when it parses above zero. A missing row, or a zero or non-numeric value,
        ' falls back to 250000.
        If dtunreg.Rows.Count > 0 Then
            If Val(dtunreg.Rows(0).Item("ugross")) > 0 Then
                UnBlkLMT = dtunreg.Rows(0).Item("ugross")
                dtunreg.Dispose()
            Else
                UnBlkLMT = 250000
            End If
        Else
            UnBlkLMT = 250000
        End If
        dtPjStructure = pmsFillTable("select * from taxplanstructure", asCon)
        ' The party table feeds asFilterParty when each pmsCalTaxAmt result is parsed.
        dtPjParty = pmsFillTable("select * from Party", asCon)
        ' Rows(0) of Company supplies the home state code that every query below compares with the
        ' buyer's state, so this table needs at least one row.
        dtPjcompany = pmsFillTable("select * from Company", asCon)
        Dim strunionSale As String = ""

        ' The report period comes from the shared P_Dt1 and P_Dt2 values, replacing the arguments.
        ' Every date filter below uses these.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2
        Dim pjCusTye As Integer = 1
        ajs30 = ""
        aji11 = 0
        ' When useCusParty is set, JK_LoadCusparty shows a picker for the document kinds listed
        ' after the |SL| marker in ajs3. The ticked grid rows decide which queries join the union.
        ' For PMS, JMS and TRA, row 0 alone gives pjCusTye 1 and row 1 alone gives 2. Both ticked
        ' gives 3, and neither ticked leaves the default 1.
        If useCusParty Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                ajs3 = "|SL|SALE,TRANSFEROUT"
                ajs4 = "Select All"
                ajs5 = "1000"
                ajs6 = "1"

                JK_ModCusparty.JK_LoadCusparty(ajs3, 1, ajs4, ajs5, ajs6, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' If the picker reports JK_Close, the routine exits before temp or dtMain is
                ' touched.
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' The checkboxes must be read before Close is called below. Example: both rows
                ' ticked gives 3, which later unions the sale and transfer-out queries.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    pjCusTye = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        pjCusTye = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        pjCusTye = 2
                    End If
                End If
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "TRA" Then
                ajs3 = "|SL|BILL,CONSIGNMENT"
                ajs4 = "Select All"
                ajs5 = "1000"
                ajs6 = "1"

                JK_ModCusparty.JK_LoadCusparty(ajs3, 1, ajs4, ajs5, ajs6, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    pjCusTye = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        pjCusTye = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        pjCusTye = 2
                    End If
                End If
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then
                ajs3 = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                ajs4 = "Select All"
                ajs5 = "1000"
                ajs6 = "1"

                JK_ModCusparty.JK_LoadCusparty(ajs3, 1, ajs4, ajs5, ajs6, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' For HMS, aji11 adds 4 for checkout, 2 for restaurant and 1 for food and service,
                ' so 6 means checkout plus restaurant. Nothing ticked is treated as 7, all three.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then 'CHECKOUT
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then  'RES
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then 'F&S
                            aji11 = 7 'CHK + RES+ F&S
                        Else
                            aji11 = 6 'CHK + RES
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then 'F&S
                            aji11 = 5 'CHK + F&S
                        Else
                            aji11 = 4 'CHK
                        End If
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then 'RES
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then 'F&S
                            aji11 = 3 'F&S + RES
                        Else
                            aji11 = 2 'RES
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then 'F&S
                            aji11 = 1
                        Else 'ALL
                            aji11 = 7
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            End If
        Else
            ' Without the picker, each project uses a fixed choice: sales only for PMS, JMS and
            ' TRA, and all three hotel sources for HMS.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                pjCusTye = 1
            ElseIf UCase(prjname) = "HMS" Then
                aji11 = 7 'CHK + RES+ F&S
            End If
        End If

        ' dtTaxPlan receives the combined source rows for the chosen project, and dtA4 the
        ' credit-note lines used for netting.
        Dim ajcnt1 As Integer = 0
        Dim dtTaxPlan As New DataTable
        Dim dtA4 As New DataTable
        Dim dttemp As New DataTable
        Dim dttemp1 As New DataTable

        ' temp is emptied before being refilled, so the rate lookup reflects only the current tax
        ' plan. The delete goes through pmsFillTable like the queries do.
        ajs1 = "delete * from temp"
        dttemp = pmsFillTable(ajs1, asCon)
        Dim ajsa2() As String
        ' Accounts with no GSTTYPE 1 structure row contribute their full percent. Accounts that
        ' have one (the next query) contribute half, so a percent of 18 becomes 9. The union
        ' yields one row per distinct tax name, rate and type, and that rate is the grouping value
        ' used throughout.
        ajs1 = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        ajs3 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        dttemp = pmsFillTable(ajs1 & " union all " & ajs3, asCon)
        For ajcnt1 = 0 To dttemp.Rows.Count - 1
            ' Each row becomes a temp record: dstring holds the tax name, ddouble the rate and
            ' dinteger the type. Detail lines store a tax name in their tax field, which is how
            ' the report queries join to temp.
            ajs1 = "insert into temp(dstring,ddouble,dinteger) values ('" & dttemp.Rows(ajcnt1).Item(0).ToString & "'," & dttemp.Rows(ajcnt1).Item(1) & "," & dttemp.Rows(ajcnt1).Item(2) & ")"
            dttemp1 = pmsFillTable(ajs1, asCon)
        Next
        ' This copy of temp, with each tax name's account attached, is passed to pmsCalTaxAmt only
        ' when a matched credit line is costed.
        ajs1 = "Select temp.*,Taxplan.account from temp left join Taxplan on temp.dstring=Taxplan.taxname"
        dtTaxPlan1 = pmsFillTable(ajs1, asCon)
        dttemp.Dispose()
        dttemp1.Dispose()
        ' Each branch builds dtTaxPlan with its own columns. The loops below read StateName,
        ' StateCode, ddouble, InvNo, doctype and the costing fields by name, so every source query
        ' has to supply them.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then 'PMS
            ' Selects sale lines to buyers with no bstno, grouped per invoice, product, batch, tax
            ' name and price so that quantities, tax and discounts are summed. Home-state invoices
            ' need only a positive gross; others must have gross at or below UnBlkLMT, so with the
            ' default an out-of-state invoice of 300000 is left out. The temp.dinteger <> 4 test
            ' also drops lines with no temp match, because a null never passes it.
            ajs7 = "SELECT  'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " _
            & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, sum(saledetail.quantity) as quantity , " _
            & " sum(saledetail.freequantity) as freequantity , sum(saledetail.repqty) as repqty , saledetail.taxper, sum(saledetail.tax) as tax, " _
            & " sale.orderno, sale.orderdate, saledetail.discountper, sum(saledetail.discountrs) as discountrs, sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as " _
            & " ReverseChargeBasis, temp.ddouble, temp.dinteger" _
               & " FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" _
               & " LEFT JOIN product ON saledetail.pno1 = product.pno1) " _
          & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON saledetail.taxper = temp.dstring where (party.bstno IS NULL OR " _
          & " party.bstno = '') and iif((Party.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),sale.gross > 0,sale.gross <= " & UnBlkLMT & ") and saledetail.quantity > 0 " _
          & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
          & " and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null) and temp.dinteger <> 4 " _
          & " group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper, " _
         & " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype, temp.ddouble , temp.dinteger"


            ' Same shape for transfer-out documents, with an empty series name. Only documents
            ' whose postinginaccount is -1, the Access value for true, are included.
            ajs30 = " SELECT  'T' as doctype,transferout.invno,'' as seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, transferout.gross, product.pno1 as ProductCode, " _
            & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, sum(transferoutdetail.quantity) as quantity," _
            & " sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, sum(transferoutdetail.tax) as tax, " _
            & " transferout.orderno, transferout.orderdate, transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, sum(transferoutdetail.DisForNet) as DisForNet, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as " _
            & " ReverseChargeBasis, temp.ddouble, temp.dinteger" _
               & " FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" _
               & " LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) " _
          & " LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring where (party.bstno IS NULL OR " _
          & " party.bstno = '') and iif((Party.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),transferout.gross > 0,transferout.gross <= " & UnBlkLMT & ") and transferoutdetail.quantity > 0 and transferout.postinginaccount=-1 and transferoutdetail.quantity > 0 and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
          & "  and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null) and temp.dinteger <> 4 " _
          & " group by transferout.invno,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, transferout.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper, " _
         & " transferout.orderno, transferout.orderdate, transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype, temp.ddouble , temp.dinteger"


            If iNonComposite = 1 Then 'Credit
                ' Selects credit-note lines for unregistered buyers. The SALE- or TOUT- prefix is
                ' cut from RetInvno so it equals the original invoice number. The same expression
                ' joins the original sale, whose gross is then checked against the home-state and
                ' UnBlkLMT rule. ProductCode, batchno, taxper, StateCode and StateName are kept so
                ' each credit can be matched to a sale row below.
                ajs251 = " SELECT product.ITC AS ITC, credit.CSNO as no1, 1 as tp, 'CREDIT' AS DocType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " _
            & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, sum(creditdetail.quantity) as quantity, " _
            & " sum(creditdetail.quantityfree) as freequantity, sum(creditdetail.qtyrepl) as repqty, creditdetail.taxtype as taxper, sum(creditdetail.taxamount) as tax, " _
            & " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, iif(mid(creditdetail.RetInvno, 1, 5)='SALE-' OR mid(creditdetail.RetInvno, 1, 5)='TOUT-',Mid(creditdetail.RetInvno, 6, Len(creditdetail.RetInvno)),creditdetail.RetInvno) AS RetInvno, creditdetail.RetInvDate, " _
            & " creditdetail.MRP, 0 as NetRate,sum(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " _
               & " FROM ((((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" _
               & " LEFT JOIN product ON creditdetail.pno1 = product.pno1) " _
          & " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) " _
          & " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno)) LEFT JOIN temp ON creditdetail.taxtype = temp.dstring where (party.bstno IS NULL OR " _
          & " party.bstno = '') and iif((Party.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),sale.gross > 0,sale.gross <= " & UnBlkLMT & ") and creditdetail.quantity > 0 " _
          & " and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & ajs15 & " " & ajs18 & " " & ajs17 & "   or product.gstProdCategory is null ) " _
          & " group by product.ITC, credit.CSNO,credit.INVMODE, credit.creditno , credit.creditdate, credit.pcode , party.pname, " _
          & " party.bstno, party.STATECODE, " _
          & " StateMaster.StateName, credit.gross, creditdetail.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, creditdetail.batchno, " _
                  & "  creditdetail.taxtype , creditdetail.discountper, creditdetail.rate1 , creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate2, creditdetail.mrp,creditdetail.RetInvno, creditdetail.RetInvDate,party.partytype,party.pancardno,party.Aadhaarno,unit.unitname, temp.ddouble"
                ' dtA4 is filled only here and only when b2cscdnr is set, so credit netting
                ' happens only for PMS and JMS.
                dtA4 = pmsFillTable(ajs251 & " order by  party.STATECODE,StateName, temp.ddouble,creditdetail.taxtype", asCon)
            End If
            ' 1 selects sales, 2 selects transfer-outs, and 3 combines both in one union.
            If pjCusTye = 3 Then
                strunionSale = ajs7 & " union all " & ajs30
            ElseIf pjCusTye = 2 Then
                strunionSale = ajs30
            ElseIf pjCusTye = 1 Then
                strunionSale = ajs7
            End If
            ' Sorting by state code, state name, rate and tax name keeps every row of one
            ' state-and-rate group together, which the two passes below rely on.
            dtTaxPlan = pmsFillTable(strunionSale & " order by party.STATECODE,StateName, ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "TRA" Then
            'adjustment case on Tax Amount Checking
            Dim amtupto5 As Integer = 0
            ' amtupto5 is a lower gross bound: every TRA document must have gross above it,
            ' whatever its state. It stays 0 when the parameter row is missing or blank.
            dtReg = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If dtReg.Rows.Count > 0 Then
                If dtReg.Rows(0).Item("FieldValue1").ToString <> "" Then
                    amtupto5 = Val(dtReg.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                amtupto5 = 0
            End If
            dtReg.Dispose()

            Dim tper5 As Integer = 5
            ' tper5 is a whole-number percent, default 5, used for untaxed bills and consignments.
            ' Half of it is the rate they are grouped under.
            dtReg = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If dtReg.Rows.Count > 0 Then
                If dtReg.Rows(0).Item("FieldValue1").ToString <> "" Then
                    tper5 = Val(dtReg.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                tper5 = 5
            End If
            dtReg.Dispose()
            ' Selects TRA bills that carry a tax plan (taxper <> 0), one distinct row per bill and
            ' detail values. The buyer's name and registration come from address3 and faxno,
            ' aliased to PartyName and bstno. gtotal is TaxAmountOn when it is set and positive,
            ' otherwise total.
            ajs7 = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " _
         & " StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax, " _
         & " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, temp.ddouble , temp.dinteger" _
            & " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" _
              & " LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno) " _
         & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON sale.TAXPLAN = temp.dstring where (party.faxno IS NULL OR " _
                & " party.faxno = '') and iif((Party.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),sale.gross > " & amtupto5 & ", sale.gross > " & amtupto5 & " and sale.gross <= " & UnBlkLMT & ") and sale.taxper<>0 " _
                & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "

            ' Val(tper5 / 2) uses floating division, so the default 5 gives 2.5. The first tax
            ' name at that percent, in name order, is then assigned to untaxed bills.
            ajs1 = " select distinct taxname from taxplan where percent=" & Val(tper5 / 2) & " order by taxname"
            dtReg1 = pmsFillTable(ajs1, asCon)
            Dim ajtaxname As String = ""
            ' If no tax plan has that percent, ajtaxname stays blank and the untaxed rows still
            ' group under the halved rate.
            If dtReg1.Rows.Count > 0 Then ajtaxname = dtReg1.Rows(0).Item("taxname").ToString

            ' Selects TRA bills with taxper = 0. They get ajtaxname, the rate tper5 / 2 and type 0
            ' directly rather than through a join to temp, so the type-4 exclusion does not apply
            ' to them.
            ajs25 = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " _
         & " StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & ajtaxname & "'" _
         & "  AS TAXPER, saledetail.tax, " _
         & " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, " & Val(tper5 / 2) & " as ddouble , 0 as dinteger" _
            & " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" _
              & " LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " _
              & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " _
         & " where (party.faxno IS NULL OR " _
                & " party.faxno = '') and iif((Party.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),sale.gross > " & amtupto5 & ",sale.gross > " & amtupto5 & " and sale.gross <= " & UnBlkLMT & ") and sale.taxper=0 " _
                & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            'chalan In Missing

            ajs16 = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " _
         & " StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax, " _
         & " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, temp.ddouble , temp.dinteger" _
            & " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " _
         & " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring where (party.faxno IS NULL OR " _
                & " party.faxno = '') and iif((Party.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),chalan.rtotal > " & amtupto5 & ", chalan.rtotal > " & amtupto5 & " and chalan.rtotal <= " & UnBlkLMT & ") and chalan.billno='0' and chalan.taxper<>0 " _
                & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "

            ' Selects unbilled consignments (billno '0') with no tax plan and assigns them the
            ' same fallback tax name and rate as untaxed bills. The ajs16 query above covers
            ' consignments that do carry a tax plan.
            ajs32 = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " _
         & " StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, '" & ajtaxname & "'" _
         & "  AS TAXPER, 0 as tax, " _
         & " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, " & Val(tper5 / 2) & " as ddouble , 0 as dinteger" _
            & " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " _
         & " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " _
         & " where (party.faxno IS NULL OR " _
                & " party.faxno = '') and iif((Party.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),chalan.rtotal > " & amtupto5 & ", chalan.rtotal > " & amtupto5 & " and chalan.rtotal <= " & UnBlkLMT & ") and chalan.billno='0' and chalan.taxper=0" _
                & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "
            ' Bills use ajs7 and ajs25, consignments use ajs16 and ajs32, and 3 unions all four.
            If pjCusTye = 3 Then
                strunionSale = ajs7 & " union all " & ajs25 & " union all " & ajs16 & " union all " & ajs32
            ElseIf pjCusTye = 2 Then
                strunionSale = ajs16 & " union all " & ajs32
            ElseIf pjCusTye = 1 Then
                strunionSale = ajs7 & " union all " & ajs25
            End If

            ' Uses the same ordering as the other branches, so each state-and-rate group is
            ' contiguous.
            dtTaxPlan = pmsFillTable(strunionSale & " order by party.STATECODE,StateName, ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "HMS" Then
            'Hotel

            ajs16 = "SELECT  'C' as doctype,'CHKOUT-' & Checkout.CheckOutNo as invno , Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, checkin.statecode AS STATECODE, " _
            & " StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity, " _
            & " 0 as freequantity, checkoutdetail.TaxPer,  checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,temp.ddouble , temp.dinteger" _
            & " FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo)" _
            & " LEFT JOIN room ON checkoutdetail.roomno = room.roomno) " _
            & " LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring where (checkin.bstno IS NULL OR checkin.bstno='') and iif((checkin.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),Checkout.gross > 0,Checkout.gross <= " & UnBlkLMT & ") and Checkout.CheckOutDate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
            & " and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "


            ' Selects restaurant bill lines, with 'RES-' added to the bill number so it never
            ' equals a checkout or food-and-service number in the same union.
            ajs201 = " SELECT  'R' as doctype,'RES-' & restaurentbill.Billno as invno , restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE, " _
            & " StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity,  " _
            & " 0  as freequantity, RestaurentBilldetail.taxper,  RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger" _
            & " FROM (((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno)" _
            & " LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno) " _
            & " left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring where (restaurentbill.bstno IS NULL OR restaurentbill.bstno='') and iif((restaurentbill.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),RestaurentBill.gross > 0,RestaurentBill.gross <= " & UnBlkLMT & ") " _
            & " AND restaurentbill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' Selects the food lines of food-and-service bills, tagged F1. The F2 query below
            ' reads the service lines of the same bills.
            ajs31 = " SELECT  'F1' as doctype,'F&S-' & FoodNServiceBill.Billno as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE, " _
            & " StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,  " _
            & " 0  as freequantity, FoodBilldetail.taxper,  Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
            & " FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno)" _
            & " LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno) " _
            & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & UnBlkLMT & ") " _
            & " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' Selects service lines, filtered on services.gstProdCategory instead of items.
            ajs26 = " SELECT  'F2' as doctype,'F&S-' & FoodNServiceBill.Billno as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE, " _
            & " StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,  " _
            & " 0  as freequantity, ServiceBilldetail.taxper,  ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
            & " FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno)" _
            & " LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno) " _
            & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" & dtPjcompany.Rows(0)!STATECODE & "'),FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & UnBlkLMT & ") " _
            & " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' This is UNION ALL, so identical food and service rows from one bill all appear.
            ajs31 = ajs31 & " union all " & ajs26

            ajs1 = ""
            ' aji11 decides which of the checkout (ajs16), restaurant (ajs201) and
            ' food-and-service (ajs31) queries are combined. A union sorts by output column names,
            ' while a single query sorts by table-qualified names.
            If aji11 = 7 Then
                If ajs201 <> "" And ajs31 <> "" Then
                    ajs1 = ajs16 & " union all " & ajs201 & " union all " & ajs31 & " order by  statecode,StateName,ddouble,taxper"
                Else
                    ajs1 = ajs16 & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf aji11 = 6 Then
                If ajs201 <> "" Then
                    ajs1 = ajs16 & " union all " & ajs201 & " order by  statecode,StateName,ddouble,taxper"
                Else
                    ajs1 = ajs16 & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf aji11 = 5 Then
                If ajs31 <> "" Then
                    ajs1 = ajs16 & " union all " & ajs31 & " order by  statecode,StateName,ddouble,taxper"
                Else
                    ajs1 = ajs16 & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf aji11 = 4 Then
                ajs1 = ajs16 & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
            ElseIf aji11 = 3 Then
                If ajs201 <> "" And ajs31 <> "" Then
                    ajs1 = ajs201 & " union all " & ajs31 & " order by  statecode,StateName,ddouble,taxper"
                End If
            ElseIf aji11 = 2 Then
                If ajs201 <> "" Then
                    ajs1 = ajs201 & " order by  restaurentbill.statecode,StateName,ddouble,RestaurentBilldetail.taxper"
                End If
            ElseIf aji11 = 1 Then
                If ajs31 <> "" Then
                    ajs1 = ajs31 & " order by  FoodNServiceBill.statecode,StateName,ddouble,taxper"
                End If
            End If
            dtTaxPlan = pmsFillTable(ajs1, asCon)
        End If
        ' Running values are reset before the two passes over dtTaxPlan.
        Dim ajparty As String
        ajs12 = ""
        ajs33 = ""
        ajs8 = ""
        ajs9 = ""
        ajs10 = ""
        ajs11 = ""
        ajs14 = ""
        ajs13 = ""
        ajI111 = 0
        aji5 = 0
        aji6 = 0
        iGrossTotal = 0
        ajcess = 0
        iGrandTotal = 0
        aji7 = 0
        ajdbl2 = 0
        ajdbl1 = 0
        ajcesscr = 0
        iTotal = 0

        ajs39 = ""
        ajs40 = ""

        ' First pass, counting the groups. A dtMain row is added each time the key of state name
        ' plus rate differs, ignoring case, from the previous row's key. Example: the keys Goa 9,
        ' Goa 9, Goa 14 add two rows.
        For aji7 = 0 To dtTaxPlan.Rows.Count - 1
            ajs14 = dtTaxPlan.Rows(aji7).Item("StateName").ToString & " " & dtTaxPlan.Rows(aji7).Item("ddouble")
            If UCase(ajs14) <> UCase(ajs13) Then
                mdr = dtMain.NewRow
                dtMain.Rows.Add(mdr)
            End If
            ajs13 = dtTaxPlan.Rows(aji7).Item("StateName").ToString & " " & dtTaxPlan.Rows(aji7).Item("ddouble")
        Next

        ajs14 = ""
        ajs13 = ""
        ' ajg starts at 2 and is raised on the first row's key change, so the first group writes
        ' to dtMain row 3. Group data never touches rows 0 to 2, and row 1 gets the totals at the
        ' end.
        ajg = 2
        ajs8 = ""
        ajs9 = ""
        ajs10 = ""
        ajs11 = ""
        For aji7 = 0 To dtTaxPlan.Rows.Count - 1
            ajs14 = dtTaxPlan.Rows(aji7).Item("StateName").ToString & " " & dtTaxPlan.Rows(aji7).Item("ddouble")
            ' Must use the same key as the first pass so that ajg stays in step with the rows that
            ' were added. The per-group running values restart here.
            If UCase(ajs14) <> UCase(ajs13) Then
                ajg = ajg + 1
                ajdbl1 = 0
                ajdbl2 = 0
                ajdbl191 = 0
            End If
            ajs13 = dtTaxPlan.Rows(aji7).Item("StateName").ToString & " " & dtTaxPlan.Rows(aji7).Item("ddouble")

            ajdbl31 = 0
            ' Column 0 is set to OE on every group row. Column 1 gets StateCode-StateName only
            ' when both values are present.
            dtMain.Rows(ajg)(0) = "OE" 'document type
            If IsDBNull(dtTaxPlan.Rows(aji7).Item("StateCode")) = False And dtTaxPlan.Rows(aji7).Item("StateCode").ToString <> "" And (IsDBNull(dtTaxPlan.Rows(aji7).Item("StateName")) = False And dtTaxPlan.Rows(aji7).Item("StateName").ToString <> "") Then
                dtMain.Rows(ajg)(1) = dtTaxPlan.Rows(aji7).Item("StateCode") & "-" & dtTaxPlan.Rows(aji7).Item("StateName")
            End If
            ' ajs9 and ajs11 hold the previous row's invoice and doctype. For TRA, gtotal is
            ' passed to pmsCalTaxAmt only on the first row of each document and 0 on its other
            ' rows, so each document total is counted once. Other projects always pass 0.
            ajs8 = dtTaxPlan.Rows(aji7).Item("InvNo")
            ajs10 = dtTaxPlan.Rows(aji7).Item("doctype")
            ajdbl4 = 0
            If UCase(prjname) = "TRA" Then
                If ajs8 <> ajs9 Or ajs10 <> ajs11 Then
                    ajdbl4 = Val(dtTaxPlan.Rows(aji7).Item("gtotal").ToString)
                End If
            End If
            ajs11 = dtTaxPlan.Rows(aji7).Item("doctype")
            ajs9 = dtTaxPlan.Rows(aji7).Item("InvNo")
            ' Runs only when dtA4 has rows. The view is filtered to credit lines whose original
            ' invoice, tax name, product, batch and state equal this row's values, and the matches
            ' are copied to dttemp4.
            If dtA4.Rows.Count > 0 Then
                dtCredit.RowFilter = ""
                dtCredit = dtA4.DefaultView
                dtCredit.RowFilter = "RetInvno='" & dtTaxPlan.Rows(aji7).Item("InvNo") & "' and taxper='" & dtTaxPlan.Rows(aji7).Item("taxper") & "' and ProductCode=" & dtTaxPlan.Rows(aji7).Item("ProductCode") & " and batchno='" & dtTaxPlan.Rows(aji7).Item("batchno") & "' and StateCode='" & dtTaxPlan.Rows(aji7).Item("StateCode") & "' and StateName='" & dtTaxPlan.Rows(aji7).Item("StateName") & "' and taxper='" & dtTaxPlan.Rows(aji7).Item("taxper") & "'"
                dttemp4 = dtCredit.ToTable("kDp")
                ajs39 = dtTaxPlan.Rows(aji7).Item("InvNo") & " " & dtTaxPlan.Rows(aji7).Item("taxper") & " " & dtTaxPlan.Rows(aji7).Item("ProductCode") & " " & dtTaxPlan.Rows(aji7).Item("batchno") & " " & dtTaxPlan.Rows(aji7).Item("StateCode") & " " & dtTaxPlan.Rows(aji7).Item("StateName")
                ' aji4 is set only when this row's match key differs from the previous row's and a
                ' credit was found. A run of consecutive rows with the same key therefore
                ' subtracts the credit once. ajs40 keeps the key for the next row.
                If ajs39 <> ajs40 Then
                    If dttemp4.Rows.Count > 0 Then
                        aji4 = True
                    Else
                        aji4 = False
                    End If
                Else
                    aji4 = False
                End If
                ajs40 = dtTaxPlan.Rows(aji7).Item("InvNo") & " " & dtTaxPlan.Rows(aji7).Item("taxper") & " " & dtTaxPlan.Rows(aji7).Item("ProductCode") & " " & dtTaxPlan.Rows(aji7).Item("batchno") & " " & dtTaxPlan.Rows(aji7).Item("StateCode") & " " & dtTaxPlan.Rows(aji7).Item("StateName")
            End If
            ajparty = ""
            Dim ajdbl39 As Double = 0
            ' discountrs and DisForNet are combined into the single discount amount that
            ' pmsCalTaxAmt receives.
            ajdbl39 = txcNum(dtTaxPlan.Rows(aji7).Item("discountrs")) + txcNum(dtTaxPlan.Rows(aji7).Item("DisForNet"))
            ' pmsCalTaxAmt costs the line from tax name, quantity, rate, MRP, free quantity and
            ' discount. The code then reads ajparty as the breakdown: entries are split on |PMS|
            ' and fields on semicolons. Field 3 is looked up as a party code, and field 5 chooses
            ' how each entry is used.
            ajdbl3 = pmsCalTaxAmt(asCon, dtTaxPlan.Rows(aji7).Item("taxper"), dtTaxPlan.Rows(aji7).Item("quantity"), dtTaxPlan.Rows(aji7).Item("rate"), dtTaxPlan.Rows(aji7).Item("mrp"), dtTaxPlan.Rows(aji7).Item("freequantity"), dtTaxPlan.Rows(aji7).Item("discountper"), 0, 0, 0, ajdbl39, ajparty, dtpjstr, dtPjStructure, prjname, ajdbl4, Nothing)
            Dim ajdbl32 As Double = 0
            Dim ajdbl33 As Double = 0
            ajdbl31 = 0
            If ajparty <> "" Then
                Dim ajsa1() As String = Split(ajparty, "|PMS|")
                For ajcnt As Integer = 0 To ajsa1.Length - 1
                    ajsa2 = Split(ajsa1(ajcnt), ";")
                    Dim partyname As String = ""
                    partyname = asFilterParty(dtPjParty, CLng(Val(ajsa2(3))))
                    ajdbl32 = ajdbl32 + Val(ajsa2(1))
                    ' Only the first entry with a nonzero field 0 counts toward column 4; field 0
                    ' of later entries is ignored.
                    If ajdbl33 = 0 Then
                        ajdbl33 = Val(ajsa2(0))
                    End If
                    ' A positive field 6 writes 100 minus that value to column 2, so 82 gives
                    ' 18.00.
                    If Val(ajsa2(6)) > 0 Then
                        dtMain.Rows(ajg)(2) = Format(100 - Val(ajsa2(6)), "#######0.00") 'taxper
                    End If
                    ' The blank test is needed because Val of an empty field is 0. Types 0 and 2
                    ' add field 1 into ajdbl31, which restarts for each source row, so column 3
                    ' shows the current row's amount. Type 1 writes its field 1 directly.
                    If (Val(ajsa2(5)) = 0 Or Val(ajsa2(5)) = 2) And ajsa2(5) <> "" Then
                        ajdbl31 = ajdbl31 + Val(ajsa2(1))
                        dtMain.Rows(ajg)(3) = Format(ajdbl31, "#######0.00")
                    ElseIf Val(ajsa2(5)) = 1 Then
                        dtMain.Rows(ajg)(3) = Format(Val(ajsa2(1)), "#######0.00")
                    End If
                    If ajsa2(5) <> "" Then
                        ' Type-4 entries add field 2 to ajdbl1, the group's running total shown in
                        ' column 5, and to ajcess, the report-wide total.
                        If Val(ajsa2(5)) = 4 Then
                            ajdbl1 = ajdbl1 + Val(ajsa2(2))
                            dtMain.Rows(ajg)(5) = Format(ajdbl1, "#######0.00")
                            ajcess = ajcess + Val(ajsa2(2))
                        End If
                    End If
                Next
            End If
            ' The matched credit line is costed the same way, with dtTaxPlan1 supplied. The sum of
            ' its type-4 field 2 values is taken off ajcess.
            If aji4 = True Then
                Dim ajparty1 As String = ""
                Dim ajdbl391 As Double = 0
                ' Unlike the sale row, the credit's discount fields are added directly; the credit
                ' query sets both to 0.
                ajdbl391 = dttemp4.Rows(0).Item("discountrs") + dttemp4.Rows(0).Item("DisForNet")
                ajdbl3 = 0
                ajdbl3 = pmsCalTaxAmt(asCon, dttemp4.Rows(0).Item("taxper"), dttemp4.Rows(0).Item("quantity"), dttemp4.Rows(0).Item("rate"), dttemp4.Rows(0).Item("mrp"), dttemp4.Rows(0).Item("freequantity"), dttemp4.Rows(0).Item("discountper"), 0, 0, 0, ajdbl391, ajparty1, dtpjstr, dtPjStructure, prjname, ajdbl4, dtTaxPlan1)
                Dim ajdbl321 As Double = 0
                Dim ajdbl331 As Double = 0
                ajcesscr = 0
                ajdbl31 = 0
                If ajparty1 <> "" Then
                    Dim ajsa1() As String = Split(ajparty1, "|PMS|")
                    For ajcnt As Integer = 0 To ajsa1.Length - 1
                        ajsa2 = Split(ajsa1(ajcnt), ";")
                        Dim partyname As String = ""
                        partyname = asFilterParty(dtPjParty, CLng(Val(ajsa2(3))))
                        ajdbl321 = ajdbl321 + Val(ajsa2(1))
                        If ajdbl331 = 0 Then
                            ajdbl331 = Val(ajsa2(0))
                        End If
                        If ajsa2(5) <> "" Then
                            If Val(ajsa2(5)) = 4 Then
                                ajdbl191 = ajdbl191 + Val(ajsa2(2))
                                ajcesscr = ajcesscr + Val(ajsa2(2))
                            End If
                        End If
                    Next

                End If
                iGrossTotal = iGrossTotal - Val(dttemp4.Rows(0).Item("Gross").ToString)
                ' The credit's first nonzero field 0 is subtracted from this row's, so column 4
                ' and the grand total show the net. Example: 1000 on the sale and 200 on the
                ' credit adds 800.
                ajdbl33 = ajdbl33 - ajdbl331
                ajcess = ajcess - ajcesscr
                ' Cleared so that the credit is not applied again by a later row.
                aji4 = False
            End If

            ' ajdbl2 is the group's running sum, written to column 4 after every row, so the group
            ' row ends with the full group total. iGrandTotal sums across all groups.
            ajdbl2 = ajdbl2 + ajdbl33
            dtMain.Rows(ajg)(4) = Format(ajdbl2, "#######0.00")
            iGrandTotal = iGrandTotal + Val(ajdbl33)
        Next aji7
        ' After all groups are written, row 1 receives the overall column 4 total and the net
        ' column 5 total.
        dtMain.Rows(1)(4) = Format(iGrandTotal, "#######0.00")
        dtMain.Rows(1)(5) = Format(ajcess, "#######0.00")
    End Sub
#End Region


End Module
