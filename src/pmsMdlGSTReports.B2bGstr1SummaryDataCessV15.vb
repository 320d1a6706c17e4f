' Builds B2B summary rows in a caller-supplied DataTable from sale, transfer, chalan, checkout,
' restaurant or food-and-service documents in the report period, with the sources chosen by the
' project code and, optionally, by the user. It first empties and refills the shared temp table
' with one row per tax name (name, percent, type). Every main query then joins its document lines
' to temp by tax name, so each line carries a percent (ddouble) and a type (dinteger). The source
' rows are read in date, number and percent order, and consecutive rows that share bstno, invoice
' number, gross and percent become one output row. mdlCommon.pmsCalTaxAmt returns a ';'-separated
' breakdown for each line that fills the amount columns, and row 1 of dtMain receives the counts
' and grand totals at the end.
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' dtMain must already hold the report columns, addressed both by index 0 to 12 and by the
    ''' names "Summary For B2B(4)" and "A2". It must also hold exactly three leading rows, because
    ''' detail rows are written from index 3 and totals go to row 1. FromDate and ToDate are
    ''' overwritten before use. prjname is compared upper-cased, so "pms" and "PMS" take the same
    ''' path. Any other code leaves the source table empty, so only the row 1 totals are written.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR1_ChangeForCess_12062019_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)
        ' A failing step, such as a failed query or a missing column, ends the report with its
        ' message.
        On Error GoTo DataFailed

        Dim apptabletax As New DataTable
        Dim dttaxoutput As New DataTable
        Dim dtadditionaltable As New DataTable
        ' sumgross and sumgross3 are sums for the current output row. sumgross2 restarts for every
        ' source row. sumgross1, sumgrossB2B and sumgrossB2C are grand totals written to row 1 at
        ' the end.
        Dim sumgross, sumgross2, sumgross3 As Double
        Dim icusStype As Integer
        Dim ipartyC As String
        Dim imax As Integer
        Dim igst As Integer
        Dim invtypestate As String
        Dim invectypestate As String
        Dim Inipara As String
        Dim JK_sSecCaption, JK_sFormCaption, JK_sByDefWidth, JK_sMustCaption1 As String
        Dim apptableTaxPlan As New DataTable
        Dim apptableTaxPlanStr As New DataTable
        Dim apptablepartymast As New DataTable
        Dim apptablecompany As New DataTable
        Dim apptableQuAmt1 As New DataTable
        Dim sumgross1 As Double = 0
        Dim sumgrossB2C As Double = 0
        Dim sumgrossB2B As Double = 0
        ' These tables are read once, before the loops; taxplan, taxplanstructure and Party are
        ' then handed to the per-line helpers for every source row instead of being queried again.
        apptableTaxPlan = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        apptableTaxPlanStr = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        apptablepartymast = mdlCommon.pmsFillTable("select * from Party", asCon)
        apptablecompany = mdlCommon.pmsFillTable("select * from Company", asCon)


        Dim saleCusr As String = ""
        ' The period always comes from the shared module values P_Dt1 and P_Dt2, so the dates the
        ' caller passes are replaced, and every date filter below uses these two.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2
        ' icusStype picks the PMS, JMS and TRA sources: 1 sales only, 2 transfers or chalans only,
        ' 3 both. igst does the same for HMS as a sum: 4 for checkouts, 2 for restaurant bills and
        ' 1 for food-and-service bills.
        icusStype = 1
        Dim sqlTransfer As String = ""
        Dim sqlSale As String = ""
        imax = 0
        igst = 0
        invectypestate = ""
        Dim invecrtypestate As String = ""
        ipartyC = ""
        Dim invrtypestate As String = ""
        Dim invfstypestate As String = ""

        ' With useCusParty the user picks the sources in the JK_LoadCusparty form, and the tick
        ' boxes in the first cell of its grid rows are read below; without it, fixed defaults
        ' apply.
        If useCusParty Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                JK_sSecCaption = "|SL|SALE,TRANSFEROUT"
                JK_sFormCaption = "Select All"
                JK_sByDefWidth = "1000"
                JK_sMustCaption1 = "1"
                ' SALE and TRANSFEROUT follow the |SL| marker; grid row 0 turns on the sale
                ' queries and row 1 the transfer-out queries through icusStype.
                JK_LoadCusparty(JK_sSecCaption, 1, JK_sFormCaption, JK_sByDefWidth, JK_sMustCaption1, 1,
                                asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' When the form reports JK_Close, the sub ends here, before temp is emptied and
                ' before anything is written to dtMain.
                If JK_FrmCusparty.JK_Close = True Then Exit Sub
                ' Both rows ticked give 3, only row 0 gives 1, and only row 1 gives 2. With
                ' neither ticked, icusStype keeps its starting value 1, so sales are still
                ' reported.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    icusStype = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        icusStype = 1
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            icusStype = 2
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            Else
                If UCase(prjname) = "TRA" Then
                    ' For TRA, row 0 turns on the sale queries and row 1 the unbilled chalan
                    ' queries, using the same icusStype values as PMS.
                    JK_sSecCaption = "|SL|BILL,CONSIGNMENT"
                    JK_sFormCaption = "Select All"
                    JK_sByDefWidth = "1000"
                    JK_sMustCaption1 = "1"
                    JK_LoadCusparty(JK_sSecCaption, 1, JK_sFormCaption, JK_sByDefWidth, JK_sMustCaption1, 1,
                                    asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                    If JK_FrmCusparty.JK_Close = True Then Exit Sub
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        icusStype = 3
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                            icusStype = 1
                        Else
                            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                                icusStype = 2
                            End If
                        End If
                    End If
                    JK_FrmCusparty.Close()
                Else
                    If UCase(prjname) = "HMS" Then
                        JK_sSecCaption = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                        JK_sFormCaption = "Select All"
                        JK_sByDefWidth = "1000"
                        JK_sMustCaption1 = "1"
                        JK_LoadCusparty(JK_sSecCaption, 1, JK_sFormCaption, JK_sByDefWidth, JK_sMustCaption1, 1,
                                        asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                        If JK_FrmCusparty.JK_Close = True Then Exit Sub
                        ' The nested tests add 4 for row 0, 2 for row 1 and 1 for row 2. For
                        ' example, rows 0 and 2 ticked give 5, which later picks the checkout and
                        ' food-and-service queries. No row ticked falls through to 7, the same
                        ' result as all three.
                        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                    igst = 7
                                Else
                                    igst = 6
                                End If
                            Else
                                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                    igst = 5
                                Else
                                    igst = 4
                                End If
                            End If
                        Else
                            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                    igst = 3
                                Else
                                    igst = 2
                                End If
                            Else
                                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                    igst = 1
                                Else
                                    igst = 7
                                End If
                            End If
                        End If
                        JK_FrmCusparty.Close()
                    End If
                End If

            End If
        Else
            ' Without the form, PMS, JMS and TRA report sales only, and HMS reports all three of
            ' its sources.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                icusStype = 1
            Else
                If UCase(prjname) = "HMS" Then
                    igst = 7
                End If
            End If
        End If

        Dim apptable1 As New DataTable
        Dim apptableQu As New DataTable
        Dim apptableTaxTemp As New DataTable
        Dim apptable3 As New DataTable
        ' boolOn1 and boolOn2 decide whether zero-percent tax names used by category 3 and
        ' category 2 products in the period are added to temp. Node adds those categories to the
        ' PMS/JMS product filter. node1 to Node7 are never set to anything but empty text, so they
        ' add nothing to the SQL they are spliced into.
        Dim boolOn1 As Boolean = False
        Dim boolOn2 As Boolean = False
        Dim blnNilAll As Boolean = False
        Dim Node As String = ""
        Dim node1 As String = ""
        Dim Node2 As String = ""
        Dim Node3 As String = ""
        Dim Node4 As String = ""
        Dim Node5 As String = ""
        Dim Node6 As String = ""
        Dim Node7 As String = ""

        ' The flag tests run in a fixed order, and each later test overwrites Node, so the last
        ' true flag decides the category clause. For example, ExAll with NilAll leaves only
        ' category 2 in Node while both boolOn flags stay set. ExNilHsn, ExHsn, NilHsn, NonGstHsn
        ' and NonOpt clear Node but never reset boolOn1 or boolOn2. So ExNilAll with ExHsn still
        ' loads the zero-percent names into temp, while the PMS/JMS filter keeps only categories
        ' 0, 1 and null.
        If ExNilAll = True Then
            Node = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
            boolOn1 = True
            boolOn2 = True
        End If
        If ExNilHsn = True Then
            Node = ""
            node1 = ""
            Node2 = ""
            Node3 = ""
            Node4 = ""
            Node5 = ""
            Node6 = ""
            Node7 = ""
        End If
        If ExAll = True Then
            Node = " or product.gstProdCategory=3 "
            boolOn1 = True
        End If
        If ExHsn = True Then
            Node = ""
            node1 = ""
            Node2 = ""
            Node3 = ""
            Node4 = ""
            Node5 = ""
            Node6 = ""
            Node7 = ""
        End If
        If NilAll = True Then
            Node = " or product.gstProdCategory=2 "
            boolOn2 = True
        End If
        If NilHsn = True Then
            Node = ""
            node1 = ""
            Node2 = ""
            Node3 = ""
            Node4 = ""
            Node5 = ""
            Node6 = ""
            Node7 = ""
        End If
        ' NonGstAll only widens the PMS/JMS filter to category 4; it sets no boolOn flag, so it
        ' adds no rows to temp.
        If NonGstAll = True Then
            Node = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            Node = ""
            node1 = ""
            Node2 = ""
            Node3 = ""
            Node4 = ""
            Node5 = ""
            Node6 = ""
            Node7 = ""
        End If
        If NonOpt = True Then
            Node = ""
            node1 = ""
            Node2 = ""
            Node3 = ""
            Node4 = ""
            Node5 = ""
            Node6 = ""
            Node7 = ""
        End If
        ' temp is a shared scratch table that every main query joins to. It is emptied here and
        ' refilled below, so the delete must come before the inserts, and both must finish before
        ' the report queries run. pmsFillTable serves to execute the statement, and its returned
        ' table is not needed.
        Inipara = "delete * from temp"
        apptableTaxTemp = mdlCommon.pmsFillTable(Inipara, asCon)
        Dim sqmhmr, sqmhmrTr, sqmhmrAll As String
        ' These are the plans whose account is not a GSTTYPE=1 account, at their full percent.
        ' Plans with gsttype 0 are left out.
        Inipara = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        ' JK_sSecCaption is reused here as SQL. Plans whose account appears with GSTTYPE=1 are
        ' listed at half their percent, so an 18 percent plan is stored as 9. The other plans come
        ' from Inipara at full percent.
        JK_sSecCaption = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"

        ' The 555 queries collect tax names at percent 0 that were used in the period by category
        ' 3 products (boolOn1), category 2 products (boolOn2) or either (both flags). They read
        ' sale lines for icusStype 1, transfer-out lines for 2, and both for 3. The literal 555 is
        ' stored as the dinteger of these names in temp, and the parsing loop below has its own
        ' branch for a type field of 555.
        If icusStype = 1 Then
            If boolOn1 = True And boolOn2 = True Then
                sqmhmr = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 "
            Else
                If boolOn1 = True Then
                    sqmhmr = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 "
                Else
                    If boolOn2 = True Then
                        sqmhmr = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 "
                    End If
                End If
            End If
            ' sqmhmrAll holds the statement used in the temp union; for icusStype 1 it is the sale
            ' list alone.
            sqmhmrAll = sqmhmr
        Else
            If icusStype = 2 Then
                If boolOn1 = True And boolOn2 = True Then
                    sqmhmrTr = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 "
                Else
                    If boolOn1 = True Then
                        sqmhmrTr = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 "
                    Else
                        If boolOn2 = True Then
                            sqmhmrTr = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 "
                        End If
                    End If
                End If
                sqmhmrAll = sqmhmrTr
            Else
                If icusStype = 3 Then
                    If boolOn1 = True And boolOn2 = True Then
                        sqmhmr = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 "
                    Else
                        If boolOn1 = True Then
                            sqmhmr = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 "
                        Else
                            If boolOn2 = True Then
                                sqmhmr = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 "
                            End If
                        End If
                    End If
                    If boolOn1 = True And boolOn2 = True Then
                        sqmhmrTr = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 "
                    Else
                        If boolOn1 = True Then
                            sqmhmrTr = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 "
                        Else
                            If boolOn2 = True Then
                                sqmhmrTr = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 "
                            End If
                        End If
                    End If
                    ' For icusStype 3 the sale and transfer lists are unioned and re-selected with
                    ' distinct, so a tax name used in both is listed once.
                    sqmhmrAll = "Select distinct taxname,per1,gsttype from (" & sqmhmr & " union all " & sqmhmrTr & ")"
                End If

            End If
        End If
        ' The zero-percent list joins the union only when a boolOn flag is set, because sqmhmrAll
        ' is assigned only in that case.
        If boolOn1 = True Or boolOn2 = True Then
            apptableTaxTemp = mdlCommon.pmsFillTable(Inipara & " union all " & sqmhmrAll & " union all " & JK_sSecCaption, asCon)
        Else
            apptableTaxTemp = mdlCommon.pmsFillTable(Inipara & " union all " & JK_sSecCaption, asCon)
        End If

        ' Each union row becomes one temp row. The name goes to dstring with single quotes
        ' doubled. The percent goes to ddouble, written with the invariant culture so a value such
        ' as 2.5 keeps its dot under a comma-decimal locale. The type goes to dinteger.
        For intiloop1 As Integer = 0 To apptableTaxTemp.Rows.Count - 1
            Inipara = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(apptableTaxTemp.Rows(intiloop1)(0).ToString, "'", "''") & "'," & Convert.ToString(apptableTaxTemp.Rows(intiloop1)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & apptableTaxTemp.Rows(intiloop1)(2) & ")"
            apptable3 = mdlCommon.pmsFillTable(Inipara, asCon)
        Next

        ' apptableQuAmt1 pairs each temp row with its plan's account and is passed to pmsCalTaxAmt
        ' for every line. It is read after the inserts so that it matches the rebuilt temp.
        Inipara = "Select temp.*,Taxplan.account from temp left join Taxplan on temp.dstring=Taxplan.taxname"
        apptableQuAmt1 = mdlCommon.pmsFillTable(Inipara, asCon)

        ' The union result and the last insert result are not read again once temp is filled.
        apptableTaxTemp.Dispose()
        apptable3.Dispose()
        ' PMS and JMS read sale and transfer-out lines grouped by invoice, product, batch, tax
        ' name, discount percent, rate and mrp, with quantities, tax and rupee discounts summed.
        ' Repeated lines of one product and batch therefore arrive as a single row.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' Only parties with a non-empty bstno are taken. The WHERE test temp.dinteger <> 4
            ' drops type 4 lines, and it also drops any line whose tax name has no temp row,
            ' because the left join leaves Null there. With ExAll, the category test reads
            ' categories 1, 0, 3 or null. Dates are formatted month first, with escaped slashes,
            ' so Access reads the # literals the same way under any locale.
            sqlSale = "SELECT  'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE, " &
                " StateMaster.StateName, sale.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, sum(saledetail.quantity) as quantity, " &
                " sum(saledetail.freequantity) as freequantity, sum(saledetail.repqty) as repqty, saledetail.taxper, sum(saledetail.tax) as tax,  sale.orderno, sale.orderdate, saledetail.discountper, sum(saledetail.discountrs) as discountrs, sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp," &
                "sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger " &
                "FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" &
                " LEFT JOIN temp ON saledetail.taxper = temp.dstring where party.bstno <>'' and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=0 " & Node & " " & node1 & " " & Node2 & "  or product.gstProdCategory is null ) and temp.dinteger <> 4   " &
                "group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper,  sale.orderno, sale.orderdate, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype, temp.ddouble , temp.dinteger"
            ' Transfers count only when postinginaccount is -1, the value Access stores for True.
            ' They carry an empty series name so that their columns line up with the sale query in
            ' the union.
            sqlTransfer = " SELECT  'T' as doctype,transferout.invno,'' as seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                " StateMaster.StateName, transferout.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, sum(transferoutdetail.quantity) as quantity, " &
                " sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, sum(transferoutdetail.tax) as tax,  transferout.orderno, transferout.orderdate, transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, sum(transferoutdetail.DisForNet) as DisForNet , transferoutdetail.rate, transferoutdetail.mrp," &
                "transferout.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger " &
                "FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1)  LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" &
                " LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring where party.bstno <>'' and transferout.postinginaccount=-1 AND transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & Node & " " & node1 & " " & Node2 & " or product.gstProdCategory is null ) and temp.dinteger <> 4 " &
                " group by transferout.invno,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, transferout.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper,  transferout.orderno, transferout.orderdate, transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype, temp.ddouble , temp.dinteger"

            ' icusStype 3 unions both sources, while 1 and 2 pick one. The two column lists match
            ' in count and order, as UNION ALL requires.
            If icusStype = 3 Then
                saleCusr = sqlSale + " union all " + sqlTransfer
            Else
                If icusStype = 2 Then
                    saleCusr = sqlTransfer
                Else
                    If icusStype = 1 Then
                        saleCusr = sqlSale
                    End If
                End If
            End If
            ' Sorting by date, series, number, percent and tax name keeps the lines of one invoice
            ' at one percent next to each other. The grouping loops rely on this because they
            ' compare each row only with the one before it.
            apptable1 = mdlCommon.pmsFillTable(saleCusr + " order by  invdate,seriesname,csno, temp.ddouble,taxper", asCon)
        Else
            If UCase(prjname) = "TRA" Then
                ' TRA settings come from parameter2. TAXAMTFORGST sets a minimum gross, default 0,
                ' that a sale or chalan must exceed. TAXPERCENTFORB2B sets the percent, default 5,
                ' used for documents saved without tax. An empty or missing value keeps the
                ' default, and a fractional value is rounded when it is stored in these Integer
                ' variables.
                Dim imingross As Integer = 0
                apptabletax = mdlCommon.pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
                If apptabletax.Rows.Count > 0 Then
                    If apptabletax.Rows(0)("FieldValue1").ToString <> "" Then
                        imingross = Val(apptabletax.Rows(0)("FieldValue1").ToString)
                    End If
                Else
                    imingross = 0
                End If
                apptabletax.Dispose()
                Dim itaxB2B As Integer = 5
                apptabletax = mdlCommon.pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
                If apptabletax.Rows.Count > 0 Then
                    If apptabletax.Rows(0)("FieldValue1").ToString <> "" Then
                        itaxB2B = Val(apptabletax.Rows(0)("FieldValue1").ToString)
                    End If
                Else
                    itaxB2B = 5
                End If
                apptabletax.Dispose()
                ' Taxed TRA sales (sale.taxper not 0) take their tax name from sale.TAXPLAN and
                ' their percent and type from temp. gtotal is TaxAmountOn when that is present and
                ' positive, and otherwise the sale total. DISTINCT removes the repeats that the
                ' chalan and chalandetail joins would create.
                sqlSale = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " &
                    " StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax, " &
                    " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger " &
                    "FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  LEFT JOIN party ON sale.pcode = party.pcode)" &
                    " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON sale.TAXPLAN = temp.dstring" &
                    " where party.faxno <>'' and sale.taxper<>0 and sale.gross > " & imingross & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
                ' The first tax plan, in name order, with percent equal to half of itaxB2B names
                ' the rows below; with none, their tax name is empty. With the default of 5, the
                ' lookup is percent=2.5.
                Inipara = " select distinct taxname from taxplan where percent=" & Val(itaxB2B / 2) & " order by taxname"
                dtadditionaltable = mdlCommon.pmsFillTable(Inipara, asCon)
                Dim shalftaxname As String = ""
                ' Quotes in the found name are doubled because the name is spliced into the SQL as
                ' a string literal.
                If dtadditionaltable.Rows.Count > 0 Then shalftaxname = Replace(dtadditionaltable.Rows(0).Item("taxname").ToString, "'", "''")
                ' Untaxed TRA sales (sale.taxper = 0) are listed under shalftaxname at half of
                ' itaxB2B, with dinteger fixed at 0 and no temp join. For example, an itaxB2B of
                ' 12 gives a ddouble of 6.
                invtypestate = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " &
                    " StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & shalftaxname & "'  AS TAXPER, saledetail.tax, " &
                    " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal,0 as  ReverseChargeBasis, " & Val(itaxB2B / 2) & " as ddouble , 0 as dinteger" &
                    " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " &
                    " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                    " where party.faxno <>'' and sale.taxper=0 and sale.gross > " & imingross & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "
                ' Unbilled chalans (billno '0') are listed as doctype U, with rtotal as gross and
                ' their own gtotal, and must exceed imingross. Taxed chalans use temp like the
                ' taxed sales. The untaxed ones in invecrtypestate take the half-percent name, as
                ' invtypestate does.
                invectypestate = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " &
                    " StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax, " &
                    " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger " &
                    "FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)   LEFT JOIN party ON chalan.ccode = party.pcode)" &
                    " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring" &
                    " where party.faxno <>'' and chalan.billno='0' and chalan.taxper<>0 and chalan.rtotal > " & imingross & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
                invecrtypestate = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " &
                    " StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, '" & shalftaxname & "'  AS TAXPER, 0 as tax, " &
                    " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal,0 as  ReverseChargeBasis, " & Val(itaxB2B / 2) & " as ddouble , 0 as dinteger" &
                    " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " &
                    " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                    " where party.faxno <>'' and chalan.billno='0' and chalan.taxper=0 and chalan.rtotal > " & imingross & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

                ' icusStype 3 combines taxed and untaxed sales and chalans, 2 takes only chalans,
                ' and 1 only sales. Ordering by the output names ddouble and taxper works in every
                ' branch, including the untaxed queries that have no temp join.
                If icusStype = 3 Then
                    saleCusr = sqlSale + " union all " + invtypestate + " union all " + invectypestate + " union all " + invecrtypestate
                Else
                    If icusStype = 2 Then
                        saleCusr = invectypestate + " union all " + invecrtypestate
                    Else
                        If icusStype = 1 Then
                            saleCusr = sqlSale + " union all " + invtypestate
                        End If
                    End If
                End If
                apptable1 = mdlCommon.pmsFillTable(saleCusr + " order by  invdate,seriesname,csno, ddouble,taxper", asCon)

            Else
                ' HMS reads checkout room lines (C), restaurant bill lines (R) and
                ' food-and-service bill lines (F). Each is limited to a non-empty bstno, to a
                ' room, item or service category of 0, 1 or null, and to tax names found in temp
                ' that are not type 4.
                If UCase(prjname) = "HMS" Then
                    Dim invrestypestate As String = ""
                    invectypestate = "SELECT  'C' as doctype, Checkout.CheckOutNo as invno , Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno,checkin.name as PartyName, checkin.statecode AS STATECODE, " &
                        " StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity, " &
                        " 0 as freequantity, checkoutdetail.TaxPer,  checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,0 as ReverseChargeBasis,temp.ddouble , temp.dinteger " &
                        "FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno)  LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno)" &
                        " left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring" &
                        " where checkin.bstno <>'' and Checkout.CheckOutDate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "
                    ' The restaurant bill number drops the BILLSERIES prefix when one is set, and
                    ' Val turns the rest into a number, so prefix "RB" and bill "RB45" give 45.
                    ' invrtypestate wraps this query to add ReverseChargeBasis 0 in the position
                    ' the checkout query uses.
                    invrestypestate = " SELECT  'R' as doctype, val(IIF(ISNULL(BILLSERIES),RestaurentBill.BILLNO,MID(RestaurentBill.BILLNO,LEN(BILLSERIES)+1,LEN(RestaurentBill.BILLNO)))) as invno , restaurentbill.Billdate as invdate, restaurentbill.bstno,'' as PartyName, restaurentbill.STATECODE, " &
                        " StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity,   0  as freequantity, RestaurentBilldetail.taxper,  RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger " &
                        "FROM ((((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno)  left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring)LEFT JOIN RESTAURENT ON RestaurentBill.RestaurentNo=RESTAURENT.SNO " &
                        " where restaurentbill.bstno <>''  AND restaurentbill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
                    invrtypestate = "SELECT  doctype, invno , invdate, bstno, PartyName, STATECODE, StateName, gross, quantity, freequantity, taxper,  discountper, discountrs, DisForNet, rate, mrp, 0 as ReverseChargeBasis, ddouble , dinteger from (" & invrestypestate & ")as mr"
                    invfstypestate = " SELECT  'F' as doctype,val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno,'' as PartyName, FoodNServiceBill.STATECODE, " &
                        " StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,   0  as freequantity, FoodBilldetail.taxper,  Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, 0 as ReverseChargeBasis, temp.ddouble , temp.dinteger " &
                        "FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno)  left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring where FoodNServiceBill.bstno <>''  AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
                    ' Service lines of food-and-service bills come from ServiceBilldetail and are
                    ' tagged F like the food lines, so both kinds print under the same F&S-
                    ' number.
                    Dim invstypestate As String = " SELECT  'F' as doctype, val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno,'' as PartyName, FoodNServiceBill.STATECODE, " &
                        " StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,   0  as freequantity, ServiceBilldetail.taxper,  ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, 0 as ReverseChargeBasis, temp.ddouble , temp.dinteger " &
                        "FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno)  left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring where FoodNServiceBill.bstno <>''  AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "
                    ' UNION ALL keeps a food line and a service line of one bill that match in
                    ' every selected column.
                    invfstypestate = invfstypestate & " union all " & invstypestate
                    Inipara = ""
                    ' igst maps to source sets: 7 is all three, 6 is checkout and restaurant, 5 is
                    ' checkout and food-and-service, 4 is checkout only, 3 is restaurant and
                    ' food-and-service, 2 is restaurant only, and 1 is food-and-service only.
                    ' Unions order by the output names invdate and invno, while the checkout-only
                    ' statements order by the qualified checkout columns.
                    If igst = 7 Then
                        If invrtypestate <> "" And invfstypestate <> "" Then
                            Inipara = invectypestate + " union all " + invrtypestate + " union all " + invfstypestate + " order by  invdate,invno, temp.ddouble,taxper"
                        Else
                            Inipara = invectypestate + " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                        End If
                    Else
                        If igst = 6 Then
                            If invrtypestate <> "" Then
                                Inipara = invectypestate + " union all " + invrtypestate + " order by  invdate,invno, temp.ddouble,taxper"
                            Else
                                Inipara = invectypestate + " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                            End If
                        Else
                            If igst = 5 Then
                                If invfstypestate <> "" Then
                                    Inipara = invectypestate + " union all " + invfstypestate + " order by  invdate,invno, temp.ddouble,taxper"
                                Else
                                    Inipara = invectypestate + " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                                End If
                            Else
                                If igst = 4 Then
                                    Inipara = invectypestate + " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                                Else
                                    If igst = 3 Then
                                        If invrtypestate <> "" And invfstypestate <> "" Then
                                            Inipara = invrtypestate + " union all " + invfstypestate + " order by  invdate,invno, temp.ddouble,taxper"
                                        End If
                                    Else
                                        If igst = 2 Then
                                            If invrtypestate <> "" Then
                                                Inipara = invrtypestate + " order by invdate,invno, ddouble,taxper"

                                            End If
                                        Else
                                            If igst = 1 Then
                                                If invfstypestate <> "" Then
                                                    Inipara = invfstypestate + " order by  invdate,invno, temp.ddouble,taxper"
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    apptable1 = mdlCommon.pmsFillTable(Inipara, asCon)
                End If
            End If

        End If

        Dim shsnno As String = ""
        Dim shsnno1 As String = ""
        Dim sInvNo1 As String = ""
        Dim sInvNo As String = ""
        Dim sdoctype1 As String = ""
        Dim sdoctype As String = ""
        Dim spartydtl As String = ""
        Dim spartydtlb As String = ""
        Dim imain As Integer = 0
        Dim iSub As Integer = 0
        Dim iChild As Integer = 0
        sumgross = 0
        sumgross3 = 0

        ' The first pass appends one blank row to dtMain for each change in the key (bstno,
        ' invoice number, gross and percent) between consecutive rows, compared without regard to
        ' case. Lines at 5, 5 and 12 percent on one invoice give two new rows, and the second pass
        ' fills exactly these rows.
        For iChild = 0 To apptable1.Rows.Count - 1
            spartydtl = apptable1.Rows(iChild)("bstno").ToString & " " & apptable1.Rows(iChild)("InvNo").ToString & " " & apptable1.Rows(iChild)("gross").ToString & " " & apptable1.Rows(iChild)("ddouble").ToString
            If UCase(spartydtl) <> UCase(spartydtlb) Then
                Dim sakldrow As DataRow = dtMain.NewRow
                dtMain.Rows.Add(sakldrow)
            End If
            ' spartydtlb holds the previous row's key and starts empty, so the first source row
            ' always adds a row.
            spartydtlb = apptable1.Rows(iChild)("bstno").ToString & " " & apptable1.Rows(iChild)("InvNo").ToString & " " & apptable1.Rows(iChild)("gross").ToString & " " & apptable1.Rows(iChild)("ddouble").ToString

        Next iChild
        spartydtl = ""
        spartydtlb = ""
        ' iRow starts at 2 and is raised before the first write, so detail lands from index 3, the
        ' first appended row when dtMain arrived with three rows.
        Dim iRow As Integer = 2
        Dim iflag As Boolean = False
        Dim isl As Integer = 3
        iChild = 0
        Dim isrno As Integer = 0
        For iChild = 0 To apptable1.Rows.Count - 1
            spartydtl = apptable1.Rows(iChild)("bstno").ToString & " " & apptable1.Rows(iChild)("InvNo").ToString & " " & apptable1.Rows(iChild)("gross").ToString & " " & apptable1.Rows(iChild)("ddouble").ToString
            ' A new key moves to the next output row and restarts sumgross and sumgross3, so
            ' columns 11 and 12 build up over all source rows that share one key.
            If UCase(spartydtl) <> UCase(spartydtlb) Then
                iRow = iRow + 1
                sumgross3 = 0
                sumgross = 0
            End If
            spartydtlb = apptable1.Rows(iChild)("bstno").ToString & " " & apptable1.Rows(iChild)("InvNo").ToString & " " & apptable1.Rows(iChild)("gross").ToString & " " & apptable1.Rows(iChild)("ddouble").ToString
            sumgross2 = 0
            ' Every source row of a key rewrites the party, number, date, gross and state columns
            ' with the same document-level values.
            dtMain.Rows(iRow).Item(0) = apptable1.Rows(iChild)("bstno")
            dtMain.Rows(iRow).Item(1) = apptable1.Rows(iChild)("PartyName")
            ' Invoice numbers are written as read for PMS, JMS and TRA. HMS adds a doctype prefix
            ' (CHKOUT-, RES- or F&S-) so that numbers from its three bill series stay apart.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                dtMain.Rows(iRow).Item(2) = apptable1.Rows(iChild)("InvNo")
            Else
                If UCase(prjname) = "HMS" Then
                    If UCase(apptable1.Rows(iChild)("doctype").ToString) = "C" Then
                        dtMain.Rows(iRow).Item(2) = "CHKOUT-" & apptable1.Rows(iChild)("InvNo")
                    Else
                        If UCase(apptable1.Rows(iChild)("doctype").ToString) = "R" Then
                            dtMain.Rows(iRow).Item(2) = "RES-" & apptable1.Rows(iChild)("InvNo")
                        Else
                            If UCase(apptable1.Rows(iChild)("doctype").ToString) = "F" Then
                                dtMain.Rows(iRow).Item(2) = "F&S-" & apptable1.Rows(iChild)("InvNo")
                            End If
                        End If
                    End If
                End If
            End If
            ' The date shows as day, short month name and year. Gross shows with two decimals and
            ' no grouping, so 1234.5 becomes 1234.50.
            dtMain.Rows(iRow).Item(3) = Format(apptable1.Rows(iChild)("InvDate"), "dd-MMM-yyyy")
            dtMain.Rows(iRow).Item(4) = Format(apptable1.Rows(iChild)("Gross"), "########0.00")
            sInvNo = apptable1.Rows(iChild)("InvNo")
            sdoctype = apptable1.Rows(iChild)("doctype")
            Dim dtotTCS As Double = 0
            ' sumgross1 adds each document's gross once, only when the invoice number or doctype
            ' differs from the previous row, so a sale and a chalan with the same number are both
            ' counted. For TRA, the first row of a document passes gtotal to pmsCalTaxAmt, and
            ' later rows pass 0.
            If sInvNo <> sInvNo1 Or sdoctype <> sdoctype1 Then
                sumgross1 = sumgross1 + apptable1.Rows(iChild)("Gross")
                If UCase(prjname) = "TRA" Then
                    dtotTCS = Val(apptable1.Rows(iChild)("gtotal").ToString)
                End If
            End If
            sdoctype1 = apptable1.Rows(iChild)("doctype")
            sInvNo1 = apptable1.Rows(iChild)("InvNo")
            ' The state column stays empty unless both state code and state name came through the
            ' left joins; code 5 with name "North" gives "5-North".
            If Not IsDBNull(apptable1.Rows(iChild)("StateCode")) And Not IsDBNull(apptable1.Rows(iChild)("StateName")) Then
                dtMain.Rows(iRow).Item(5) = apptable1.Rows(iChild)("StateCode") & "-" & apptable1.Rows(iChild)("StateName")
            End If
            ' The PMS, JMS, TRA and HMS queries all select 0 for ReverseChargeBasis, so their rows
            ' get N.
            If apptable1.Rows(iChild)("ReverseChargeBasis") = 0 Then
                dtMain.Rows(iRow).Item(6) = "N"
            Else
                dtMain.Rows(iRow).Item(6) = "Y"
            End If
            ' Every output row gets "Regular" in column 8 and an empty column 9.
            dtMain.Rows(iRow).Item(8) = "Regular"
            dtMain.Rows(iRow).Item(9) = ""
            Dim stringamtiniti As String = ""
            Dim doubledisamt As Double = 0
            ' The discountrs and DisForNet amounts are each passed through txcNum and added, then
            ' handed to pmsCalTaxAmt as one discount figure.
            doubledisamt = txcNum(apptable1.Rows(iChild)("discountrs")) + txcNum(apptable1.Rows(iChild)("DisForNet"))

            ' pmsCalTaxAmt gets the line's tax name, quantity, rate, mrp, free quantity and
            ' discount percent, the combined discount, the preloaded tax tables, the project code,
            ' dtotTCS and the temp-with-account table. The breakdown in stringamtiniti is parsed
            ' below only when it is not empty.
            Dim taxamtval As Double = mdlCommon.pmsCalTaxAmt(asCon, apptable1.Rows(iChild)("taxper"), apptable1.Rows(iChild)("quantity"), apptable1.Rows(iChild)("rate"), apptable1.Rows(iChild)("mrp"), apptable1.Rows(iChild)("freequantity"), apptable1.Rows(iChild)("discountper"), 0, 0, 0, doubledisamt, stringamtiniti, apptableTaxPlan, apptableTaxPlanStr, prjname, dtotTCS, apptableQuAmt1)
            Dim dtaxamt1 As Double = 0
            Dim dtaxamt2 As Double = 0
            Dim taxstring() As String
            sumgross2 = 0
            If stringamtiniti <> "" Then
                ' The breakdown is a list of entries separated by "|PMS|", and each entry is a
                ' ';'-separated field list. Fields 0, 1, 2, 3, 5 and 6 are read, so an entry with
                ' fewer than seven fields raises an index error that ends the report.
                Dim istring() As String = Split(stringamtiniti, "|PMS|")
                For iloop As Integer = 0 To istring.Length - 1
                    taxstring = Split(istring(iloop), ";")
                    Dim spartyx As String = ""
                    spartyx = mdlCommon.asFilterParty(apptablepartymast, Val(taxstring(3)))
                    ' dtaxamt1 sums field 1 over the entries. dtaxamt2 keeps field 0 of the first
                    ' entry where it is non-zero, so entries with field 0 of 0, 40 and 60 leave
                    ' 40.
                    dtaxamt1 = dtaxamt1 + Val(taxstring(1))
                    If dtaxamt2 = 0 Then
                        dtaxamt2 = Val(taxstring(0))
                    End If
                    ' Column 7 shows 100 minus field 6 when field 6 is positive, so 35 gives
                    ' 65.00. A later entry with a positive field 6 replaces an earlier one.
                    If Val(taxstring(6)) > 0 Then
                        dtMain.Rows(iRow).Item(7) = Format(100 - Val(taxstring(6)), "#######0.00")
                    End If
                    ' Field 5 is a type code. Types 0 and 2 add field 1 to sumgross2, and column
                    ' 10 shows the running sum, so type 0 with 100 then type 2 with 50 leave
                    ' 150.00. Types 1 and 555 write that entry's field 1 alone, replacing the
                    ' column. An empty type is excluded because Val("") is 0 and would otherwise
                    ' count as type 0.
                    If (Val(taxstring(5)) = 0 Or Val(taxstring(5)) = 2) And taxstring(5) <> "" Then
                        sumgross2 = sumgross2 + Val(taxstring(1))
                        dtMain.Rows(iRow).Item(10) = Format(sumgross2, "#######0.00")
                    ElseIf Val(taxstring(5)) = 1 Then
                        dtMain.Rows(iRow).Item(10) = Format(Val(taxstring(1)), "#######0.00")
                    ElseIf Val(taxstring(5)) = 555 Then
                        dtMain.Rows(iRow).Item(10) = Format(Val(taxstring(1)), "#######0.00")
                    End If
                    ' Type 4 entries add field 2 to sumgross3 for column 12 of this output row,
                    ' and to sumgrossB2C for the row 1 total.
                    If taxstring(5) <> "" Then
                        If Val(taxstring(5)) = 4 Then
                            sumgross3 = sumgross3 + Val(taxstring(2))
                            dtMain.Rows(iRow).Item(12) = Format(sumgross3, "#######0.00")
                            sumgrossB2C = sumgrossB2C + Val(taxstring(2))
                        End If
                    End If
                Next
            End If
            ' Column 11 builds up dtaxamt2 over the rows of the current key and restarts when the
            ' key changes. sumgrossB2B keeps the grand total for row 1.
            sumgross = sumgross + Val(dtaxamt2)
            dtMain.Rows(iRow).Item(11) = Format(sumgross, "#######0.00")
            sumgrossB2B = sumgrossB2B + Val(dtaxamt2)

        Next
        imain = 0
        iSub = 0
        ' ToTable(True, column) returns the distinct values of one column over the rows visible in
        ' dtMain's DefaultView, the leading rows included, and 3 is taken off each count. For
        ' example, 7 distinct values in "Summary For B2B(4)" give 4 in row 1, column 0.
        Dim apptablct1 As DataTable = dtMain.DefaultView.ToTable(True, "Summary For B2B(4)")
        imain = apptablct1.Rows.Count
        Dim apptablct2 As DataTable = dtMain.DefaultView.ToTable(True, "A2")
        iSub = apptablct2.Rows.Count

        ' Row 1 receives the totals: the two adjusted distinct counts in columns 0 and 2, the
        ' gross of distinct documents in column 4, and the sums of dtaxamt2 and of type 4 field 2
        ' in columns 11 and 12.
        dtMain.Rows(1)(0) = imain - 3
        dtMain.Rows(1)(2) = iSub - 3
        dtMain.Rows(1)(4) = Format(sumgross1, "#######0.00")
        dtMain.Rows(1)(11) = Format(sumgrossB2B, "#######0.00")
        dtMain.Rows(1)(12) = Format(sumgrossB2C, "#######0.00")
        ' Exit Sub keeps the normal path from running into the handler's message box.
        Exit Sub
DataFailed:
        ' On error the message is shown and the routine ends, and the rows already appended to
        ' dtMain and the rebuilt temp table stay as they are.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Module
