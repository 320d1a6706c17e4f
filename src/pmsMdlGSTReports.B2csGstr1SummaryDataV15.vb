' Builds a GST summary of the period's documents for parties with no bstno: one dtMain row per
' state and reporting tax rate, carrying the taxable value, the rate and charge amounts, with
' report totals in row 1. The method first fixes the cap on other-state gross and reads the home
' state. It can ask the user which document types to include, then rebuilds the database temp
' table of plan names, reporting rates and gsttypes that every document query joins. It then runs
' the PMS/JMS, TRA or HMS query set chosen by prjname, sorted by state and rate. It walks the rows
' twice: once to append a dtMain row per group, and once to price each row through pmsCalTaxAmt
' and fill that group's columns. When b2cscdnr is set, PMS/JMS credit notes of each group are
' priced the same way and subtracted from the group's taxable value.
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Appends one row to dtMain for each state-and-rate group and fills it. Column 0 is "OE",
    ''' column 1 is the state code and name, column 2 is 100 minus a pmsCalTaxAmt field, column 3 is
    ''' the rate figure, column 4 is the taxable value, and column 5 holds charge amounts of types 3
    ''' and 4. Row 1 gets the overall taxable and charge totals. The optional category flags widen
    ''' or reset the product-category filter of the PMS/JMS queries. useCusParty decides whether the
    ''' user picks the document types.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR3_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date,
                                                        ByVal ToDate As Date, ByVal prjname As String,
                                                        ByVal asCon As OleDb.OleDbConnection, Optional ByVal useCusParty As Boolean = True,
                                                        Optional ByVal b2cscdnr As Boolean = False,
                                                        Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False,
                                                        Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False,
                                                        Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False,
                                                        Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False,
                                                        Optional ByVal NonOpt As Boolean = False)
        ' With errors resumed, a failing statement is skipped and the next one runs. A failed
        ' query leaves its variable at its earlier value. An error inside an If condition falls
        ' into the If body. A missing row index, such as no Company row or too few dtMain rows,
        ' silently drops that assignment.
        On Error Resume Next
        Dim dtLedNo As New DataTable
        Dim dtTaxName As New DataTable
        Dim rsGSTNo As New DataTable
        Dim dtTakeGSTUNRegInvAmt As New DataTable
        Dim NewRow As DataRow
        Dim taxrs, GSTChgTotAmt, GstNetAmt, othercharge, ExcessIGST, TaxableAmt, serviceamt, packingamt, dTakeTotalAmtFromField, GSTTempPer, dGSTUNRegInvAmt As Double
        Dim CessAmt As Double = 0
        Dim tp, appType, j, Y, ln, minVal, lp, k, b2cpno, i As Integer
        Dim ssql, strgstIgstTaxPlan, strCgstSgstTaxPlan, strselect, strSelectchalan, trfsaledata, trfpi, trfpi1, strSelectchalanCfor3b, strselectCfor3b, trfpi2 As String
        Dim OE, scondition, gstin, RetInvvaule, CurInvNo, PrevInvNo, CurDocType, PrevDocType, strTaxTyps, SJ As String
        Dim strExNillTaxPlan, strNillSalePlan, strNillChalanPlan, CreditData, jdata As String
        Dim dttaxplan As New DataTable
        Dim rsChargesTaxPlan As New DataTable
        Dim rsChargesTaxPlanParty As New DataTable
        Dim rsgstin As New DataTable
        Dim dtTempTaxPlan As New DataTable
        Dim dvCn As New DataView
        Dim dtM As New DataTable
        Dim strexnillNamepara, strprodcategorypara, strcategoryApplyUrdTypesParty, strhsnsacparty As String
        Dim qryprodCatg_SaleJoinPara, qryprodCatg_ChalanJoinPara, qryprodCatg_CreditJoinPara, strjoinproduct As String
        Dim b2cRec As Integer = 0
        Dim tpType As Integer = 0
        Dim blankrec As Boolean = False

        'changes for reversechargeoption
        If b2cscdnr = True Then
            ' tpType 1 switches on credit-note netting in the row loops. Credit notes are queried
            ' only in the PMS/JMS branch, so for TRA and HMS rsdata2 stays empty and nothing is
            ' netted.
            tpType = 1
        End If

        ' The whole taxplan table is loaded once here and handed to every pmsCalTaxAmt call below,
        ' alongside taxplanstructure and the temp-plan join.
        dttaxplan = pmsFillTable("Select * from taxplan", asCon)

        'select total value of gst unregistred customer sales
        ssql = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtTakeGSTUNRegInvAmt = pmsFillTable(ssql, asCon)

        ' Cap for other-state documents. A positive GSTUNREGINVOICEVALUE parameter is used as is.
        ' No row, a blank, zero or a negative value gives 250000. Every document query keeps
        ' same-state documents of any positive gross but other-state ones only up to this cap.
        ' With 250000, an other-state gross of 300000 is left out and 250000 itself is kept.
        If dtTakeGSTUNRegInvAmt.Rows.Count > 0 Then
            If Val(dtTakeGSTUNRegInvAmt.Rows(0).Item("ugross")) > 0 Then
                dGSTUNRegInvAmt = dtTakeGSTUNRegInvAmt.Rows(0).Item("ugross")
                dtTakeGSTUNRegInvAmt.Dispose()
            Else
                dGSTUNRegInvAmt = 250000
            End If
        Else
            dGSTUNRegInvAmt = 250000
        End If
        ' taxplanstructure goes to pmsCalTaxAmt, and Party is passed to asFilterParty for each tax
        ' segment. Only the first Company row is read, for its STATECODE. That code decides which
        ' documents count as same-state in the gross tests.
        rsChargesTaxPlan = pmsFillTable("select * from taxplanstructure", asCon)
        rsChargesTaxPlanParty = pmsFillTable("select * from Party", asCon)
        rsgstin = pmsFillTable("select * from Company", asCon)
        Dim strfinalselect As String = ""

        ' Every query's date range comes from P_Dt1 and P_Dt2; the FromDate and ToDate passed in
        ' are overwritten here before first use.
        FromDate = P_Dt1
        ToDate = P_Dt2

        ' tp picks the document sources for PMS, JMS and TRA: 1 is sales or bills, 2 is transfers
        ' or chalans, 3 is both. The default of 1 also stands when the picker comes back with
        ' neither of the first two boxes ticked. appType plays the same part for HMS.
        tp = 1
        strSelectchalan = ""
        appType = 0

        If useCusParty = True Then        'query fired in sale or purchase so filter party by party name and gst no 
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                Dim sString1, strTitle As String
                Dim iptVal As String
                sString1 = "|SL|SALE,TRANSFEROUT"
                strTitle = "Select All"
                iptVal = "1000"
                Dim RbPValue As String = "1"
                ' After JK_LoadCusparty returns, JK_FrmCusparty holds the user's choice. JK_Close
                ' means the report is abandoned. The check boxes in column 0 of the grid's leading
                ' rows give the document types, in the order they are listed in sString1.
                JK_LoadCusparty(sString1, 1, strTitle, iptVal, RbPValue, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' Leaving here returns before temp is cleared or any row is added, so dtMain comes
                ' back unchanged.
                If JK_FrmCusparty.JK_Close = True Then Exit Sub
                ' Both first rows ticked gives tp 3, and only the second gives tp 2. The form is
                ' closed only after its grid has been read.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    tp = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        tp = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        tp = 2
                    End If
                End If
                JK_FrmCusparty.Close()

            ElseIf UCase(prjname) = "TRA" Then
                Dim sString1, strTitle As String
                Dim iptVal As String

                ' For TRA the two boxes are BILL and CONSIGNMENT. They map to tp 1, 2 and 3
                ' exactly as SALE and TRANSFEROUT do above.
                sString1 = "|SL|BILL,CONSIGNMENT"
                strTitle = "Select All"
                iptVal = "1000"
                Dim RbPValue As String = "1"
                JK_LoadCusparty(sString1, 1, strTitle, iptVal, RbPValue, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close = True Then Exit Sub
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    tp = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        tp = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        tp = 2
                    End If
                End If
                JK_FrmCusparty.Close()

            ElseIf UCase(prjname) = "HMS" Then
                Dim sString1, strTitle As String
                Dim iptVal As String
                sString1 = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                strTitle = "Select All"
                iptVal = "1000"
                Dim RbPValue As String = "1"
                JK_LoadCusparty(sString1, 1, strTitle, iptVal, RbPValue, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close = True Then Exit Sub

                ' appType works as a bit set: checkout is 4, restaurant 2, food and service 1, and
                ' the ticked ones are added together. Checkout with food and service gives 5.
                ' Ticking none is treated as 7, the same as all three.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then    'CHECKOUT
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then    'RESTAURENT
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then    'FOOD & SERVICES
                            appType = 7
                        Else
                            appType = 6
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then    'FOOD & SERVICES
                            appType = 5
                        Else
                            appType = 4
                        End If
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then    'RESTAURENT
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then    'FOOD & SERVICES
                            appType = 3
                        Else
                            appType = 2
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then    'FOOD & SERVICES
                            appType = 1
                        Else
                            appType = 7
                        End If
                    End If
                End If

                JK_FrmCusparty.Close()

            End If
        Else    'query fired in Tds/Cashbook so don't use party for filtering 
            ' Without the picker, PMS, JMS and TRA report sales or bills only (tp 1), and HMS
            ' reports all three sources (appType 7).
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                tp = 1
            ElseIf UCase(prjname) = "HMS" Then
                appType = 7
            End If
        End If

        Dim rsData As New DataTable
        Dim rsdata2 As New DataTable
        Dim dtTaxType As New DataTable
        Dim dtInsTemp As New DataTable
        ' blExNill and blNill decide whether zero-rate plans used on the period's sale or transfer
        ' lines are added to temp. strexnillNamepara widens the category test of the document
        ' queries. They are set separately, so the reset flags below can clear the filter text
        ' while the booleans stay set.
        Dim blExNill As Boolean = False
        Dim blNill As Boolean = False
        Dim blNonGst As Boolean = False

        strexnillNamepara = ""
        strprodcategorypara = ""
        strcategoryApplyUrdTypesParty = ""
        strhsnsacparty = ""
        qryprodCatg_SaleJoinPara = ""
        qryprodCatg_ChalanJoinPara = ""
        qryprodCatg_CreditJoinPara = ""
        strjoinproduct = ""

        ' The clause is ORed into the gstProdCategory test of the PMS/JMS sale, transfer and
        ' credit queries. ExNilAll admits categories 3 and 2, ExAll 3 alone, NilAll 2 alone and
        ' NonGstAll 4. Each later flag overwrites strexnillNamepara, so when several are passed
        ' the last one in this sequence wins.
        If ExNilAll = True Then
            strexnillNamepara = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
            blExNill = True
            blNill = True
        End If
        '==================================================
        If ExNilHsn = True Then
            ' Any Hsn flag, or NonOpt below, resets every filter fragment to empty, dropping what
            ' an earlier All flag added. The category test then admits only 1, 0 and null.
            ' blExNill and blNill keep whatever was set before.
            strexnillNamepara = ""
            strprodcategorypara = ""
            strcategoryApplyUrdTypesParty = ""
            strhsnsacparty = ""
            qryprodCatg_SaleJoinPara = ""
            qryprodCatg_ChalanJoinPara = ""
            qryprodCatg_CreditJoinPara = ""
            strjoinproduct = ""
        End If
        '==================================================
        If ExAll = True Then
            strexnillNamepara = " or product.gstProdCategory=3 "
            blExNill = True
        End If
        '==================================================
        If ExHsn = True Then
            strexnillNamepara = ""
            strprodcategorypara = ""
            strcategoryApplyUrdTypesParty = ""
            strhsnsacparty = ""
            qryprodCatg_SaleJoinPara = ""
            qryprodCatg_ChalanJoinPara = ""
            qryprodCatg_CreditJoinPara = ""
            strjoinproduct = ""
        End If
        '==================================================
        If NilAll = True Then
            strexnillNamepara = " or product.gstProdCategory=2 "
            blNill = True
        End If
        '================================================================
        If NilHsn = True Then
            strexnillNamepara = ""
            strprodcategorypara = ""
            strcategoryApplyUrdTypesParty = ""
            strhsnsacparty = ""
            qryprodCatg_SaleJoinPara = ""
            qryprodCatg_ChalanJoinPara = ""
            qryprodCatg_CreditJoinPara = ""
            strjoinproduct = ""
        End If
        '====================================================================
        If NonGstAll = True Then
            ' NonGstAll adds category 4 to the filter but sets neither boolean, so it adds no
            ' plans to temp. Lines whose plan has gsttype 4 are still removed by the temp.dinteger
            ' <> 4 test.
            strexnillNamepara = " or product.gstProdCategory=4 "
        End If
        '==========================================================================================
        If NonGstHsn = True Then
            strexnillNamepara = ""
            strprodcategorypara = ""
            strcategoryApplyUrdTypesParty = ""
            strhsnsacparty = ""
            qryprodCatg_SaleJoinPara = ""
            qryprodCatg_ChalanJoinPara = ""
            qryprodCatg_CreditJoinPara = ""
            strjoinproduct = ""
        End If
        '==========================================================================================
        If NonOpt = True Then
            strexnillNamepara = ""
            strprodcategorypara = ""
            strcategoryApplyUrdTypesParty = ""
            strhsnsacparty = ""
            qryprodCatg_SaleJoinPara = ""
            qryprodCatg_ChalanJoinPara = ""
            qryprodCatg_CreditJoinPara = ""
            strjoinproduct = ""
        End If
        '=========================================================
        ssql = "delete * from temp"
        ' temp is emptied before being refilled, since every document query joins it by plan name.
        ' pmsFillTable runs this delete and the inserts below as well as the selects.
        dtTaxType = pmsFillTable(ssql, asCon)

        Dim p As Integer
        Dim strCnno() As String

        ' Plans on accounts whose tax plan structure is not GSTTYPE 1 keep their full percent as
        ' the rate. Plans on GSTTYPE 1 accounts are listed at half the percent, so an 18 percent
        ' plan groups under 9. Plans with percent 0 appear in neither list.
        strgstIgstTaxPlan = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0 and percent > 0 "
        strCgstSgstTaxPlan = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) and percent > 0 order by per1,taxname"

        ' Zero-rate plans are the plan names actually used on the period's lines for products of
        ' category 3, 2 or both, per the booleans, with percent 0 and TAXINQTY 0. They are tagged
        ' gsttype 555, and the row loop treats a segment type of 555 as a rate for column 3. When
        ' neither boolean is set the string stays unset, but it is then never used.
        If tp = 1 Then 'for sale only 
            If blExNill = True And blNill = False Then
                strNillSalePlan = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf blNill = True And blExNill = False Then
                strNillSalePlan = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf blExNill = True And blNill = True Then
                strNillSalePlan = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            End If
            strExNillTaxPlan = strNillSalePlan
        ElseIf tp = 2 Then 'for Transferout only
            If blExNill = True And blNill = False Then
                strNillChalanPlan = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf blNill = True And blExNill = False Then
                strNillChalanPlan = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf blExNill = True And blNill = True Then
                strNillChalanPlan = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            End If
            strExNillTaxPlan = strNillChalanPlan
        ElseIf tp = 3 Then 'for Both Sale and Transferout 
            If blExNill = True And blNill = False Then
                strNillSalePlan = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf blNill = True And blExNill = False Then
                strNillSalePlan = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf blExNill = True And blNill = True Then
                strNillSalePlan = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0  and taxplan.TAXINQTY=0 "
            End If

            If blExNill = True And blNill = False Then
                strNillChalanPlan = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf blNill = True And blExNill = False Then
                strNillChalanPlan = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf blExNill = True And blNill = True Then
                strNillChalanPlan = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            End If

            ' With both sources, the two zero-rate lists are merged and made distinct again, so a
            ' plan used on both sales and transfers is inserted into temp once.
            strExNillTaxPlan = "Select distinct taxname,per1,gsttype from (" & strNillSalePlan & " union all " & strNillChalanPlan & ")"
        End If

        ' The lists are joined with UNION ALL, so their columns line up by position: name, rate
        ' and gsttype. That is the order the insert below reads by index.
        If blExNill = True Or blNill = True Then
            dtTaxType = pmsFillTable(strgstIgstTaxPlan & " union all " & strExNillTaxPlan & " union all " & strCgstSgstTaxPlan, asCon)
        Else
            dtTaxType = pmsFillTable(strgstIgstTaxPlan & " union all " & strCgstSgstTaxPlan, asCon)
        End If
        ' Each rate row goes into temp with its name quoted, single quotes doubled, and its rate
        ' and gsttype spliced in as numbers. Temp then maps plan name (dstring) to reporting rate
        ' (ddouble) and gsttype (dinteger).
        For i = 0 To dtTaxType.Rows.Count - 1
            ssql = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtTaxType.Rows(i).Item(0).ToString(), "'", "''") & "'," & dtTaxType.Rows(i).Item(1) & "," & dtTaxType.Rows(i).Item(2) & ")"
            dtInsTemp = pmsFillTable(ssql, asCon)
        Next

        ' dtTempTaxPlan pairs each temp row with its taxplan account; a temp name with no plan
        ' keeps a null account through the left join. It is passed to every pmsCalTaxAmt call.
        ssql = "Select temp.*,Taxplan.account from temp left join Taxplan on temp.dstring=Taxplan.taxname"
        dtTempTaxPlan = pmsFillTable(ssql, asCon)

        dtTaxType.Dispose()
        dtInsTemp.Dispose()

        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then

            ' Sale lines of parties with a null or empty bstno, grouped per invoice, product,
            ' batch, plan and price fields, with quantities, tax and discounts summed. Only period
            ' lines with quantity above 0 and an admitted category count. The left join to temp
            ' supplies ddouble. Because a comparison with null is never true in SQL, temp.dinteger
            ' <> 4 drops lines whose plan is missing from temp along with gsttype 4 plans.
            strselect = "SELECT  'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, " &
                        "sum(saledetail.quantity) as quantity ,  sum(saledetail.freequantity) as freequantity , sum(saledetail.repqty) as repqty , saledetail.taxper, sum(saledetail.tax) as tax,  sale.orderno, sale.orderdate, saledetail.discountper, sum(saledetail.discountrs) as discountrs, sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble, temp.dinteger " &
                        "FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON saledetail.taxper = temp.dstring " &
                        "where (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),sale.gross > 0,sale.gross <= " & dGSTUNRegInvAmt & ") and saledetail.quantity > 0  and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strexnillNamepara & " " & strprodcategorypara & " " & strcategoryApplyUrdTypesParty & " or product.gstProdCategory is null) and temp.dinteger <> 4 " &
                        " group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper, " &
                        " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype, temp.ddouble , temp.dinteger"

            ' This query has the same column list as the sale query so the two can be joined by
            ' UNION ALL. It uses doctype T and an empty seriesname, and takes only transfers whose
            ' postinginaccount is -1.
            strSelectchalan = " SELECT  'T' as doctype,transferout.invno,'' as seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, transferout.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, " &
                        "sum(transferoutdetail.quantity) as quantity,  sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, sum(transferoutdetail.tax) as tax,  transferout.orderno, transferout.orderdate, transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, sum(transferoutdetail.DisForNet) as DisForNet, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble, temp.dinteger " &
                        "FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1)  LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring " &
                        "where (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),transferout.gross > 0,transferout.gross <= " & dGSTUNRegInvAmt & ") and transferoutdetail.quantity > 0 and transferout.postinginaccount=-1 and transferoutdetail.quantity > 0 and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strexnillNamepara & " " & strprodcategorypara & " " & strcategoryApplyUrdTypesParty & " or product.gstProdCategory is null) and temp.dinteger <> 4 " &
                        " group by transferout.invno,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, transferout.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper, " &
                        " transferout.orderno, transferout.orderdate, transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype, temp.ddouble , temp.dinteger"

            If tpType = 1 Then
                ' Credit notes of the same parties, under the same cap and category tests, are
                ' fetched separately and never become report rows. They are later filtered per
                ' group by state code, state name and plan, which is why creditdetail.taxtype is
                ' exposed as taxper. There is no temp.dinteger test here.
                CreditData = " SELECT product.ITC AS ITC, credit.CSNO as no1, 1 as tp, 'CREDIT' AS DocType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, " &
                        "sum(creditdetail.quantity) as quantity,  sum(creditdetail.quantityfree) as freequantity, sum(creditdetail.qtyrepl) as repqty, creditdetail.taxtype as taxper, sum(creditdetail.taxamount) as tax,  '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, '' AS RetInvno, Null AS RetInvDate,  creditdetail.MRP, 0 as NetRate," &
                        "sum(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname, temp.ddouble  " &
                        "FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1)  LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) LEFT JOIN temp ON creditdetail.taxtype = temp.dstring " &
                        "where (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),credit.gross > 0,credit.gross <= " & dGSTUNRegInvAmt & ") and creditdetail.quantity > 0  and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strexnillNamepara & " " & strprodcategorypara & " " & strcategoryApplyUrdTypesParty & "   or product.gstProdCategory is null ) " &
                        " group by product.ITC, credit.CSNO,credit.INVMODE, credit.creditno , credit.creditdate, credit.pcode , party.pname,  party.bstno, party.STATECODE, " &
                        " StateMaster.StateName, credit.gross, creditdetail.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, creditdetail.batchno, " &
                        "  creditdetail.taxtype , creditdetail.discountper, creditdetail.rate1 , creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate2, creditdetail.mrp,creditdetail.RetInvno, creditdetail.RetInvDate,party.partytype,party.pancardno,party.Aadhaarno,unit.unitname, temp.ddouble, temp.dinteger"
                rsdata2 = pmsFillTable(CreditData & " order by party.STATECODE,StateName, ddouble,creditdetail.taxtype", asCon)
            End If

            ' tp decides which of the two sale-side queries are joined.
            If tp = 3 Then
                strfinalselect = strselect & " union all " & strSelectchalan
            ElseIf tp = 2 Then
                strfinalselect = strSelectchalan
            ElseIf tp = 1 Then
                strfinalselect = strselect
            End If
            ' The ORDER BY is what makes the grouping work. Rows of one state and one reporting
            ' rate come out next to each other, and both loops start a new group whenever
            ' StateName plus ddouble changes.
            rsData = pmsFillTable(strfinalselect & " order by party.STATECODE,StateName, ddouble,taxper", asCon)

        ElseIf UCase(prjname) = "TRA" Then

            'BILL SALE
            j = 0
            ' j is a floor taken from the TAXAMTFORGST parameter. TRA bills and chalans count only
            ' when their gross, or chalan rtotal, is above j, on top of the cap for other-state
            ' documents. No row or a blank value leaves j at 0.
            dtLedNo = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If dtLedNo.Rows.Count > 0 Then
                If dtLedNo.Rows(0).Item("FieldValue1").ToString <> "" Then
                    j = Val(dtLedNo.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                j = 0
            End If
            dtLedNo.Dispose()

            Y = 5
            ' Y is a percent, 5 by default. Bills and chalans with taxper 0 are reported under
            ' the first plan whose percent is Y / 2, so with Y = 5 that is 2.5; with no such plan
            ' they carry no plan name.
            dtLedNo = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If dtLedNo.Rows.Count > 0 Then
                If dtLedNo.Rows(0).Item("FieldValue1").ToString <> "" Then
                    Y = Val(dtLedNo.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                Y = 5
            End If
            dtLedNo.Dispose()

            ' TRA bills report party address3 as the name, faxno as bstno, the bill-level TAXPLAN
            ' as plan and TotalPks as quantity, with rate and mrp as 0. gtotal is TaxAmountOn when
            ' set and positive, else total, and is the document total handed to pmsCalTaxAmt. Only
            ' bills with a non-zero taxper are taken here.
            strselect = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax,  saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp," &
                        "iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, temp.ddouble , temp.dinteger " &
                        "FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON sale.TAXPLAN = temp.dstring " &
                        "where (party.faxno IS NULL OR  party.faxno = '') and iif((Party.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),sale.gross > " & j & ", sale.gross > " & j & " and sale.gross <= " & dGSTUNRegInvAmt & ") and sale.taxper<>0  and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "

            ' Ordering by taxname makes the borrowed name the alphabetically first plan at Y / 2
            ' percent. It is quoted before being spliced into the two queries below.
            ssql = " select distinct taxname from taxplan where percent=" & Val(Y / 2) & " order by taxname"
            dtTaxName = pmsFillTable(ssql, asCon)
            Dim halfTaxName As String = ""
            If dtTaxName.Rows.Count > 0 Then halfTaxName = Replace(dtTaxName.Rows(0).Item("taxname").ToString, "'", "''")

            ' These zero-tax bills do not join temp. They carry the rate Y / 2 and dinteger 0
            ' directly and escape the gsttype 4 test. With Y = 5 they sort and group under 2.5.
            strselectCfor3b = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & halfTaxName & "'  AS TAXPER, saledetail.tax, " &
                        " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, " &
                        Val(Y / 2) & " as ddouble , 0 as dinteger" &
                        " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " &
                        " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                        " where (party.faxno IS NULL OR  party.faxno = '') and iif((Party.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),sale.gross > " & j & ",sale.gross > " & j & " and sale.gross <= " & dGSTUNRegInvAmt & ") and sale.taxper=0  and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            ' Chalans count only while billno is '0', and the same j floor and cap apply to
            ' rtotal. rtotal is reported as gross and gtotal as the document total. Plans come
            ' from the chalan-level TAXPLAN through temp.
            trfsaledata = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax,  0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, temp.ddouble , temp.dinteger " &
                        "FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)   LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring " &
                        "where (party.faxno IS NULL OR  party.faxno = '') and iif((Party.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),chalan.rtotal > " & j & ", chalan.rtotal > " & j & " and chalan.rtotal <= " & dGSTUNRegInvAmt & ") and chalan.billno='0' and chalan.taxper<>0  and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "

            strSelectchalanCfor3b = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, '" & halfTaxName & "'  AS TAXPER, 0 as tax, " &
                        " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, " &
                        Val(Y / 2) & " as ddouble , 0 as dinteger" &
                        " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " &
                        " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                        " where (party.faxno IS NULL OR  party.faxno = '') and iif((Party.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),chalan.rtotal > " & j & ", chalan.rtotal > " & j & " and chalan.rtotal <= " & dGSTUNRegInvAmt & ") and chalan.billno='0' and chalan.taxper=0 and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            ' For TRA, tp 1 takes taxed and zero-tax bills, 2 takes taxed and zero-tax chalans,
            ' and 3 takes all four.
            If tp = 3 Then
                strfinalselect = strselect & " union all " & strselectCfor3b & " union all " & trfsaledata & " union all " & strSelectchalanCfor3b
            ElseIf tp = 2 Then
                strfinalselect = trfsaledata & " union all " & strSelectchalanCfor3b
            ElseIf tp = 1 Then
                strfinalselect = strselect & " union all " & strselectCfor3b
            End If
            rsData = pmsFillTable(strfinalselect & " order by party.STATECODE,StateName, ddouble,taxper", asCon)

        ElseIf UCase(prjname) = "HMS" Then

            'CheckOut
            trfsaledata = "SELECT  'C' as doctype,'CHKOUT-' & Checkout.CheckOutNo as invno , Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, checkin.statecode AS STATECODE,  StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity,  0 as freequantity, checkoutdetail.TaxPer,  checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,temp.ddouble , temp.dinteger " &
                        "FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno)  LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring " &
                        "where (checkin.bstno IS NULL OR checkin.bstno='') and iif((checkin.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),Checkout.gross > 0,Checkout.gross <= " & dGSTUNRegInvAmt & ") and Checkout.CheckOutDate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "

            'Restaurant
            trfpi = " SELECT  'R' as doctype,'RES-' & restaurentbill.Billno as invno , restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE,  StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity,   0  as freequantity, RestaurentBilldetail.taxper,  RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger " &
                        "FROM (((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno)  left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring " &
                        "where (restaurentbill.bstno IS NULL OR restaurentbill.bstno='') and iif((restaurentbill.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),RestaurentBill.gross > 0,RestaurentBill.gross <= " & dGSTUNRegInvAmt & ")  AND restaurentbill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' Each HMS source is reduced to one column list: doctype, an invoice number prefixed
            ' by source (CHKOUT-, RES-, F&S-), date, bstno, state, gross, quantity, plan and rate,
            ' with rate also standing in for mrp. Checkout takes bstno and state from its check-in
            ' record, while the bill tables carry their own. Food and service lines share the F&S-
            ' bill number.
            trfpi1 = " SELECT  'F1' as doctype,'F&S-' & FoodNServiceBill.Billno as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,   0  as freequantity, FoodBilldetail.taxper,  Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, temp.ddouble , temp.dinteger " &
                        "FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno)  left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring " &
                        "where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & dGSTUNRegInvAmt & ")  AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            trfpi2 = " SELECT  'F2' as doctype,'F&S-' & FoodNServiceBill.Billno as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,   0  as freequantity, ServiceBilldetail.taxper,  ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, temp.ddouble , temp.dinteger " &
                        "FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno)  left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring " &
                        "where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" & Replace(rsgstin.Rows(0).Item("STATECODE").ToString, "'", "''") & "'),FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & dGSTUNRegInvAmt & ")  AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' UNION ALL keeps food and service rows that are identical in every column.
            trfpi1 = trfpi1 & " union all " & trfpi2
            jdata = ""
            ' appType picks the sources to join. With a union, the ORDER BY uses the output column
            ' names; a single query orders by its qualified columns.
            If appType = 7 Then
                If trfpi <> "" And trfpi1 <> "" Then
                    jdata = trfsaledata & " union all " & trfpi & " union all " & trfpi1 & " order by  statecode,StateName,ddouble,taxper"
                Else
                    jdata = trfsaledata & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf appType = 6 Then
                If trfpi <> "" Then
                    jdata = trfsaledata & " union all " & trfpi & " order by  statecode,StateName,ddouble,taxper"
                Else
                    jdata = trfsaledata & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf appType = 5 Then
                If trfpi1 <> "" Then
                    jdata = trfsaledata & " union all " & trfpi1 & " order by  statecode,StateName,ddouble,taxper"
                Else
                    jdata = trfsaledata & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf appType = 4 Then
                jdata = trfsaledata & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
            ElseIf appType = 3 Then
                If trfpi <> "" And trfpi1 <> "" Then
                    jdata = trfpi & " union all " & trfpi1 & " order by  statecode,StateName,ddouble,taxper"
                End If
            ElseIf appType = 2 Then
                If trfpi <> "" Then
                    jdata = trfpi & " order by  restaurentbill.statecode,StateName,ddouble,RestaurentBilldetail.taxper"
                End If
            ElseIf appType = 1 Then
                If trfpi1 <> "" Then
                    jdata = trfpi1 & " order by  FoodNServiceBill.statecode,StateName,ddouble,taxper"
                End If
            End If
            rsData = pmsFillTable(jdata, asCon)
        End If

        gstin = ""
        RetInvvaule = ""
        CurInvNo = ""
        PrevInvNo = ""
        CurDocType = ""
        PrevDocType = ""
        strTaxTyps = ""
        SJ = ""
        b2cpno = 0
        ln = 0
        minVal = 0
        taxrs = 0
        GSTChgTotAmt = 0
        GstNetAmt = 0
        lp = 0
        TaxableAmt = 0
        serviceamt = 0
        ExcessIGST = 0
        othercharge = 0
        OE = ""
        scondition = ""
        p = 0

        ' The first pass only counts groups. A row is appended to dtMain each time the key,
        ' StateName plus rate compared case-insensitively, changes, so keys "X 9", "X 9", "X 2.5",
        ' "Y 9" add three rows. The second pass writes group n to row index 2 + n. The new rows
        ' line up only when dtMain already holds three rows, and row 1 of those gets the totals.
        For lp = 0 To rsData.Rows.Count - 1
            strTaxTyps = rsData.Rows(lp)("StateName").ToString & " " & rsData.Rows(lp)("ddouble")
            If UCase(strTaxTyps) <> UCase(SJ) Then
                NewRow = dtMain.NewRow
                dtMain.Rows.Add(NewRow)
            End If
            SJ = rsData.Rows(lp)("StateName").ToString & " " & rsData.Rows(lp)("ddouble")
        Next
        strTaxTyps = ""
        SJ = ""

        k = 2
        CurInvNo = ""
        PrevInvNo = ""
        CurDocType = ""
        PrevDocType = ""

        ' In the second pass, k starts at 2 and rises on each key change, so the first group lands
        ' on row 3. TaxableAmt, serviceamt and packingamt run within a group and are cleared at
        ' each change. GstNetAmt and GSTChgTotAmt run over the whole report.
        For lp = 0 To rsData.Rows.Count - 1
            strTaxTyps = rsData.Rows(lp)("StateName").ToString & " " & rsData.Rows(lp)("ddouble")
            Dim sCNNO As String
            Dim Dscamt, taxAmt, cgstTaxAmt, rowTaxable As Double
            If UCase(strTaxTyps) <> UCase(SJ) Then
                k = k + 1
                If tpType = 1 Then
                    ' k above 3 means a group has just ended, since the first change only opens
                    ' group one. Its credit notes are priced and subtracted from row k - 1 while
                    ' TaxableAmt still holds that group's sum. This block must stay ahead of the
                    ' reset below.
                    If k > 3 Then
                        If rsdata2.Rows.Count > 0 Then
                            dvCn.RowFilter = ""
                            dvCn = rsdata2.DefaultView
                            ' The filter is set on rsdata2's default view, with the state code,
                            ' state name and plan of lp - 1, the previous group's last row. Only
                            ' that one plan name is matched.
                            dvCn.RowFilter = "StateCode='" & rsData.Rows(lp - 1).Item("StateCode") & "' and StateName='" & rsData.Rows(lp - 1).Item("StateName") & "' and taxper='" & rsData.Rows(lp - 1).Item("taxper") & "'"

                            dtM = dvCn.ToTable("kDp")

                            For p = 0 To dtM.Rows.Count - 1
                                Dim sCrNo As String = ""
                                Dim CrDscAmt As Double = 0
                                Dim CrTaxAmt As Double = 0
                                ' The credit query returns discountrs and DisForNet as literal 0,
                                ' so CrDscAmt is 0 for every credit row.
                                CrDscAmt = dtM.Rows(p).Item("discountrs") + dtM.Rows(p).Item("DisForNet")
                                CrTaxAmt = 0
                                CrTaxAmt = pmsCalTaxAmt(asCon, dtM.Rows(p).Item("taxper"), dtM.Rows(p).Item("quantity"), dtM.Rows(p).Item("rate"), dtM.Rows(p).Item("mrp"),
                                                        dtM.Rows(p).Item("freequantity"), dtM.Rows(p).Item("discountper"), 0, 0, 0, CrDscAmt, sCrNo, dttaxplan, rsChargesTaxPlan, prjname, dTakeTotalAmtFromField, dtTempTaxPlan)

                                Dim CrCgstAmt As Double = 0
                                Dim CrCessAmt As Double = 0
                                GSTTempPer = 0
                                ' For credits, the segment string is split as for sales rows. Only
                                ' field 0 is kept, taken from the first segment where it is
                                ' non-zero, together with field 2 of type 4 segments.
                                If sCrNo <> "" Then
                                    Dim cnno() As String = Split(sCrNo, "|PMS|")
                                    For lpx As Integer = 0 To cnno.Length - 1
                                        strCnno = Split(cnno(lpx), ";")
                                        Dim cessval As String = ""
                                        cessval = asFilterParty(rsChargesTaxPlanParty, Val(strCnno(3)))
                                        CrCgstAmt = CrCgstAmt + Val(strCnno(1))
                                        If CrCessAmt = 0 Then CrCessAmt = Val(strCnno(0))
                                        If Val(strCnno(6)) > 0 Then
                                        End If
                                        If (Val(strCnno(5)) = 0 Or Val(strCnno(5)) = 2) And strCnno(5) <> "" Then
                                        ElseIf Val(strCnno(5)) = 1 Then
                                        ElseIf Val(strCnno(5)) = 555 Then
                                        End If
                                        ' Type 4 credit charges go to packingamt, which is cleared
                                        ' per group, and to ExcessIGST, which is kept for the
                                        ' whole run and taken off GSTChgTotAmt once after the
                                        ' loop.
                                        If strCnno(5) <> "" Then
                                            If Val(strCnno(5)) = 4 Then
                                                packingamt = packingamt + Val(strCnno(2))
                                                ExcessIGST = ExcessIGST + Val(strCnno(2))
                                            End If
                                        End If
                                    Next
                                    CessAmt = CessAmt + CrCessAmt
                                End If
                            Next
                            'difference from credit notes is taken out of the taxable value of the previous group
                            CessAmt = Format(CessAmt, "#######0.00")
                            ' CessAmt has just been rounded to two decimals through Format's text,
                            ' so 12.3456 becomes 12.35. With TaxableAmt 5000 and credits whose
                            ' values add to 300, row k - 1 shows 4700.00 and GstNetAmt drops by
                            ' 300.
                            dtMain.Rows(k - 1).Item(4) = Format(Val(TaxableAmt) - Val(CessAmt), "#######0.00")
                            GstNetAmt = GstNetAmt - Val(CessAmt)
                            CessAmt = 0
                        End If
                    End If
                End If
                ' Per-group running values restart here, only after the previous group's credit
                ' netting has read TaxableAmt.
                serviceamt = 0
                TaxableAmt = 0
                packingamt = 0
            End If
            SJ = rsData.Rows(lp)("StateName").ToString & " " & rsData.Rows(lp)("ddouble")
            GSTTempPer = 0
            ' Column 0 is always "OE". Column 1 is written only when both the state code and the
            ' state name are present; otherwise it is left as it was.
            dtMain.Rows(k).Item(0) = "OE"
            If Not IsDBNull(rsData.Rows(lp)("StateCode")) And rsData.Rows(lp)("StateCode").ToString <> "" And (Not IsDBNull(rsData.Rows(lp)("StateName")) And rsData.Rows(lp)("StateName").ToString <> "") Then
                dtMain.Rows(k).Item(1) = rsData.Rows(lp)("StateCode") & "-" & rsData.Rows(lp)("StateName")
            End If
            CurInvNo = rsData.Rows(lp)("InvNo")
            CurDocType = rsData.Rows(lp)("doctype")
            dTakeTotalAmtFromField = 0
            ' For TRA, gtotal is passed only on the first row of each document, where the doc type
            ' or number changes; later rows of the same document pass 0. A bill 'S' and a chalan
            ' 'U' with the same number count as different documents.
            If UCase(prjname) = "TRA" Then
                If CurInvNo <> PrevInvNo Or CurDocType <> PrevDocType Then
                    dTakeTotalAmtFromField = Val(rsData.Rows(lp)("gtotal").ToString)
                End If
            End If
            PrevDocType = rsData.Rows(lp)("doctype")
            PrevInvNo = rsData.Rows(lp)("InvNo")
            sCNNO = ""
            Dscamt = 0
            ' Amount discounts are read through txcNum and added together. HMS rows and TRA
            ' chalans supply 0 for both.
            Dscamt = txcNum(rsData.Rows(lp)("discountrs")) + txcNum(rsData.Rows(lp)("DisForNet"))
            ' The report columns are built from the segment string that pmsCalTaxAmt fills into
            ' sCNNO. A row with an empty string adds nothing beyond columns 0 and 1.
            taxAmt = pmsCalTaxAmt(asCon, rsData.Rows(lp)("taxper"), rsData.Rows(lp)("quantity"), rsData.Rows(lp)("rate"), rsData.Rows(lp)("mrp"),
                                  rsData.Rows(lp)("freequantity"), rsData.Rows(lp)("discountper"), 0, 0, 0, Dscamt, sCNNO, dttaxplan, rsChargesTaxPlan, prjname, dTakeTotalAmtFromField, dtTempTaxPlan)
            cgstTaxAmt = 0
            rowTaxable = 0
            GSTTempPer = 0
            ' sCNNO holds segments joined by "|PMS|", each a ';' list read by position. Field 0
            ' feeds the taxable value, field 1 the per-segment sums and column 3, and field 2 the
            ' charge totals. Field 3 goes to asFilterParty, field 5 is the segment type and field
            ' 6 feeds column 2.
            If sCNNO <> "" Then
                Dim cnno() As String = Split(sCNNO, "|PMS|")
                For lpx As Integer = 0 To cnno.Length - 1
                    strCnno = Split(cnno(lpx), ";")
                    Dim cessval As String = ""
                    cessval = asFilterParty(rsChargesTaxPlanParty, Val(strCnno(3)))
                    cgstTaxAmt = cgstTaxAmt + Val(strCnno(1))
                    ' The row's taxable value is field 0 of the first segment where it is
                    ' non-zero, not a sum. Two segments with 1000 each give 1000, while cgstTaxAmt
                    ' sums field 1 over all segments.
                    If rowTaxable = 0 Then rowTaxable = Val(strCnno(0))
                    ' A positive field 6 puts 100 minus it in column 2, so 40 gives 60.00. The
                    ' last such segment processed wins.
                    If Val(strCnno(6)) > 0 Then
                        dtMain.Rows(k).Item(2) = Format(100 - Val(strCnno(6)), "#######0.00")
                    End If
                    ' For column 3, types 0 and 2 add their field 1 into GSTTempPer, which
                    ' restarts at 0 for each row, so type 0 with 9 and type 2 with 9 show 18.00. A
                    ' type 1 or 555 segment shows its own field 1. The empty-text check keeps a
                    ' blank type out, since Val of it is 0. The group's last row sets the final
                    ' value.
                    If (Val(strCnno(5)) = 0 Or Val(strCnno(5)) = 2) And strCnno(5) <> "" Then
                        GSTTempPer = GSTTempPer + Val(strCnno(1))
                        dtMain.Rows(k).Item(3) = Format(GSTTempPer, "#######0.00")
                    ElseIf Val(strCnno(5)) = 1 Then
                        dtMain.Rows(k).Item(3) = Format(Val(strCnno(1)), "#######0.00")
                    ElseIf Val(strCnno(5)) = 555 Then
                        dtMain.Rows(k).Item(3) = Format(Val(strCnno(1)), "#######0.00")
                    End If
                    ' Types 3 and 4 add field 2 to serviceamt, which column 5 shows as the group's
                    ' running total, and to GSTChgTotAmt for row 1.
                    If strCnno(5) <> "" Then
                        If Val(strCnno(5)) = 4 Or Val(strCnno(5)) = 3 Then
                            serviceamt = serviceamt + Val(strCnno(2))
                            dtMain.Rows(k).Item(5) = Format(serviceamt, "#######0.00")
                            GSTChgTotAmt = GSTChgTotAmt + Val(strCnno(2))
                        End If
                    End If
                Next
            End If
            ' Column 4 is rewritten after every row, so after the group's last row it holds the
            ' group's taxable sum. GstNetAmt collects the same values across all groups.
            TaxableAmt = TaxableAmt + rowTaxable
            dtMain.Rows(k).Item(4) = Format(TaxableAmt, "#######0.00")
            GstNetAmt = GstNetAmt + Val(rowTaxable)
        Next

        'credit notes of the last group
        If tpType = 1 Then
            ' This runs only when at least one group was written, that is when k reached 3. The
            ' last row of rsData supplies the state and plan for the final group's credit filter.
            If Not k < 3 Then
                lp = rsData.Rows.Count - 1
                If rsdata2.Rows.Count > 0 Then
                    dvCn.RowFilter = ""
                    dvCn = rsdata2.DefaultView
                    dvCn.RowFilter = "StateCode='" & rsData.Rows(lp).Item("StateCode") & "' and StateName='" & rsData.Rows(lp).Item("StateName") & "' and taxper='" & rsData.Rows(lp).Item("taxper") & "'"

                    dtM = dvCn.ToTable("kDp")

                    For p = 0 To dtM.Rows.Count - 1
                        Dim sCrNo As String = ""
                        Dim CrDscAmt As Double = 0
                        Dim CrTaxAmt As Double = 0
                        CrDscAmt = dtM.Rows(p).Item("discountrs") + dtM.Rows(p).Item("DisForNet")
                        CrTaxAmt = 0
                        CrTaxAmt = pmsCalTaxAmt(asCon, dtM.Rows(p).Item("taxper"), dtM.Rows(p).Item("quantity"), dtM.Rows(p).Item("rate"), dtM.Rows(p).Item("mrp"),
                                                dtM.Rows(p).Item("freequantity"), dtM.Rows(p).Item("discountper"), 0, 0, 0, CrDscAmt, sCrNo, dttaxplan, rsChargesTaxPlan, prjname, dTakeTotalAmtFromField, dtTempTaxPlan)

                        Dim CrCgstAmt As Double = 0
                        Dim CrCessAmt As Double = 0
                        GSTTempPer = 0
                        If sCrNo <> "" Then
                            Dim cnno() As String = Split(sCrNo, "|PMS|")
                            For lpx As Integer = 0 To cnno.Length - 1
                                strCnno = Split(cnno(lpx), ";")
                                Dim cessval As String = ""
                                cessval = asFilterParty(rsChargesTaxPlanParty, Val(strCnno(3)))
                                CrCgstAmt = CrCgstAmt + Val(strCnno(1))
                                If CrCessAmt = 0 Then CrCessAmt = Val(strCnno(0))
                                If Val(strCnno(6)) > 0 Then
                                End If
                                If (Val(strCnno(5)) = 0 Or Val(strCnno(5)) = 2) And strCnno(5) <> "" Then
                                ElseIf Val(strCnno(5)) = 1 Then
                                ElseIf Val(strCnno(5)) = 555 Then
                                End If
                                If strCnno(5) <> "" Then
                                    If Val(strCnno(5)) = 4 Then
                                        packingamt = packingamt + Val(strCnno(2))
                                        ExcessIGST = ExcessIGST + Val(strCnno(2))
                                    End If
                                End If
                            Next
                            CessAmt = CessAmt + CrCessAmt
                        End If
                    Next
                    CessAmt = Format(CessAmt, "#######0.00")
                    ' The last group has no following key change, so its credit notes are
                    ' netted here, on row k, after the loop. As for the other groups, credits
                    ' also reduce GstNetAmt.
                    dtMain.Rows(k).Item(4) = Format(Val(dtMain.Rows(k).Item(4)) - Val(CessAmt), "#######0.00")
                    GstNetAmt = GstNetAmt - Val(CessAmt)
                    ' ExcessIGST has gathered type 4 credit charges from every group. They are
                    ' taken off the charge total once, here, and only when rsdata2 has any rows.
                    GSTChgTotAmt = GSTChgTotAmt - Val(ExcessIGST)
                    CessAmt = 0
                End If
            End If
        End If

        'totals
        dtMain.Rows(1).Item(4) = Format(GstNetAmt, "#######0.00")
        ' Row 1 gets the report totals. Column 4 is all taxable values less netted credits, and
        ' column 5 is the type 3 and 4 charges less ExcessIGST. With no document rows both are
        ' 0.00.
        dtMain.Rows(1).Item(5) = Format(GSTChgTotAmt, "#######0.00")
    End Sub
End Module
