' Builds the lines of a GST purchase summary for parties with no bstno value and writes them into
' dtMain: one line per run of party, invoice number, gross and tax rate, plus a totals line in row
' 1. When useCusParty is True it first asks the user through JK_FrmCusparty whether to read
' purchases, transfers-in or both, and which number and date to key on. It then rebuilds the
' shared temp table, which maps each tax name to a rate and a gst type and is joined into the
' report query. The single sorted query result is walked twice: once to append blank rows, once to
' fill them by calling mdlCommon.pmsCalTaxAmt per detail line and splitting its breakdown string
' into tax columns. On Error Resume Next is active throughout, so a failing statement is skipped
' and execution continues.
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports System.Web
Imports System.Data.OleDb
Imports System.Data


Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Preconditions drawn from the indexing below: dtMain must already hold exactly three rows
    ''' (indices 0 to 2) and at least 17 columns, two of them named "Summary Of Supplies From
    ''' Unregistered Suppliers B2BUR(4B)" and "A1". The FromDate and ToDate arguments are replaced
    ''' before use. If ssno1 and ssno2 are both 1, ssno1 takes precedence. With flag True, dtmain2
    ''' ends up as a copy of dtMain.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryPURGSTR2(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False)
        ' From here on any statement that raises an error, such as reading a missing grid row or
        ' doing arithmetic on a DBNull field, is skipped and the next statement runs, so callers
        ' never see an exception from this method.
        On Error Resume Next
        Dim drNew As DataRow
        Dim dtemp As New DataTable
        Dim dtdisplayarr As New DataTable
        Dim dtTemp11 As New DataTable
        Dim SSQL As String

        Dim GrandTotal As Double = 0
        Dim TotalCess As Double = 0
        Dim dblttlofc As Double = 0
        Dim TaxableAmt As Double
        Dim TotalGrossCESS As Double
        Dim dblTaxRate As Double
        Dim CGST As Double
        Dim IGST As Double
        Dim SGST As Double

        Dim optPartyNo As Integer
        Dim retnType As Integer
        Dim partytype As Integer
        Dim counter As Integer
        Dim q2 As Integer
        Dim Ctr As Integer
        Dim totalrows As Integer
        Dim taxctr As Integer
        Dim intSummaryRows As Integer
        Dim intA1Rows As Integer

        Dim remark As String
        Dim prev_PartyName As String
        Dim curr_inv1 As String
        Dim prev_inv1 As String
        Dim curr_DocType As String
        Dim prev_DocType As String
        Dim ope As String
        Dim s As String
        Dim ProdQry As String
        Dim Tempstr As String
        Dim SelectPrimaryKey3 As String
        Dim SelectPrimaryKey4 As String
        Dim SortPrimaryKey3 As String
        Dim SortPrimaryKey4 As String
        Dim GroupbyInvNoDate3 As String
        Dim GroupbyInvNoDate4 As String

        Dim dtTAXPlan As New DataTable
        Dim dtdsign As New DataTable
        Dim dtpty As New DataTable
        Dim dtcom As New DataTable

        ' dtmain2 is emptied of rows and columns only when flag is set; the ByRef parameter is
        ' reassigned to a fresh copy at the end, so this clears the table object the caller
        ' originally passed.
        If flag Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If

        ' These lookups are loaded once per call and reused. The tax plan and structure tables go
        ' to pmsCalTaxAmt for every detail line, Party feeds asFilterParty, and Company row 0
        ' supplies partytype and the home state code for the intra/inter test.
        dtTAXPlan = pmsFillTable("Select * from taxplan", asCon)
        dtdsign = pmsFillTable("select * from taxplanstructure", asCon)
        dtpty = pmsFillTable("select * from Party", asCon)
        dtcom = pmsFillTable("select * from Company", asCon)

        ' The caller's FromDate and ToDate are overwritten here by P_Dt1 and P_Dt2, so the query
        ' range always comes from those two values, whatever dates the caller passed in.
        FromDate = P_Dt1
        ToDate = P_Dt2

        ' These are the defaults used when no dialog is shown or nothing is ticked; optPartyNo 1
        ' later selects the purchase-only query.
        optPartyNo = 1
        Tempstr = ""
        ProdQry = ""
        retnType = 0

        ' When the dialog is used, its ticks replace optPartyNo and the passed ssno1 and ssno2;
        ' otherwise the caller's ssno1 and ssno2 are kept as given.
        If useCusParty = True Then

            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then

                ope = "|SL|PURCHASE,TRANSFERIN"
                JK_LoadCusparty(ope, 1, "Select All", "1000", "1", 1, asCon, 0, "", "", "BY RECEIVING NO AND RECEIVING DATE,BY INVOICE NO AND INVOICE DATE ", 1, "Select All", "2500", "1", 2, asCon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' Exiting here happens before the temp table is emptied, so neither temp nor
                ' dtMain is changed when the dialog is closed.
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' The first grid's rows 0 and 1 map to optPartyNo: both ticked gives 3 (purchase
                ' and transferin queries unioned), only row 0 gives 1 (purchase only), only row 1
                ' gives 2 (transferin only), and neither ticked leaves the default of 1.
                If (JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True) Then
                    optPartyNo = 3
                ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    optPartyNo = 1
                ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    optPartyNo = 2
                End If
                ' The second grid's rows set ssno1 and ssno2 independently; if both are ticked,
                ' ssno1 wins everywhere later because every branch tests it first.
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

                JK_FrmCusparty.Close()

            ElseIf UCase(prjname) = "HMS" Then

                ope = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                JK_LoadCusparty(ope, 1, "Select All", "1000", "1", 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub

                ' The three ticks form a bit pattern, with row 0 worth 4, row 1 worth 2 and row 2
                ' worth 1, so ticking rows 0 and 2 gives 5. No ticks at all gives 7, the same as
                ' ticking all three.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            retnType = 7
                        Else : retnType = 6
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            retnType = 5
                        Else : retnType = 4
                        End If
                    End If
                ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        retnType = 3
                    Else : retnType = 2
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        retnType = 1
                    Else : retnType = 7
                    End If
                End If
                JK_FrmCusparty.Close()

            End If
        Else
            ' Without the dialog, PMS and JMS read purchases only and HMS gets retnType 7; ssno1
            ' and ssno2 stay as the caller passed them.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                optPartyNo = 1
            ElseIf UCase(prjname) = "HMS" Then
                retnType = 7
            End If
        End If

        Dim TotalGrossCGST As Double
        Dim TotalGrossIGST As Double
        Dim TotalGrossSGST As Double
        Dim ItcGrossCESS As Double
        Dim ItcGrossCGST As Double
        Dim ItcGrossIGST As Double
        Dim ItcGrossSGST As Double
        Dim ItcGrossCESS1 As Double
        Dim TotalItcCGST As Double
        Dim TotalItcIGST As Double
        Dim TotalItcSGST As Double
        Dim TotalItcCESS As Double
        Dim arry() As String
        Dim strGrpVar As Object
        Dim ctr1 As Integer
        Dim intVal As Integer
        Dim dtcalctax As New DataTable

        ' pmsFillTable is used here to run an action statement as well as selects. The temp table
        ' must be emptied and refilled before the report query runs, because that query joins on
        ' it and would otherwise see tax names from an earlier call.
        SSQL = "delete * from temp"
        dtdisplayarr = pmsFillTable(SSQL, asCon)

        ' Accounts whose structure row has GSTTYPE 1 are gathered into a comma list for the two
        ' selects below; for example, accounts 12 and 15 give s = "12,15".
        dtcalctax = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)
        s = ""
        Dim strArr() As String
        Dim dtDistinctSummary As DataTable
        Dim dtDistinctA1 As DataTable

        For intVal = 0 To dtcalctax.Rows.Count - 1
            If s = "" Then
                s = dtcalctax.Rows(intVal)("AccountNo").ToString
            Else
                s = s & "," & dtcalctax.Rows(intVal)("AccountNo").ToString
            End If
        Next
        ' Tax names on all other accounts with a nonzero gsttype keep their full percent. The "not
        ' in" filter is added only when s has accounts, because an empty "not in ()" list would
        ' not parse.
        SSQL = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where " & If(s = "", "", "account not in (" & s & ") and ") & "gsttype<>0"
        'branch format
        ope = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (" & s & ") order by per1,taxname"
        ' The second select halves the percent for GSTTYPE 1 accounts, so an 18 percent plan on
        ' such an account enters temp with per1 9. The union is added only when s is non-empty,
        ' for the same empty-list reason as above.
        dtdisplayarr = pmsFillTable(If(s = "", SSQL, SSQL & " union all " & ope), asCon)

        For intVal = 0 To dtdisplayarr.Rows.Count - 1
            ' Each tax name is stored with its quotes doubled. Its rate is written with the
            ' invariant culture, so 2.5 stays "2.5" rather than becoming a culture-specific "2,5"
            ' inside the SQL. The report query matches purchasedetail.taxper against dstring, so
            ' taxper must hold the tax name exactly.
            SSQL = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtdisplayarr.Rows(intVal)(0).ToString, "'", "''") & "'," & Convert.ToString(dtdisplayarr.Rows(intVal)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dtdisplayarr.Rows(intVal)(2) & ")"
            dtTemp11 = pmsFillTable(SSQL, asCon)
        Next
        dtdisplayarr.Dispose()

        dtTemp11.Dispose()

        partytype = 0
        ' Val returns 0 for an empty or non-numeric partytype, so partytype always ends as a
        ' number taken from Company row 0.
        partytype = Val(dtcom.Rows(0)("partytype").ToString)
        If IsDBNull(partytype) Then
            partytype = 0
        Else
            partytype = Val(dtcom.Rows(0)("partytype").ToString)
        End If

        SelectPrimaryKey3 = ""
        SelectPrimaryKey4 = ""
        SortPrimaryKey3 = ""
        SortPrimaryKey4 = ""
        GroupbyInvNoDate3 = ""
        GroupbyInvNoDate4 = ""

        'key 1
        If ssno1 = 1 Then
            ' ssno1 aliases sno and sdate as invno and invdate and filters on sdate. ssno2 uses
            ' the stored invno and invdate and filters on invdate. With neither set, invno is
            ' paired with sdate. The aliases give every branch the same column names for the union
            ' and for the loops below.
            SelectPrimaryKey3 = "purchase.sno AS invno, purchase.sdate AS invdate,"
            SelectPrimaryKey4 = "transferin.sno AS invno, transferin.sdate AS invdate,"
            SortPrimaryKey3 = "purchase.sdate"
            SortPrimaryKey4 = "transferin.sdate"
        ElseIf ssno2 = 1 Then
            SelectPrimaryKey3 = "purchase.invno, purchase.invdate,"
            SelectPrimaryKey4 = "transferin.Invno, transferin.invdate,"
            SortPrimaryKey3 = "purchase.invdate"
            SortPrimaryKey4 = "transferin.invdate"

        Else
            SelectPrimaryKey3 = "purchase.invno, purchase.sdate AS invdate,"
            SelectPrimaryKey4 = "transferin.Invno, transferin.sdate AS invdate,"

            SortPrimaryKey3 = "purchase.sdate"
            SortPrimaryKey4 = "transferin.sdate"
        End If

        ' Group-by clauses are embedded in ProdQry and Tempstr only for the union case. For
        ' options 1 and 2 these strings stay empty, and the matching group by is appended after
        ' the query text further down, so each query is grouped exactly once.
        If optPartyNo = 3 Then
            If ssno1 = 1 Then
                GroupbyInvNoDate3 = "group by purchase.sno, purchase.sdate, purchase.pcode , " & _
                                   "party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                                   "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                                   "purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax, " & _
                                   " purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"

                GroupbyInvNoDate4 = "group by transferin.sno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                        "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                        "transferindetail.batchno, transferindetail.taxper, transferindetail.tax, " & _
                        " transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"

            ElseIf ssno2 = 1 Then
                GroupbyInvNoDate3 = "group by purchase.invno, purchase.invdate, purchase.pcode , " & _
                                   "party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                                   "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                                   "purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax, " & _
                                   " purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"

                GroupbyInvNoDate4 = "group by transferin.invno, transferin.invdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                        "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                        "transferindetail.batchno, transferindetail.taxper, transferindetail.tax, " & _
                        " transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"

            Else
                GroupbyInvNoDate3 = "group by purchase.invno, purchase.sdate, purchase.pcode , " & _
                                   "party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                                   "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                                   "purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax, " & _
                                   " purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"

                GroupbyInvNoDate4 = "group by transferin.invno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                        "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                        "transferindetail.batchno, transferindetail.taxper, transferindetail.tax, " & _
                        " transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"

            End If
        End If


        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' Keeps only parties with a null or empty bstno, dates in range written as Access
            ' #MM/dd/yyyy# literals (the backslash keeps a literal slash whatever the culture's
            ' date separator), product category 0, 1 or null, and temp.dinteger other than 4.
            ' Because temp is left-joined, the dinteger test also drops lines whose taxper has no
            ' temp row, since NULL <> 4 is not true. The constant columns keep this list aligned
            ' with Tempstr for the union.
            ProdQry = "SELECT 'P' as doctype," & SelectPrimaryKey3 & " purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  " & _
                           "StateMaster.StateName, SUM(purchase.gross) AS GROSS, product.pno1 as ProductCode, " & _
                           " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, " & _
                         "sum(purchasedetail.qtybilled) as quantity, " & _
                           " sum(purchasedetail.qtyfree) as freequantity, sum(purchasedetail.qtyrepl) as replqty, purchasedetail.taxper, purchasedetail.tax, " & _
                           " purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp, '' as RetInvno, " & _
                         "Null as RetInvDate,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger " & _
                           "FROM ((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) " & _
                           "LEFT JOIN product ON purchasedetail.pno1 = product.pno1)  " & _
                    "LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON purchasedetail.taxper = temp.dstring " & _
                           "where (party.bstno IS NULL OR  party.bstno = '') " & _
                    "and " & SortPrimaryKey3 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 " & _
                    GroupbyInvNoDate3

            ' Mirrors ProdQry column for column so the two can be unioned. Rows are tagged 'TIN'
            ' and ReverseChargeBasis is forced to 0; the doctype tag is what later lets GrandTotal
            ' tell a transfer-in apart from a purchase with the same number.
            Tempstr = "SELECT  'TIN' as doctype," & SelectPrimaryKey4 & "  transferin.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  " & _
                           "StateMaster.StateName, SUM(transferin.gross) AS GROSS, product.pno1 as ProductCode, " & _
                           " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferindetail.batchno, " & _
                         "sum(transferindetail.qtybilled) as quantity, " & _
                           " sum(transferindetail.qtyfree) as freequantity, sum(transferindetail.qtyrepl) as replqty, transferindetail.taxper, transferindetail.tax, " & _
                           " transferindetail.discountper, 0 as discountrs, 0 as DisForNet, transferindetail.purchaserate as rate, transferindetail.mrp, '' as RetInvno, " & _
                         "Null as RetInvDate,0 as ReverseChargeBasis,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger " & _
                           "FROM ((((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) " & _
                           "LEFT JOIN product ON transferindetail.pno1 = product.pno1)  " & _
                    "LEFT JOIN party ON transferin.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferindetail.taxper = temp.dstring " & _
                           "where (party.bstno IS NULL OR  party.bstno = '') " & _
                    "and " & SortPrimaryKey4 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 " & GroupbyInvNoDate4

            ' Every ORDER BY sorts on date, number, gross, rate and taxper, so rows sharing a
            ' party, number, gross and rate arrive together. Both loops below compare each row
            ' only with the one before it, so without this order a single output line would be
            ' split into several.
            If optPartyNo = 3 Then
                'key 2
                If ssno1 = 1 Then
                    ' For the sno key the union is wrapped in an outer select so it can sort on
                    ' val(invno), which gives numeric order (2 before 10) instead of text order
                    ' (10 before 2).
                    SSQL = "SELECT doctype,invno, invdate, PartyCode, PartyName,bstno,STATECODE, StateName, " & _
                              "GROSS, ProductCode,ProductName,HSNCode, producttype,gstProdCategory, batchno, quantity, " & _
                              " freequantity, replqty, taxper, tax, " & _
                              " discountper, discountrs, DisForNet, rate, mrp, RetInvno,RetInvDate,ReverseChargeBasis,producttype,itc,ProductPos, ddouble, dinteger  from (" & _
                              ProdQry & _
                              " union all " & _
                              Tempstr & _
                              ") " & _
                    " order by  invdate,val(invno),gross, ddouble,taxper"
                ElseIf ssno2 = 1 Then
                    ' With the invoice-number keys, the union is ordered directly as text on
                    ' invno.
                    SSQL = ProdQry & " union all " & _
                            Tempstr & "  order by  invdate,invno,gross, temp.ddouble,taxper"
                Else

                    SSQL = ProdQry & " union all " & _
                            Tempstr & "  order by  invdate,invno,gross, temp.ddouble,taxper"
                End If
            ElseIf optPartyNo = 2 Then
                'key 4,3
                If ssno1 = 1 Then
                    ' Transfer-in only: the group by appended here matches the key chosen above,
                    ' and the order repeats the same date, number, gross and rate sequence as the
                    ' union case.
                    SSQL = Tempstr & " group by transferin.sno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                           "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                           "transferindetail.batchno, transferindetail.taxper, transferindetail.tax, " & _
                           " transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.sdate,val(transferin.sno),sum(transferin.gross), temp.ddouble,taxper"
                ElseIf ssno2 = 1 Then
                    SSQL = Tempstr & " group by transferin.invno, transferin.invdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                           "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                           "transferindetail.batchno, transferindetail.taxper, transferindetail.tax, " & _
                           " transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.invdate,transferin.invno,sum(transferin.gross), temp.ddouble,taxper"
                Else
                    SSQL = Tempstr & " group by transferin.invno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                           "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                           "transferindetail.batchno, transferindetail.taxper, transferindetail.tax, " & _
                           " transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.sdate,transferin.invno,sum(transferin.gross), temp.ddouble,taxper"

                End If

            ElseIf optPartyNo = 1 Then
                'key 4,3
                If ssno1 = 1 Then
                    ' Purchase only: grouped and ordered like the transfer-in branch, with the
                    ' numeric val() sort used for the sno key.
                    SSQL = ProdQry & " group by purchase.sno, purchase.sdate, purchase.pcode , " & _
                                   "party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                                   "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                                   "purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax, " & _
                                   " purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger" & _
                        " order by  purchase.sdate,val(purchase.sno),sum(purchase.gross), temp.ddouble,taxper"
                ElseIf ssno2 = 1 Then
                    SSQL = ProdQry & " group by purchase.invno, purchase.invdate, purchase.pcode , " & _
                                   "party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                                   "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                                   "purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax, " & _
                                   " purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger" & _
                    " order by  purchase.invdate,purchase.invno,sum(purchase.gross), temp.ddouble,taxper"
                Else
                    SSQL = ProdQry & " group by purchase.invno, purchase.sdate, purchase.pcode , " & _
                                   "party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, " & _
                                   "product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                                   "purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax, " & _
                                   " purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger" & _
                        " order by  purchase.sdate,purchase.invno,sum(purchase.gross), temp.ddouble,taxper"

                End If

            End If
            ' dtemp is filled only for PMS and JMS. For HMS or any other prjname it stays an empty
            ' table, and nothing below writes to dtMain.
            dtemp = pmsFillTable(SSQL, asCon)
        End If

        curr_inv1 = ""
        prev_inv1 = ""
        curr_DocType = ""
        prev_DocType = ""
        remark = ""
        prev_PartyName = ""
        intSummaryRows = 0
        intA1Rows = 0
        counter = 0
        TaxableAmt = 0
        TotalGrossCESS = 0
        ctr1 = 0
        intVal = 0
        strGrpVar = ""
        totalrows = 0
        taxctr = 0

        ' On an empty result, dtMain, including the row 1 totals, is left as it was; dtmain2 is
        ' still copied when flag is set.
        If dtemp.Rows.Count = 0 Then
        Else
            ' Pass one appends one blank row to dtMain for each change in the key made of party
            ' name, invoice number, gross and rate, compared case-insensitively. For example,
            ' invoice 101 from ABC with gross 5000 and lines at rates 9 and 2.5 gives the keys
            ' "ABC 101 5000 9" and "ABC 101 5000 2.5", so two rows are added.
            For counter = 0 To dtemp.Rows.Count - 1

                remark = dtemp.Rows(counter).Item("PartyName").ToString & " " & IIf(IsDBNull(dtemp.Rows(counter).Item("InvNo").ToString) Or dtemp.Rows(counter).Item("InvNo").ToString = "", "", dtemp.Rows(counter).Item("InvNo").ToString) & " " & dtemp.Rows(counter).Item("gross").ToString & " " & dtemp.Rows(counter).Item("ddouble").ToString
                If UCase(remark) <> UCase(prev_PartyName) Then
                    drNew = dtMain.NewRow
                    dtMain.Rows.Add(drNew)
                End If
                prev_PartyName = dtemp.Rows(counter).Item("PartyName").ToString & " " & IIf(IsDBNull(dtemp.Rows(counter).Item("InvNo").ToString) Or dtemp.Rows(counter).Item("InvNo").ToString = "", "", dtemp.Rows(counter).Item("InvNo").ToString) & " " & dtemp.Rows(counter).Item("gross").ToString & " " & dtemp.Rows(counter).Item("ddouble").ToString
            Next

            remark = ""
            prev_PartyName = ""

            ' Ctr starts at 2 and is raised on the first key, so the first detail line fills row
            ' 3. This lines up with the rows appended in pass one only when dtMain held exactly
            ' three rows beforehand.
            Ctr = 2
            counter = 0
            CGST = 0
            IGST = 0
            SGST = 0
            TotalGrossCGST = 0
            TotalGrossIGST = 0
            TotalGrossSGST = 0
            ItcGrossCESS = 0
            ItcGrossCGST = 0
            ItcGrossIGST = 0
            ItcGrossSGST = 0
            ItcGrossCESS1 = 0
            TotalItcCGST = 0
            TotalItcIGST = 0
            TotalItcSGST = 0
            TotalItcCESS = 0

            ' Pass two repeats the same key test so that Ctr advances in step with the rows pass
            ' one added.
            For counter = 0 To dtemp.Rows.Count - 1
                remark = dtemp.Rows(counter).Item("PartyName").ToString & " " & IIf(IsDBNull(dtemp.Rows(counter).Item("InvNo").ToString) Or dtemp.Rows(counter).Item("InvNo").ToString = "", "", dtemp.Rows(counter).Item("InvNo").ToString) & " " & dtemp.Rows(counter).Item("gross").ToString & " " & dtemp.Rows(counter).Item("ddouble").ToString
                If UCase(remark) <> UCase(prev_PartyName) Then
                    ' On a new key, the previous row's per-row tax sums are folded into the
                    ' running totals and then reset. On the very first row these sums are all
                    ' zero; the last row's sums are folded in after the loop ends.
                    Ctr = Ctr + 1
                    CGST = CGST + TotalGrossCGST
                    IGST = IGST + TotalGrossIGST
                    SGST = SGST + TotalGrossSGST
                    TotalItcCGST = TotalItcCGST + ItcGrossCGST
                    TotalItcIGST = TotalItcIGST + ItcGrossIGST
                    TotalItcSGST = TotalItcSGST + ItcGrossSGST
                    TotalItcCESS = TotalItcCESS + ItcGrossCESS1
                    TotalGrossCESS = 0
                    TaxableAmt = 0
                    TotalGrossCGST = 0
                    TotalGrossIGST = 0
                    TotalGrossSGST = 0
                    ItcGrossCESS = 0
                    ItcGrossCGST = 0
                    ItcGrossIGST = 0
                    ItcGrossSGST = 0
                    ItcGrossCESS1 = 0
                End If
                prev_PartyName = dtemp.Rows(counter).Item("PartyName").ToString & " " & IIf(IsDBNull(dtemp.Rows(counter).Item("InvNo").ToString) Or dtemp.Rows(counter).Item("InvNo").ToString = "", "", dtemp.Rows(counter).Item("InvNo").ToString) & " " & dtemp.Rows(counter).Item("gross").ToString & " " & dtemp.Rows(counter).Item("ddouble").ToString
                dblTaxRate = 0

                ' Every detail line belonging to the same output row rewrites columns 0 to 5 of
                ' that row.
                dtMain.Rows(Ctr).Item(0) = dtemp.Rows(counter).Item("PartyName")
                If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                    ' The invoice number column is filled only for PMS and JMS and is left
                    ' untouched for any other prjname.
                    dtMain.Rows(Ctr).Item(1) = dtemp.Rows(counter).Item("InvNo")
                End If
                ' flag chooses the date layout: False writes dd-MMM-yyyy and True writes
                ' dd-MM-yyyy.
                dtMain.Rows(Ctr).Item(2) = IIf(flag = False, Format(dtemp.Rows(counter).Item("InvDate"), "dd-MMM-yyyy"), Format(dtemp.Rows(counter).Item("InvDate"), "dd-MM-yyyy"))

                dtMain.Rows(Ctr).Item(3) = Format(dtemp.Rows(counter).Item("Gross"), "########0.00")

                ' GrandTotal counts Gross once per invoice: a row adds its gross only when its
                ' number, party and gross, or its doctype, differ from the previous row. The two
                ' rate lines of invoice 101 with gross 5000 add 5000 once, while a purchase and a
                ' transfer-in with the same number, party and gross both count.
                curr_inv1 = dtemp.Rows(counter).Item("InvNo") & " " & dtemp.Rows(counter).Item("PartyName") & " " & dtemp.Rows(counter).Item("Gross")

                curr_DocType = dtemp.Rows(counter).Item("doctype")
                If curr_inv1 <> prev_inv1 Or curr_DocType <> prev_DocType Then
                    GrandTotal = GrandTotal + dtemp.Rows(counter).Item("Gross")
                End If
                prev_DocType = dtemp.Rows(counter).Item("doctype")

                prev_inv1 = dtemp.Rows(counter).Item("InvNo") & " " & dtemp.Rows(counter).Item("PartyName") & " " & dtemp.Rows(counter).Item("Gross")

                ' Column 4 is written only when both the state code and the state name are
                ' present.
                If Not IsDBNull(dtemp.Rows(counter).Item("StateCode")) And Not IsDBNull(dtemp.Rows(counter).Item("StateName")) Then
                    dtMain.Rows(Ctr).Item(4) = dtemp.Rows(counter).Item("StateCode") & "-" & dtemp.Rows(counter).Item("StateName")
                End If

                ' Trimmed state codes are compared with Company row 0: equal codes give "Intra
                ' State" and any other value gives "Inter State".
                If LTrim(RTrim(dtemp.Rows(counter).Item("StateCode").ToString)) = LTrim(RTrim(dtcom.Rows(0)("STATECODE").ToString)) Then dtMain.Rows(Ctr).Item(5) = "Intra State" Else dtMain.Rows(Ctr).Item(5) = "Inter State"

                ' Column 12 is set to "Ineligible" when itc is 0, "Input services" when itc is 1
                ' and producttype is S, and "Inputs" in every other case.
                If dtemp.Rows(counter).Item("itc") = 0 Then
                    dtMain.Rows(Ctr).Item(12) = "Ineligible"
                ElseIf dtemp.Rows(counter).Item("itc") = 1 Then
                    If UCase(LTrim(RTrim(dtemp.Rows(counter).Item("producttype")))) = "G" Then
                        dtMain.Rows(Ctr).Item(12) = "Inputs"
                    ElseIf UCase(LTrim(RTrim(dtemp.Rows(counter).Item("producttype")))) = "S" Then
                        dtMain.Rows(Ctr).Item(12) = "Input services"
                    Else
                        dtMain.Rows(Ctr).Item(12) = "Inputs"
                    End If
                Else
                    dtMain.Rows(Ctr).Item(12) = "Inputs"
                End If
                Dim rtn As String = ""
                Dim itamt As Double = 0
                ' Both discountrs and DisForNet are selected as constant 0 in every query above,
                ' so itamt is 0 unless those query columns change.
                itamt = dtemp.Rows(counter).Item("discountrs") + dtemp.Rows(counter).Item("DisForNet")

                ' Passes the tax name, billed and free quantities, rate, mrp and discount percent
                ' together with the tax plan tables. The code then reads rtn as the per-component
                ' tax breakdown; if rtn is still empty, no tax column is written for this line and
                ' only the zero taxable amount is added.
                Dim taxamttt As Double = mdlCommon.pmsCalTaxAmt(asCon, _
                    dtemp.Rows(counter).Item("taxper"), _
                    dtemp.Rows(counter).Item("quantity"), _
                    dtemp.Rows(counter).Item("rate"), _
                    dtemp.Rows(counter).Item("mrp"), _
                    dtemp.Rows(counter).Item("freequantity"), _
                    dtemp.Rows(counter).Item("discountper"), _
                    0, 0, 0, itamt, _
                    rtn, dtTAXPlan, dtdsign, _
                    "PMS", 0, Nothing)

                Dim taxrate As Double = 0
                Dim taxedamt As Double = 0
                dblTaxRate = 0

                ' Lines with itc 1 also copy each tax component into the input-tax-credit columns
                ' 13 to 16 and record the row's group label once.
                If Val(dtemp.Rows(counter).Item("itc")) = 1 Then
                    If dtemp.Rows(counter).Item("itc") = 1 Then
                        If UCase(LTrim(RTrim(dtemp.Rows(counter).Item("producttype")))) = "G" Then
                            strGrpVar = "Inputs"
                        ElseIf UCase(LTrim(RTrim(dtemp.Rows(counter).Item("producttype")))) = "S" Then
                            strGrpVar = "Input services"
                        Else
                            strGrpVar = "Inputs"
                        End If

                    End If
                    totalrows = Ctr
                    ' taxctr holds the last Ctr recorded, so each output row gets at most one arry
                    ' entry, such as "3,Inputs". Because Ctr never decreases, comparing with the
                    ' previous value is enough to spot a repeat.
                    If totalrows <> taxctr Then
                        ReDim Preserve arry(ctr1)
                        arry(ctr1) = CStr(Ctr) & "," & strGrpVar
                        ctr1 = ctr1 + 1
                    End If
                    taxctr = Ctr

                    If rtn <> "" Then
                        ' rtn holds one segment per tax component, separated by "|PMS|". Within a
                        ' segment the ";" fields are used as: 0 the amount added to the taxable
                        ' column, 1 the rate, 2 the tax amount, 3 an account number passed to
                        ' asFilterParty, and 5 the component type code.
                        Dim strArrRemoveTaxRate() As String = Split(rtn, "|PMS|")

                        For intTax As Integer = 0 To strArrRemoveTaxRate.Length - 1
                            strArr = Split(strArrRemoveTaxRate(intTax), ";")
                            Dim cstaccountname As String = ""
                            cstaccountname = asFilterParty(dtpty, Val(strArr(3)))

                            taxrate = taxrate + Val(strArr(1))
                            ' Only the first nonzero field 0 is kept for the line, so a line with
                            ' several components adds its taxable amount only once.
                            If taxedamt = 0 Then
                                taxedamt = Val(strArr(0))
                            End If
                            ' Type 0 also requires a non-empty field, because Val("") is 0 as
                            ' well; without this check, a segment with no type would be counted as
                            ' type 0.
                            If Val(strArr(5)) = 0 And strArr(5) <> "" Then
                                ItcGrossCGST = ItcGrossCGST + Val(strArr(2))
                                dtMain.Rows(Ctr).Item(15) = Format(ItcGrossCGST, "#######0.00")
                            ElseIf Val(strArr(5)) = 1 Then
                                ItcGrossSGST = ItcGrossSGST + Val(strArr(2))
                                dtMain.Rows(Ctr).Item(13) = Format(ItcGrossSGST, "#######0.00")
                            ElseIf Val(strArr(5)) = 2 Then
                                ItcGrossIGST = ItcGrossIGST + Val(strArr(2))
                                dtMain.Rows(Ctr).Item(14) = Format(ItcGrossIGST, "#######0.00")
                            End If
                            ' Type 4 accumulates into column 16. ItcGrossCESS1 mirrors
                            ' ItcGrossCESS so it can be folded into TotalItcCESS at each key
                            ' change.
                            If strArr(5) <> "" Then
                                If Val(strArr(5)) = 4 Then
                                    ItcGrossCESS = ItcGrossCESS + Val(strArr(2))
                                    dtMain.Rows(Ctr).Item(16) = Format(ItcGrossCESS, "#######0.00")
                                    ItcGrossCESS1 = ItcGrossCESS1 + Val(strArr(2))
                                End If
                            End If
                        Next
                    End If
                End If
                ' This second walk over the same segments fills the ordinary tax columns for every
                ' line, whether or not the line is ITC eligible.
                If rtn <> "" Then
                    Dim strArrRemoveTaxRate() As String = Split(rtn, "|PMS|")

                    For intTax As Integer = 0 To strArrRemoveTaxRate.Length - 1
                        strArr = Split(strArrRemoveTaxRate(intTax), ";")
                        Dim cstaccountname As String = ""
                        cstaccountname = asFilterParty(dtpty, Val(strArr(3)))

                        taxrate = taxrate + Val(strArr(1))

                        If taxedamt = 0 Then
                            taxedamt = Val(strArr(0))
                        End If
                        ' For column 6, types 0 and 2 add their rates into dblTaxRate, while type
                        ' 1 overwrites column 6 with its own rate and leaves dblTaxRate alone. For
                        ' example, type 0 at 9 followed by type 1 at 9 leaves 9. dblTaxRate resets
                        ' for each line, so a row with several lines shows the last line's rate.
                        If Val(strArr(5)) = 0 And strArr(5) <> "" Then
                            dblTaxRate = dblTaxRate + Val(strArr(1))
                            dtMain.Rows(Ctr).Item(6) = Format(dblTaxRate, "#######0.00")
                            TotalGrossCGST = TotalGrossCGST + Val(strArr(2))
                            dtMain.Rows(Ctr).Item(10) = Format(TotalGrossCGST, "#######0.00")

                        ElseIf Val(strArr(5)) = 1 Then
                            dtMain.Rows(Ctr).Item(6) = Format(Val(strArr(1)), "#######0.00")
                            TotalGrossSGST = TotalGrossSGST + Val(strArr(2))
                            dtMain.Rows(Ctr).Item(8) = Format(TotalGrossSGST, "#######0.00")

                        ElseIf Val(strArr(5)) = 2 Then
                            dblTaxRate = dblTaxRate + Val(strArr(1))
                            dtMain.Rows(Ctr).Item(6) = Format(dblTaxRate, "#######0.00")
                            TotalGrossIGST = TotalGrossIGST + Val(strArr(2))
                            dtMain.Rows(Ctr).Item(9) = Format(TotalGrossIGST, "#######0.00")

                        End If
                        If strArr(5) <> "" Then
                            If Val(strArr(5)) = 4 Then
                                TotalGrossCESS = TotalGrossCESS + Val(strArr(2))
                                dtMain.Rows(Ctr).Item(11) = Format(TotalGrossCESS, "#######0.00")
                                ' TotalCess is a grand total updated directly here, not through
                                ' the per-row fold used for the other taxes.
                                TotalCess = TotalCess + Val(strArr(2))
                            End If
                        End If
                    Next
                End If
                ' Column 7 accumulates the taxable amounts of all lines in the current row, and
                ' dblttlofc accumulates them over all rows; two lines of 1000 and 500 in one row
                ' show 1500.
                TaxableAmt = TaxableAmt + Val(taxedamt)
                dtMain.Rows(Ctr).Item(7) = Format(TaxableAmt, "#######0.00")
                dblttlofc = dblttlofc + Val(taxedamt)
            Next

            intSummaryRows = 0
            intA1Rows = 0

            ' The last row's sums are folded in here, because the loop folds a row only when the
            ' next key starts.
            CGST = CGST + TotalGrossCGST
            IGST = IGST + TotalGrossIGST
            SGST = SGST + TotalGrossSGST
            TotalItcCGST = TotalItcCGST + ItcGrossCGST
            TotalItcIGST = TotalItcIGST + ItcGrossIGST
            TotalItcSGST = TotalItcSGST + ItcGrossSGST
            TotalItcCESS = TotalItcCESS + ItcGrossCESS1

            ' Counts distinct values in the two named columns over every row of dtMain; a DBNull
            ' counts as one distinct value.
            dtDistinctSummary = dtMain.DefaultView.ToTable(True, New String() {"Summary Of Supplies From Unregistered Suppliers B2BUR(4B)"})
            intSummaryRows = dtDistinctSummary.Rows.Count
            dtDistinctA1 = dtMain.DefaultView.ToTable(True, New String() {"A1"})
            intA1Rows = dtDistinctA1.Rows.Count

            ' 3 is subtracted for whatever rows 0 to 2 contribute: four distinct party names plus
            ' three distinct values in those rows give 7 - 3 = 4.
            dtMain.Rows(1).Item(0) = intSummaryRows - 3
            dtMain.Rows(1).Item(1) = intA1Rows - 3

            ' Row 1 carries the grand totals in the same column layout as the detail rows: 3
            ' gross, 7 taxable, 8 to 11 taxes and cess, and 13 to 16 credit amounts.
            dtMain.Rows(1).Item(3) = Format(GrandTotal, "#######0.00")

            dtMain.Rows(1).Item(7) = Format(dblttlofc, "#######0.00")
            dtMain.Rows(1).Item(8) = Format(SGST, "#######0.00")
            dtMain.Rows(1).Item(9) = Format(IGST, "#######0.00")
            dtMain.Rows(1).Item(10) = Format(CGST, "#######0.00")
            dtMain.Rows(1).Item(11) = Format(TotalCess, "#######0.00")
            dtMain.Rows(1).Item(13) = Format(TotalItcSGST, "#######0.00")
            dtMain.Rows(1).Item(14) = Format(TotalItcIGST, "#######0.00")
            dtMain.Rows(1).Item(15) = Format(TotalItcCGST, "#######0.00")
            dtMain.Rows(1).Item(16) = Format(TotalItcCESS, "#######0.00")

            intVal = 0
            q2 = 0
            ' Replays arry so that column 12 of each recorded row ends with the label from that
            ' row's first ITC-eligible line, overriding labels written by later lines in the same
            ' row. arry stays Nothing when no line had itc 1.
            If Not arry Is Nothing Then
                Do While (intVal <= UBound(arry, 1))
                    strGrpVar = Split(arry(intVal), ",", -1)
                    q2 = strGrpVar(0)
                    dtMain.Rows(q2).Item(12) = strGrpVar(1)
                    intVal = intVal + 1
                Loop
            End If
        End If
        ' Because dtmain2 is ByRef, the caller receives a full copy of dtMain, columns included,
        ' in place of the table object it passed.
        If flag Then
            dtmain2 = dtMain.Copy()
        End If
    End Sub

End Module
