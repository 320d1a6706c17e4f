' Builds a per-pack summary of outward supplies for a period and fills dtMain with one row per
' product pack. A picker form chooses the sources: sales, stock transfers out, or both. The code
' then lists the tax ledgers and products used in the period and, pack by pack, sums quantities.
' Each line is walked through its ordered tax-plan components to split tax into SGST, CGST, IGST
' and cess, and credit notes can be netted by the same walk with the postings reversed. Dates come
' from the shared P_Dt1 and P_Dt2, and the database table temp is emptied and refilled on every
' run. dtMain needs a column named "Summary For HSN(12)" because the closing count reads it.
#Region "Option Statements"
Option Explicit On
#End Region

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
#Region "GST Reports"
    ''' <summary>
    ''' Appends one row to dtMain per product pack sold or transferred in the period and writes
    ''' grand totals into dtMain.Rows(1), which must already exist. Columns: 0 pack, 1 product name
    ''' (packs without a name only), 2 unit, 3 quantity, 4 value including tax, 5 taxable value, 6
    ''' SGST, 7 CGST, 8 IGST, 9 cess. lcr and lcrall net credit notes; useCusParty False skips the
    ''' picker and reports sales only.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR7(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False)
        ' A failing step, such as a failed query or a null where a number is read, ends the
        ' routine with its message.
        On Error GoTo DataFailed
        ' dtQty serves only the single parameter2 lookup below. The other tables declared here are
        ' reassigned to whatever pmsFillTable returns when their query runs, so the New instances
        ' created on these lines are replaced rather than filled in place.
        Dim dtQty As New DataTable
        Dim dtExempted As New DataTable
        Dim dtNIL As New DataTable
        Dim dtNONGST As New DataTable
        Dim dtSaleDetail As New DataTable
        ' dtPro is the row under construction for the current pack. It comes from dtMain.NewRow,
        ' so it has dtMain's columns, and it joins the table only at Rows.Add after every column
        ' is set. An error before that leaves the half-built row out of dtMain.
        Dim dtPro As DataRow
        Dim dtDebit As New DataTable
        Dim dtCredit As New DataTable
        Dim dtDeliveryDetail As New DataTable
        ' srate is the per-unit rate used for a line's tax base. After each line is read it is
        ' replaced by RG_GetSaleRate or MR_GetSaleRate, and on credit lines possibly again by the
        ' status rules. Amt_Ds is the scheme-adjusted line value from which the per-unit rate is
        ' derived for credit statuses F, B and E.
        Dim adscnt As Double, dc_unregsaleinvalval As Double, srate As Double, Amt_Ds As Double
        ' bcon holds the chosen source code. intK indexes the ledger, product and pack loops in
        ' turn, and i1 receives the distinct-row count that goes into the header at the end.
        Dim bcon As Integer, i1 As Integer, intK As Integer
        Dim strsql As String
        Dim asPmsPartyType As String
        Dim asCaption As String
        Dim Smt_act1 As String
        Dim Smt_act2 As String
        Dim dtTaxPlan As New DataTable
        Dim dtTaxPlanStructure As New DataTable
        Dim dtPartyDetail As New DataTable
        Dim dtCompanyDetail As New DataTable
        ' sq_net chooses between two bases for components with a non-zero taxonfree: True taxes
        ' paid quantity only, False taxes paid plus free quantity. It is a local Boolean with no
        ' initializer, so it starts False.
        Dim sq_net As Boolean
        ' dt_exptyp, oor_bas and onl_bas gate the sales-line fallback for tax names that have no
        ' plan rows. Only when one of them is true does such a line add its quantity × rate less
        ' discount to schAmt.
        Dim dt_exptyp As Boolean = False
        Dim oor_bas As Boolean = False
        Dim onl_bas As Boolean = False
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        ' Threshold for unregistered invoices, read from parameter2. A missing, zero, negative or
        ' non-numeric value falls back to 250000. It is used only in the lcr credit-note filter.
        strsql = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        ' Only the first matching parameter2 row is read. If several rows share the field name,
        ' the others are ignored.
        dtQty = pmsFillTable(strsql, asCon)
        If dtQty.Rows.Count > 0 Then
            ' Val returns 0 for blank or non-numeric text, so such values fail the test and take
            ' the default. When the test passes, CDbl on the next line reads the same stored value
            ' as a Double.
            If Val(dtQty.Rows(0).Item("ugross")) > 0 Then
                dc_unregsaleinvalval = CDbl(dtQty.Rows(0).Item("ugross"))
                dtQty.Dispose()
            Else
                dc_unregsaleinvalval = 250000.0
            End If
        Else
            dc_unregsaleinvalval = 250000.0
        End If

        dtTaxPlanStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtPartyDetail = pmsFillTable("select * from Party", asCon)
        ' Company row 0 supplies the state code compared in the lcr filter.
        dtCompanyDetail = pmsFillTable("select * from Company", asCon)

        ' Txblvalue and Txval are the grand totals of the run. Txblvalue collects each pack's
        ' value including tax and ends in header column 4; Txval collects the taxable value and
        ' ends in header column 5. Both add the two-decimal figures shown on the pack rows.
        Dim Txblvalue As Double
        Dim Txval As Double
        ' cc8 keeps a running sum of every pack's Tax_base_Total. It is added to just before
        ' Tax_base_Total is cleared for the next pack.
        Dim cc8 As Double
        Dim Val3 As Double
        ' Tax_base_Amt is the base of the most recent component that produced plain tax: the
        ' discounted amount when afterbefore is 1, the undiscounted one otherwise. A bracket
        ' (taxsur 3) component does not change it, so such a component posts the earlier
        ' component's base to its ledger slot.
        Dim Tax_base_Amt As Double
        ' TAXINQTY here is the tax amount of the current component, the figure that gets posted.
        ' It shares its name with the taxplan column of the same name, which holds a per-unit
        ' amount and is read separately from dtStr1.
        Dim TAXINQTY As Double
        ' cc1 is the current component's base before tax: rate or MRP times quantity. It is then
        ' adjusted for earlier components' tax, lessperonamt and any scheme amount.
        Dim cc1 As Double
        Dim sScmAmt As Double
        Dim sTaxSur As Double
        Dim fb As Double
        Dim sTaxLessPer As Double
        Dim sCalOn As Double
        Dim sTaxOnFree As Double
        Dim sTaxOnRate As Double
        Dim lparty_fdisper As Double
        Dim samt As Double
        Dim Amtdis As Double
        Dim sfreeQty1 As Double
        Dim dqty As Double
        Dim adscntchk As Double
        ' mTotalTaxAmt is the line's running tax over plain components, with H_adiscnt taken off
        ' at each plain step. A surcharge with calculateon other than 2 is charged on its value at
        ' that point.
        Dim mTotalTaxAmt As Double
        ' addtaxamt is the plain sum of the tax of every non-bracket component so far in the line.
        ' It is added to the next component's base when calculateon is not 2, and it also seeds
        ' cc2.
        Dim addtaxamt As Double
        Dim ss As Double
        ' cc2 keeps the first non-zero addtaxamt of the line. It is the surcharge base when
        ' calculateon is 2.
        Dim cc2 As Double
        ' Accumulate_RS adds up bracket (taxsur 3) component amounts from sales and credit lines
        ' alike. Nothing in the line or pack loops resets it.
        Dim Accumulate_RS As Double
        ' H_adiscnt carries the bracket component amount. Each later plain component subtracts it
        ' from mTotalTaxAmt, and it is cleared at the start of every line.
        Dim H_adiscnt As Double
        ' sp_rate is the line's discount amount, used as the deduction in after-discount
        ' components. It starts as discount2, and each component with taxonrate 1, 2 or 3
        ' overwrites it.
        Dim sp_rate As Double
        ' sBillDisPer, when positive, trims sp_rate by that percentage before tax is taken. A
        ' discount of 50 with 10 percent becomes 45.
        Dim sBillDisPer As Double
        Dim mrp As Double
        Dim Amtdis1 As Double
        ' Amt_Chk is the rate-based gross from which the percentage discount is worked out for
        ' taxonrate 1. The MRP-based branches leave it as it was.
        Dim Amt_Chk As Double
        Dim u As Double
        Dim adschk As Double
        Dim cc As Double
        Dim d1 As Double
        Dim Udis As Double
        Dim schM_AMT As Double
        Dim dtgrs As Double
        Dim Sdpercent As Double
        Dim dfreeQty As Double
        ' cgstrate holds the line's discountper, the percentage behind the discount for rate-based
        ' components, despite its name.
        Dim cgstrate As Double
        ' sqty, sfreeQty and srepqty are the pack's summed paid, free and replacement quantities
        ' from the chosen sources. At least one must be positive for the pack to get a row from
        ' sales or transfers.
        Dim sqty As Double
        Dim srate1 As Double
        Dim sfreeQty As Double
        Dim srepqty As Double
        Dim sretqty As Double
        Dim NG_UNREG_DELV As Double
        Dim NG_UNREG_RCHG As Double
        Dim NG_COMP As Double
        Dim NG_UIN_HOLDER As Double
        Dim NG_TDS As Double
        Dim NG_NRA As Double

        ' StrP is a 1-based slot number in the cgst_ arrays. Every posting loop resets it to 1 and
        ' steps it once per tax-ledger row, so slot n always means the n-th ledger in pcode order.
        Dim StrP As Integer
        Dim I As Integer
        Dim AAA5 As Integer
        ' A_2 is an Integer copy of the plan's per-unit TAXINQTY value. It is used only to test
        ' whether a per-unit amount applies to the component.
        Dim A_2 As Integer
        Dim colCur As Integer
        Dim jStep As Integer
        Dim kStep As Integer
        Dim colStart As Integer
        Dim rowK As Integer
        Dim rowJ As Integer
        Dim G669 As Integer
        Dim taxno As Integer

        ' asCol1 holds the extra product-category terms spliced into every product filter in this
        ' method. asCol14 and asCol6 are spliced into the same filters beside it.
        Dim asCol1 As String
        Dim asCol14 As String
        Dim asCol6 As String
        Dim asCol7 As String
        Dim asCol4 As String
        Dim asCol2 As String
        Dim asCol3 As String
        Dim asCol5 As String
        ' Qry holds the union query that lists tax ledgers. Query holds the credit-note half,
        ' which is appended to Qry only when credit notes are netted.
        Dim Qry As String
        Dim Query As String
        ' stok_acc becomes the comma-separated list of ledger codes used in the two party queries.
        ' stok, further down, becomes the list of product numbers.
        Dim stok_acc As String
        Dim strAllPno1 As String
        ' asNewPGst is the tax name of the line being walked. It is the key matched against
        ' taxplan.taxname.
        Dim asNewPGst As String
        Dim TaxMonth As String = ""
        ' The FromDate and ToDate arguments are replaced by P_Dt1 and P_Dt2, so every query in
        ' this method uses those values whatever the caller passes.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)
        Dim Val4 As Double
        ' Tax_base_Total accumulates the pack's taxable value from the base of each posted
        ' component. It is cleared only after the pack row has been written.
        Dim Tax_base_Total As Double
        ' schAmt is the pack's value from lines whose tax name has no plan rows. Sales lines add
        ' to it and credit lines subtract from it.
        Dim schAmt As Double
        ' G661T, G662T, G663T and G664T are the current pack's IGST, CGST, SGST and cess. cIGST,
        ' cCGST, cSGST and cCESS are the same four taxes for the whole run.
        Dim G662T As Double
        Dim G661T As Double
        Dim G663T As Double
        Dim G664T As Double
        Dim cCGST As Double
        Dim cIGST As Double
        Dim cSGST As Double
        Dim cCESS As Double
        Dim tp As String
        ' c3 adds up the quantities placed in column 3.
        Dim c3 As Double
        Dim Grosstotal As Double
        Dim dtSaleRows As New DataTable
        Dim dtRetDetail As New DataTable
        Dim dtPartyBillDetail As New DataTable
        Dim dtStr1 As New DataTable

        ' The string parts of the category filter start empty, so a flag left unset adds nothing
        ' to the SQL.
        taxno = 0
        G669 = 0
        sretqty = 0.0#
        asCol1 = ""
        asCol14 = ""
        asCol6 = ""
        asCol7 = ""
        asCol4 = ""
        asCol2 = ""
        asCol3 = ""
        asCol5 = ""
        ' Categories 1, 0 and Null are always included. Each flag below adds more by replacing
        ' asCol1, so when several are set only the last true one in this order takes effect, and
        ' NonOpt clears them all. Example: ExAll with NonGstAll includes category 4 but not 3.
        If ExNilAll = True Then
            asCol1 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn = True Then
            asCol1 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExAll = True Then
            asCol1 = " or product.gstProdCategory=3 "
        End If

        If ExHsn = True Then
            asCol1 = " or product.gstProdCategory=3 "
        End If
        If NilAll = True Then
            asCol1 = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            asCol1 = " or product.gstProdCategory=2 "
        End If
        If NonGstAll = True Then
            asCol1 = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            asCol1 = " or product.gstProdCategory=4 "
        End If
        If NonOpt = True Then
            asCol1 = ""
            asCol14 = ""
            asCol6 = ""
            asCol7 = ""
            asCol4 = ""
            asCol2 = ""
            asCol3 = ""
            asCol5 = ""
        End If
        ' bcon selects the source: 1 sales, 2 stock transfers out, 3 both. It starts at 1, so a
        ' picker with neither of its first two rows ticked falls back to sales only.
        bcon = 1
        If useCusParty = True Then
            ' asPmsPartyType, asCaption, Smt_act1 and Smt_act2 serve only as picker arguments
            ' here. asPmsPartyType is later reused as a scratch SQL string.
            asPmsPartyType = "|SL|SALE,TRANSFEROUT"
            asCaption = "Select All"
            Smt_act1 = "1000"
            Smt_act2 = "1"
            ' The picker call must return before the lines below run, because the JK_Close flag
            ' and the grid tick boxes are read straight off the JK_FrmCusparty form object
            ' afterwards.
            JK_LoadCusparty(asPmsPartyType, 1, asCaption, Smt_act1, Smt_act2, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' Closing the picker abandons the report before dtMain is touched.
            If JK_FrmCusparty.JK_Close = True Then
                Exit Sub
            End If
            ' Only the tick boxes of the picker's first two grid rows are read. Row 0 maps to
            ' sales and row 1 to transfers out.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                ' Both rows ticked gives 3, and every later query then runs against sales and
                ' transfers and adds or stacks the two results.
                bcon = 3
            Else
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    bcon = 1
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        bcon = 2
                    End If
                End If
            End If
            ' The form is closed only after both tick values have been read.
            JK_FrmCusparty.Close()
        Else
            bcon = 1
        End If
        ' Qry and Query start empty. For each of the three values bcon can hold, one branch below
        ' fills Qry.
        Qry = ""
        Query = ""
        Dim intI As Integer, J As Integer, k As Integer, J61 As Integer
        Dim dtStrAll As New DataTable
        If bcon = 1 Then
            ' Collects the tax ledgers used in the period. UNION drops duplicates across sales,
            ' transfers and credit notes. Dates go in as #MM/dd/yyyy# literals, the month-first
            ' form the Access engine reads.
            Qry = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                Query = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                Qry = Qry & " UNION " & Query
            End If
        Else
            ' Transfer lines name their tax in transferoutdetail.taxper, while credit lines use
            ' creditdetail.taxtype. The join column therefore differs per table.
            If bcon = 2 Then
                Qry = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr = True Or lcrall = True Then
                    Query = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    Qry = Qry & " UNION " & Query
                End If
            Else
                ' With both sources the sale and transfer ledger queries are joined by UNION, and
                ' the credit-note part is appended the same way, so a ledger used in several
                ' sources is listed once.
                If bcon = 3 Then
                    strsql = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    ' asPmsPartyType is reused here to hold the transfer half of the ledger query.
                    asPmsPartyType = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    Qry = strsql & " UNION " & asPmsPartyType
                    If lcr = True Or lcrall = True Then
                        Query = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                        Qry = Qry & " UNION " & Query
                    End If
                End If
            End If
        End If
        ' dtStrAll gets one row per distinct tax ledger code used in the period. If nothing
        ' matches it is empty, and the list built below stays empty.
        dtStrAll = pmsFillTable(Qry, asCon)
        stok_acc = ""
        Dim dtPnoAll As DataTable
        Dim stok As String
        Dim dtPurDetail As DataTable, dtTrDetail As DataTable, dtRetDetailT As DataTable, dtStr As DataTable, dtPurDetailT As DataTable, dtSaleDetailT As DataTable
        Dim strAlltaxper As String, strAlltaxper1 As String
        Dim dtNonGstIN As DataTable
        ' Codes are joined unquoted into an IN list, so this relies on taxplan.account holding
        ' numeric codes.
        For intK = 0 To dtStrAll.Rows.Count - 1
            If stok_acc = "" Then
                ' The first code starts the list and each later one is prefixed with a comma, so
                ' codes 101, 105 and 120 give 101,105,120.
                stok_acc = dtStrAll.Rows(intK).Item("acc_cd")
            Else
                stok_acc = stok_acc & "," & CStr(dtStrAll.Rows(intK).Item("acc_cd"))
            End If
        Next intK
        ' No tax ledger in the period means nothing to report, and dtMain is left as the caller
        ' gave it.
        If stok_acc = "" Then
            MsgBox("No Transaction Exist")
            Exit Sub
        Else
            ' G669 is three times the number of tax ledgers and sizes the per-ledger arrays below.
            ' VB bounds are inclusive, so 4 ledgers give arrays 0 to 12. Only slots 1 up to the
            ' ledger count are written.
            dtPartyBillDetail = pmsFillTable("select count(*) as qq from party where accounttype=20 and pcode in (" & stok_acc & ")", asCon)
            ' COUNT(*) always returns one row, so Rows(0) exists even when none of the ledger
            ' codes is an accounttype 20 party. G669 is then 0, each array below has only slot 0,
            ' and the slot loops do not run.
            G669 = CInt(dtPartyBillDetail.Rows(0).Item("qq"))
            G669 = G669 * 3
            ' The count table is disposed, and the variable is reused on the next line for the
            ' full ledger rows.
            dtPartyBillDetail.Dispose()
            ' Ordered by pcode; a ledger's position in this order is its slot StrP in the cgst_
            ' arrays.
            dtPartyBillDetail = pmsFillTable("select party.* from party where accounttype=20 and pcode in (" & stok_acc & ") order by pcode", asCon)
            c3 = 0
            Grosstotal = 0
            NG_UNREG_DELV = 0
            NG_UNREG_RCHG = 0
            NG_COMP = 0
            NG_UIN_HOLDER = 0
            NG_TDS = 0
            NG_NRA = 0

            ' The arrays are Object-typed, so each slot is read through Val before a value is
            ' added to it.
            Dim cgst_Sal(G669) As Object
            Dim cgst_SalRate(G669) As Object
            Dim cgst_CreRate(G669) As Object
            Dim cgst_SalRateC(G669) As Object
            Dim cgst_CreRateC(G669) As Object
            Dim cgst_SalC(G669) As Object
            Dim cgst_Pur(G669) As Object
            Dim cgst_SalR(G669) As Object
            Dim cgst_CredC(G669) As Object
            Dim cgst_PurC(G669) As Object
            Dim cgst_Cred(G669) As Object
            Dim cgst_CreRateOth(G669) As Object
            Dim cgst_PurR(G669) As Object
            Dim cgst_CredR(G669) As Object
            Dim salnt_val(G669) As Object
            Dim cred_val(G669) As Object
            Dim cgst_SalOth(G669) As Object
            Dim cgst_PurOth(G669) As Object
            Dim cgst_CreOth(G669) As Object
            Dim cgst_CreRateOthR(G669) As Object

            I = 1
            ' The run-wide tax totals, the value totals and the first set of pack totals start at
            ' zero before any pack is read.
            cSGST = 0.0#
            cCESS = 0.0#
            cCGST = 0.0#
            cIGST = 0.0#
            Txblvalue = 0.0#
            Txval = 0.0#
            G662T = 0.0#
            G661T = 0.0#
            G663T = 0.0#
            G664T = 0.0#

            dtPnoAll = New DataTable
            dtPurDetail = New DataTable
            dtTrDetail = New DataTable
            dtRetDetailT = New DataTable
            dtStr = New DataTable
            dtPurDetailT = New DataTable
            dtSaleDetailT = New DataTable
            strAlltaxper = ""
            strAlltaxper1 = ""
            strAlltaxper = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            ' Product numbers come from the same sources as the ledgers, so products seen only on
            ' credit notes are included when lcr or lcrall is set.
            If bcon = 1 Then
                ' Product numbers come from sale lines whose invoice date is in the period. The
                ' credit-note part, when added, selects by creditdate instead.
                strAlltaxper = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                If lcr = True Or lcrall = True Then
                    strAlltaxper1 = "select pno1 from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    strAlltaxper = strAlltaxper & " UNION " & strAlltaxper1
                End If
            Else
                If bcon = 2 Then
                    ' With transfers only, product numbers come from transfer-out lines dated in
                    ' the period, with credit notes appended when netting is on.
                    strAlltaxper = "select pno1 from transferoutdetail where invno in (select invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    If lcr = True Or lcrall = True Then
                        strAlltaxper1 = "select pno1 from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                        strAlltaxper = strAlltaxper & " UNION " & strAlltaxper1
                    End If
                Else
                    If bcon = 3 Then
                        ' With both sources the sale and transfer product lists are joined by
                        ' Union, so a product both sold and transferred appears once.
                        strAlltaxper = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) Union select pno1 from transferoutdetail where invno in (select invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                        If lcr = True Or lcrall = True Then
                            strAlltaxper1 = "select pno1 from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                            strAlltaxper = strAlltaxper & " UNION " & strAlltaxper1
                        End If
                    End If
                End If
            End If
            stok = ""
            strAllPno1 = ""
            ' Distinct product numbers of the period. An empty result becomes "0" so the IN list
            ' below is still valid SQL.
            strAllPno1 = "Select distinct pno1 from (" & strAlltaxper & ")"
            ' The union is wrapped as a derived table, so the result has one pno1 column whatever
            ' branch built it.
            dtPnoAll = pmsFillTable(strAllPno1, asCon)
            If dtPnoAll.Rows.Count > 0 Then
                For intK = 0 To dtPnoAll.Rows.Count - 1
                    If stok = "" Then
                        ' Product numbers are joined unquoted, like the ledger codes, into the IN
                        ' list used by the pack-name query.
                        stok = dtPnoAll.Rows(intK).Item("pno1")
                    Else
                        stok = stok & "," & dtPnoAll.Rows(intK).Item("pno1")
                    End If
                Next intK
            Else
                stok = "0"
            End If
            ' Pack names of those products within the included categories. Null or empty packs are
            ' grouped under the marker 'Blank', so a real pack named Blank would merge with them.
            strsql = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','Blank',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & stok & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "

            ' dtPurDetail first holds one row per distinct pack name among the period's products
            ' in the allowed categories, 'Blank' included.
            dtPurDetail = pmsFillTable(strsql, asCon)
            strsql = ""
            ' Clears the temp table and reloads it with the pack names, quotes doubled for the
            ' literal. The names are then read back distinct and sorted. Whatever else temp held
            ' is deleted.
            strsql = "delete * from temp"
            ' pmsFillTable is used here to run a DELETE, and its returned table is not read.
            dtStr = pmsFillTable(strsql, asCon)
            For intK = 0 To dtPurDetail.Rows.Count - 1
                ' One INSERT runs per pack name, so 50 packs make 50 statements before the
                ' read-back.
                strsql = "insert into temp(dstring1) values('" & Replace(dtPurDetail.Rows(intK).Item("ProdPack").ToString, "'", "''") & "')"
                dtStr = pmsFillTable(strsql, asCon)
            Next intK
            strsql = "select distinct dstring1 as ProdPack from temp order by dstring1"
            ' dtPurDetail is replaced by the temp table's sorted names, and the pack loop walks
            ' the packs in dstring1 order.
            dtPurDetail = pmsFillTable(strsql, asCon)
            u = 0.0#

            ' One pass per pack name. Each pass resets the pack's sums and taxes, fills them from
            ' the chosen sources, runs the tax walk, and appends a row only when the quantity
            ' tests pass.
            For intK = 0 To dtPurDetail.Rows.Count - 1
                ' The four pack taxes are cleared so each row shows only its own figures. The run
                ' totals stay in cIGST, cCGST, cSGST and cCESS.
                G662T = 0.0#
                G661T = 0.0#
                G663T = 0.0#
                G664T = 0.0#
                ' tp is the pack as matched in SQL: 'Blank' turns back into '' and quotes are
                ' doubled.
                tp = Replace(CStr(IIf(dtPurDetail.Rows(intK).Item("ProdPack") = "Blank", "", dtPurDetail.Rows(intK).Item("ProdPack"))), "'", "''")
                ' Quantity and amount sums start at zero for every pack, sretqty included, so
                ' returns never carry over from the previous pack.
                sqty = 0.0#
                sretqty = 0.0#
                sfreeQty = 0.0#
                srepqty = 0.0#
                samt = 0.0#
                Amtdis = 0.0#
                sfreeQty1 = 0.0#
                ' StrP restarts at 1 for the slot-clearing loop below.
                StrP = 1
                ' Clears this pack's per-ledger slots, 1 up to the ledger count, before the line
                ' loop adds into them.
                If dtPartyBillDetail.Rows.Count > 0 Then
                    ' Only the three sales slot arrays are cleared per pack. With 4 ledgers, slots
                    ' 1 to 4 are zeroed and StrP ends at 5.
                    For intI = 0 To dtPartyBillDetail.Rows.Count - 1
                        cgst_SalRate(StrP) = 0
                        cgst_SalRateC(StrP) = 0
                        cgst_SalR(StrP) = 0
                        srate1 = 0.0#
                        StrP = StrP + 1
                    Next intI
                End If
                ' With both sources, the sale and transfer sums are added together.
                If bcon = 3 Then
                    ' The pack filter maps a Null pack, and a stored pack literally named 'Blank',
                    ' to an empty string before comparing it with tp, so both match the blank
                    ' marker. The sums cover paid, free and replacement quantity, amount,
                    ' discount, and free quantity valued at the line rate.
                    dtSaleDetail = pmsFillTable("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from saledetail where invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null ))", asCon)
                    ' A SUM over no rows is Null. ToString gives "" and Val turns that into 0, so
                    ' a pack missing from a source adds nothing. The same holds for every sum read
                    ' this way.
                    If Not IsDBNull(dtSaleDetail.Rows(0).Item("ss").ToString) Then
                        sqty = sqty + CDbl(Val(dtSaleDetail.Rows(0).Item("ss").ToString))
                    End If
                    If Not IsDBNull(dtSaleDetail.Rows(0).Item("ssfree").ToString) Then
                        sfreeQty = sfreeQty + CDbl(Val(dtSaleDetail.Rows(0).Item("ssfree").ToString))
                    End If
                    If Not IsDBNull(dtSaleDetail.Rows(0).Item("ssrepl").ToString) Then
                        srepqty = srepqty + CDbl(Val(dtSaleDetail.Rows(0).Item("ssrepl").ToString))
                    End If
                    If Not IsDBNull(dtSaleDetail.Rows(0).Item("SSS").ToString) Then
                        samt = samt + CDbl(Val(dtSaleDetail.Rows(0).Item("SSS").ToString))
                    End If
                    If Not IsDBNull(dtSaleDetail.Rows(0).Item("sssdis").ToString) Then
                        Amtdis = Amtdis + CDbl(Val(dtSaleDetail.Rows(0).Item("sssdis").ToString))
                    End If
                    If Not IsDBNull(dtSaleDetail.Rows(0).Item("esssfree").ToString) Then
                        sfreeQty1 = sfreeQty1 + CDbl(Val(dtSaleDetail.Rows(0).Item("esssfree").ToString))
                    End If
                    ' Transfer sums are read under the same aliases, so they add into the same
                    ' pack variables as the sale sums.
                    dtTrDetail = pmsFillTable("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null ))", asCon)
                    If Not IsDBNull(dtTrDetail.Rows(0).Item("ss").ToString) Then
                        sqty = sqty + CDbl(Val(dtTrDetail.Rows(0).Item("ss").ToString))
                    End If
                    If Not IsDBNull(dtTrDetail.Rows(0).Item("ssfree").ToString) Then
                        sfreeQty = sfreeQty + CDbl(Val(dtTrDetail.Rows(0).Item("ssfree").ToString))
                    End If
                    If Not IsDBNull(dtTrDetail.Rows(0).Item("ssrepl").ToString) Then
                        srepqty = srepqty + CDbl(Val(dtTrDetail.Rows(0).Item("ssrepl").ToString))
                    End If
                    If Not IsDBNull(dtTrDetail.Rows(0).Item("SSS").ToString) Then
                        samt = samt + CDbl(Val(dtTrDetail.Rows(0).Item("SSS").ToString))
                    End If
                    If Not IsDBNull(dtTrDetail.Rows(0).Item("sssdis").ToString) Then
                        Amtdis = Amtdis + CDbl(Val(dtTrDetail.Rows(0).Item("sssdis").ToString))
                    End If

                    If Not IsDBNull(dtTrDetail.Rows(0).Item("esssfree").ToString) Then
                        sfreeQty1 = sfreeQty1 + CDbl(Val(dtTrDetail.Rows(0).Item("esssfree").ToString))
                    End If
                Else
                    If bcon = 1 Then
                        ' With sales only, just the sale sums are read for the pack.
                        strsql = "select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from saledetail where invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null ))"
                        dtSaleDetail = pmsFillTable(strsql, asCon)
                        If Not IsDBNull(dtSaleDetail.Rows(0).Item("ss").ToString) Then
                            sqty = sqty + CDbl(Val(dtSaleDetail.Rows(0).Item("ss").ToString))
                        End If
                        If Not IsDBNull(dtSaleDetail.Rows(0).Item("ssfree").ToString) Then
                            sfreeQty = sfreeQty + CDbl(Val(dtSaleDetail.Rows(0).Item("ssfree").ToString))
                        End If
                        If Not IsDBNull(dtSaleDetail.Rows(0).Item("ssrepl").ToString) Then
                            srepqty = srepqty + CDbl(Val(dtSaleDetail.Rows(0).Item("ssrepl").ToString))
                        End If
                        If Not IsDBNull(dtSaleDetail.Rows(0).Item("SSS").ToString) Then
                            samt = samt + CDbl(Val(dtSaleDetail.Rows(0).Item("SSS").ToString))
                        End If
                        If Not IsDBNull(dtSaleDetail.Rows(0).Item("sssdis").ToString) Then
                            Amtdis = Amtdis + CDbl(Val(dtSaleDetail.Rows(0).Item("sssdis").ToString))
                        End If
                        If Not IsDBNull(dtSaleDetail.Rows(0).Item("esssfree").ToString) Then
                            sfreeQty1 = sfreeQty1 + CDbl(Val(dtSaleDetail.Rows(0).Item("esssfree").ToString))
                        End If
                    Else
                        If bcon = 2 Then
                            ' With transfers only, just the transfer sums are read for the pack.
                            dtTrDetail = pmsFillTable("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(freequantity*rate) as esssfree from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) ", asCon)

                            If Not IsDBNull(dtTrDetail.Rows(0).Item("ss").ToString) Then
                                sqty = sqty + CDbl(Val(dtTrDetail.Rows(0).Item("ss").ToString))
                            End If
                            If Not IsDBNull(dtTrDetail.Rows(0).Item("ssfree").ToString) Then
                                sfreeQty = sfreeQty + CDbl(Val(dtTrDetail.Rows(0).Item("ssfree").ToString))
                            End If
                            If Not IsDBNull(dtTrDetail.Rows(0).Item("ssrepl").ToString) Then
                                srepqty = srepqty + CDbl(Val(dtTrDetail.Rows(0).Item("ssrepl").ToString))
                            End If
                            If Not IsDBNull(dtTrDetail.Rows(0).Item("SSS").ToString) Then
                                samt = samt + CDbl(Val(dtTrDetail.Rows(0).Item("SSS").ToString))
                            End If
                            If Not IsDBNull(dtTrDetail.Rows(0).Item("sssdis").ToString) Then
                                Amtdis = Amtdis + CDbl(Val(dtTrDetail.Rows(0).Item("sssdis").ToString))
                            End If

                            If Not IsDBNull(dtTrDetail.Rows(0).Item("esssfree").ToString) Then
                                sfreeQty1 = sfreeQty1 + CDbl(Val(dtTrDetail.Rows(0).Item("esssfree").ToString))
                            End If
                        End If
                    End If
                End If

                ' A pack gets a row here only if some paid, free or replacement quantity is
                ' positive. Otherwise the credit-only branch below may still add one.
                If sqty > 0 Or sfreeQty > 0 Or srepqty > 0 Then

                    ' The new row has dtMain's schema. Nothing is added to dtMain until Rows.Add
                    ' near the end of this branch.
                    dtPro = dtMain.NewRow
                    ' The 'Blank' marker is shown as an empty pack.
                    dtPro(0) = If(dtPurDetail.Rows(intK).Item("ProdPack").ToString = "Blank", "", dtPurDetail.Rows(intK).Item("ProdPack"))

                    If bcon = 3 Then
                        ' Last pname and unit name of the pack in the period, for the name and
                        ' unit columns. With both sources the results are stacked by UNION ALL,
                        ' and only the first row, the sales half, is read.
                        strsql = "select last(pname) as ProductName,last([unit].unitname) as unitname " & _
                            "from  ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product " & _
                            "ON saledetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno " & _
                            "where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
                            "and saledetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                        asPmsPartyType = "select last(pname) as ProductName,last([unit].unitname) as unitname " & _
                             "from ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                             "LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) left join [unit] " & _
                             "on product.unit=[unit].unitno " & _
                             "where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
                             "and transferoutdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                        strsql = strsql & " UNION ALL " & asPmsPartyType
                    Else
                        If bcon = 1 Then
                            strsql = "select last(pname) as ProductName,last([unit].unitname) as unitname " & _
                                "from  ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product " & _
                                "ON saledetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno " & _
                                "where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
                                "and saledetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                        Else
                            If bcon = 2 Then
                                strsql = "select last(pname) as ProductName,last([unit].unitname) as unitname " & _
                                     "from ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                                     "LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) left join [unit] " & _
                                     "on product.unit=[unit].unitno " & _
                                     "where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
                                     "and transferoutdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                            End If
                        End If
                    End If
                    ' An aggregate query with no GROUP BY returns one row even when no line
                    ' matches, with Null values, so Rows(0) exists. ToString turns those Nulls
                    ' into empty strings below.
                    dtPurDetailT = pmsFillTable(strsql, asCon)

                    If bcon = 3 Then
                        ' Net amount of the pack; with both sources the two sums are stacked and
                        ' added by the outer query.
                        strsql = "SELECT  sum(saledetail.netamount) AS gross " & _
                            "from (sale left join saledetail on sale.invno=saledetail.invno) " & _
                            "where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' " & _
                            "and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) " & _
                            "and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

                        asPmsPartyType = "SELECT  sum(transferoutdetail.netamount) AS gross " & _
                        "from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno)" & _
                        " where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' " & _
                        "and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) " & _
                        "and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        strsql = "Select sum(gross) as gross from ( " & strsql & " UNION ALL " & asPmsPartyType & " )"

                    Else
                        If bcon = 1 Then
                            strsql = "SELECT  sum(saledetail.netamount) AS gross " & _
                                     "from (sale left join saledetail on sale.invno=saledetail.invno) " & _
                                     "where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' " & _
                                     "and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) " & _
                                      "and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        Else
                            If bcon = 2 Then
                                strsql = "SELECT  sum(transferoutdetail.netamount) AS gross " & _
                                         "from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno)" & _
                                         " where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' " & _
                                         "and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) " & _
                                         "and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

                            End If
                        End If
                    End If
                    dtSaleDetailT = pmsFillTable(strsql, asCon)
                    ' The product name is shown only for packs without a pack name, with * ( ) /
                    ' removed.
                    If dtPurDetail.Rows(intK).Item("ProdPack").ToString = "Blank" Then
                        dtPro(1) = CStr(dtPurDetailT.Rows(0).Item("ProductName").ToString.Replace("*", "").Replace("(", "").Replace(")", "").Replace("/", ""))
                    Else
                        dtPro(1) = ""
                    End If
                    ' The unit name is read as text, a Null giving an empty string, and passed
                    ' through findstr before it goes into column 2.
                    dtPro(2) = findstr(CStr(dtPurDetailT.Rows(0).Item("unitname").ToString))
                    ' Column 3 starts as the paid quantity only. Free and replacement quantities
                    ' are summed but not shown.
                    If sqty > 0 Then
                        'facing problem purchase Qty 0.01 & showing 0
                        If Not Int(sqty) - sqty = 0 Then
                            sqty = CDbl(Val(sqty))
                        End If
                        dtPro(3) = CDbl(Val(sqty))
                        c3 = c3 + CDbl(Val(sqty))
                    Else
                        ' A pack that got here only through free or replacement quantity shows 0
                        ' in column 3.
                        dtPro(3) = 0
                    End If


                    ' With credit notes netted, the quantity column holds the size of sales minus
                    ' returns, never its sign. 10 sold and 4 returned shows 6; 3 sold and 5
                    ' returned shows 2. lcrall takes every credit note of the period, lcr only the
                    ' filtered ones below, and lcrall wins when both are set.
                    If lcrall = True Then
                        ' Return sums use the credit-note columns quantityfree, qtyrepl and rate1,
                        ' under the same aliases as the sales sums.
                        dtRetDetailT = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,sum(qtyrepl) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select credit.creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) ", asCon)

                        If Not IsDBNull(dtRetDetailT.Rows(0).Item("ss").ToString) Then
                            sretqty = sretqty + CDbl(Val(dtRetDetailT.Rows(0).Item("ss").ToString))
                        End If
                        ' Column 3 and c3 change only when returns are positive. With no returns,
                        ' the paid quantity written above stands.
                        If sretqty > 0 Then
                            If sqty - sretqty > 0 Then
                                dtPro(3) = CDbl(Val(sqty - sretqty))
                                c3 = c3 + CDbl(Val(sqty - sretqty))
                            Else
                                dtPro(3) = CDbl(Val(-(sqty - sretqty)))
                                c3 = c3 + CDbl(Val(-(sqty - sretqty)))
                            End If
                        End If
                    Else
                        If lcr = True Then
                            ' lcr filter. A credit note counts when its party has a bstno. It also
                            ' counts when the party has none, is in a different state from the
                            ' first Company row, and the referred sale has a gross above
                            ' dc_unregsaleinvalval. Unregistered parties in the company's own
                            ' state are therefore left out. The sale is found by retinvno either
                            ' whole or less a "SALE-" or "TOUT-" prefix.
                            dtRetDetailT = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,sum(qtyrepl) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompanyDetail.Rows(0).Item("STATECODE") & "',sale.gross >" & dc_unregsaleinvalval & ",party.bstno <> '')" & _
                                                        " and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) ",
                                                        asCon)
                            ' Only the returned quantity ss is read from the filtered sums.
                            If Not IsDBNull(dtRetDetailT.Rows(0).Item("ss").ToString) Then
                                sretqty = sretqty + CDbl(Val(dtRetDetailT.Rows(0).Item("ss").ToString))
                            End If
                            If sretqty > 0 Then
                                If sqty - sretqty > 0 Then
                                    dtPro(3) = CDbl(Val(sqty - sretqty))
                                    c3 = c3 + CDbl(Val(sqty - sretqty))
                                Else
                                    dtPro(3) = CDbl(Val(-(sqty - sretqty)))
                                    c3 = c3 + CDbl(Val(-(sqty - sretqty)))
                                End If
                            End If
                        End If
                    End If

                    rowK = 0
                    rowJ = 0
                    colStart = 7
                    Udis = 0.0#
                    srate1 = 0.0#
                    ' The line query returns each sale or transfer line of the pack with the
                    ' fields the tax walk needs: amount, discount, tax name, quantities, rate,
                    ' discount percentage, MRP and orgrate.
                    If bcon = 3 Then
                        strsql = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from saledetail where invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                        asPmsPartyType = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                        strsql = strsql & " UNION ALL " & asPmsPartyType
                    Else
                        If bcon = 1 Then
                            strsql = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from saledetail where invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                        Else
                            If bcon = 2 Then
                                strsql = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                            End If
                        End If
                    End If
                    ' Column aliases end in 2 so sale, transfer and credit rows share names in the
                    ' loops below. With both sources the two line sets are stacked by UNION ALL,
                    ' duplicates kept.
                    dtSaleRows = pmsFillTable(strsql, asCon)
                    ' Credit lines for the pack are loaded only when netting is on. With neither
                    ' flag set, dtRetDetail keeps its earlier contents, but the credit loop below
                    ' is gated by the same flags and does not run.
                    If lcrall = True Then
                        ' Credit rows bring a constant 0 for disfornet2 and discountrs2 so Amtdis1
                        ' comes to 0, plus status and scheme for the rate rules.
                        strsql = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                        dtRetDetail = pmsFillTable(strsql, asCon)
                    Else
                        If lcr = True Then

                            ' The lcr line query uses the same party and sale filter as the lcr
                            ' sums above, so quantities and taxes cover the same credit notes.
                            strsql = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompanyDetail.Rows(0).Item("STATECODE") & "',sale.gross >" & dc_unregsaleinvalval & ",party.bstno <> '')" & _
                           " and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "

                            dtRetDetail = pmsFillTable(strsql, asCon)

                        End If
                    End If

                    schM_AMT = 0.0# : dtgrs = 0.0#
                    J = 0
                    ' One pass per sale line. It works out each tax component's amount and base,
                    ' then posts it to the pack totals, the grand totals and the ledger slots.
                    For J = 0 To dtSaleRows.Rows.Count - 1
                        ' Sdpercent takes the line amount and sp_rate the line discount. The
                        ' taxonrate rules replace sp_rate before any tax is worked out.
                        Sdpercent = CDbl(dtSaleRows.Rows(J).Item("amount2"))
                        sp_rate = CDbl(dtSaleRows.Rows(J).Item("discount2"))
                        mTotalTaxAmt = 0.0#
                        ' The tax name selects the plan rows. Components are fetched per line, so
                        ' two lines with the same tax name run the same query twice.
                        asNewPGst = CStr(dtSaleRows.Rows(J).Item("taxper"))
                        dqty = CDbl(dtSaleRows.Rows(J).Item("quantity2"))
                        dfreeQty = CDbl(dtSaleRows.Rows(J).Item("freequantity2"))
                        srate = CDbl(dtSaleRows.Rows(J).Item("rate"))
                        ' discountper feeds cgstrate, the percentage behind the discount for
                        ' rate-based components.
                        cgstrate = CDbl(dtSaleRows.Rows(J).Item("discountper"))
                        mrp = CDbl(dtSaleRows.Rows(J).Item("mrp"))
                        ' Amtdis1 adds disfornet and discountrs, each read through txcNum. It is
                        ' added to the percentage discount only when positive.
                        Amtdis1 = txcNum(dtSaleRows.Rows(J).Item("disfornet2")) + txcNum(dtSaleRows.Rows(J).Item("discountrs2"))
                        ' Components come back in orderby sequence, and that order is part of the
                        ' calculation. addtaxamt and cc2 carry the tax of earlier components into
                        ' later ones, so reordering plan rows changes the amounts. Both joins are
                        ' inner, so only components whose ledger has a taxplanstructure row take
                        ' part. The tax name is trimmed and its quotes are doubled for the
                        ' literal.
                        strsql = "select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(asNewPGst)), "'", "''") & "' order by orderby"
                        ' dtStr1 holds the ordered components for this line's tax name. tx is the
                        ' ledger's party name, and GSTTYPE comes from taxplanstructure.
                        dtStr1 = pmsFillTable(strsql, asCon)

                        ' gst stays 0 when orgrate is Null, and Val converts any other value.
                        Dim gst As Double = 0.0#
                        If Not IsDBNull(dtSaleRows.Rows(J).Item("orgrate")) Then
                            gst = Val(dtSaleRows.Rows(J).Item("orgrate"))
                        End If
                        ' The rate read from the line is replaced by RG_GetSaleRate, which
                        ' receives orgrate (0 when Null), the stored rate and the plan rows.
                        srate = RG_GetSaleRate(asCon, gst, CDbl(dtSaleRows.Rows(J).Item("rate")), dtStr1)
                        Udis = 0.0#
                        Tax_base_Amt = 0.0#
                        d1 = 0.0#
                        cc = 0.0#
                        ss = 0.0#
                        addtaxamt = 0.0#
                        mTotalTaxAmt = 0.0#
                        cc1 = 0.0#
                        ' Per-line working values are cleared so nothing carries from one sale
                        ' line to the next.
                        adscnt = 0.0#
                        H_adiscnt = 0.0#
                        k = 0
                        Tax_base_Amt = 0.0#
                        d1 = 0.0#
                        cc = 0.0#
                        ss = 0.0#
                        addtaxamt = 0.0#
                        cc2 = 0.0#
                        mTotalTaxAmt = 0.0#
                        cc1 = 0.0#
                        adscnt = 0.0#
                        adschk = 0.0#
                        If dtStr1.Rows.Count > 0 Then
                            ' The bound is Val of the count minus one, so 3 components run k = 0,
                            ' 1 and 2.
                            For k = 0 To Val(dtStr1.Rows.Count - 1)
                                u = 0.0#
                                ' adscnt gathers addtaxamt at the start of each component.
                                adscnt = adscnt + addtaxamt
                                ' The six plan columns read here must hold numbers, because CDbl
                                ' is applied to them directly.
                                sTaxSur = CDbl(dtStr1.Rows(k).Item("taxsur"))
                                fb = CDbl(dtStr1.Rows(k).Item("afterbefore"))
                                sTaxOnRate = CDbl(dtStr1.Rows(k).Item("taxonrate"))
                                sTaxOnFree = CDbl(dtStr1.Rows(k).Item("taxonfree"))
                                sCalOn = CDbl(dtStr1.Rows(k).Item("calculateon"))
                                sTaxLessPer = CDbl(dtStr1.Rows(k).Item("lessperonamt"))
                                ' taxonrate picks the base. 1 uses the sale rate, 2 the MRP, and 3
                                ' the MRP with this component's own percent taken out. A non-zero
                                ' taxonfree adds free quantity to the base unless sq_net is set.
                                ' Any other taxonrate value leaves cc1 and sp_rate as the previous
                                ' component left them, because they are only cleared once per
                                ' line.
                                If sTaxOnRate = 1 Then
                                    If sTaxOnFree = 0 Then
                                        ' Rate-based base on paid quantity only: rate 50 and 10
                                        ' units give 500.
                                        cc1 = srate * dqty
                                        Amt_Chk = srate * dqty
                                    Else
                                        If sq_net = False Then
                                            ' Free units are taxed at the same rate: 10 paid and 2
                                            ' free at rate 50 give 600.
                                            cc1 = srate * (dqty + dfreeQty)                                                        'freequantity
                                            Amt_Chk = srate * (dqty + dfreeQty)
                                        Else
                                            cc1 = srate * dqty                                                                     ' if net fquantity is not checked
                                            Amt_Chk = srate * dqty
                                        End If
                                    End If
                                    If lparty_fdisper > 0 Then
                                        sp_rate = lparty_fdisper                                                        'lparty_fdisper chk for customer discount percent
                                    Else
                                        ' The discount is amount × discountper / 100, rounded to
                                        ' two decimals, unless lparty_fdisper is positive; then
                                        ' that value is used as the amount instead. Example: rate
                                        ' 50, quantity 10 and discountper 10 give a base of 500
                                        ' and a discount of 50.00. Amtdis1 (disfornet +
                                        ' discountrs) is then added on top.
                                        sp_rate = CDbl(Format(((Amt_Chk * cgstrate) / 100), "##########0.00"))
                                    End If
                                    ' Amtdis1 is added only when positive, so a negative disfornet
                                    ' plus discountrs never lowers the discount.
                                    If Amtdis1 > 0 Then
                                        sp_rate = sp_rate + Amtdis1
                                    End If

                                Else
                                    If sTaxOnRate = 2 Then
                                        If sTaxOnFree = 0 Then
                                            ' MRP base on paid quantity: MRP 120 on 10 units gives
                                            ' 1200.
                                            cc1 = mrp * dqty                                                                         ' chking of M.R.P.
                                        Else
                                            If sq_net = True Then
                                                cc1 = mrp * dqty
                                            Else
                                                ' MRP base with free quantity: MRP 120 on 10 paid
                                                ' and 2 free gives 1440.
                                                cc1 = mrp * (dqty + dfreeQty)
                                            End If
                                        End If
                                        ' MRP bases take no discount, so the after and before
                                        ' branches give the same tax.
                                        sp_rate = 0
                                    Else
                                        If sTaxOnRate = 3 Then                                                                          '   for M.R.P. chk
                                            If sTaxOnFree = 0 Then
                                                ' Back-calculates the price net of this component
                                                ' from a tax-inclusive MRP. With MRP 112 and percent
                                                ' 12, 100 / 112 × 112 = 100 per unit, so 10 units
                                                ' give a base of 1000. MRP-based bases carry no
                                                ' discount, hence sp_rate is 0.
                                                cc1 = (100 / (100 + Val(dtStr1.Rows(k)("percent")))) * mrp * dqty
                                            Else
                                                If sq_net = True Then
                                                    cc1 = (100 / (100 + Val(dtStr1.Rows(k)("percent")))) * mrp * dqty
                                                Else
                                                    ' Free units included: MRP 112 with a 12 percent
                                                    ' component on 10 paid and 2 free gives 100 × 12 =
                                                    ' 1200.
                                                    cc1 = (100 / (100 + Val(dtStr1.Rows(k)("percent")))) * mrp * (dqty + dfreeQty)
                                                End If
                                            End If
                                            sp_rate = 0
                                        End If
                                    End If
                                End If
                                ' With calculateon other than 2, the base also includes the tax of
                                ' all earlier components of this line. Example: on a base of 1000
                                ' a first 5% component gives 50. A second 2% component then comes
                                ' to 21.00 on 1050 with calculateon 1, and to 20.00 on 1000 with
                                ' calculateon 2.
                                If sCalOn = 2 Then                                                                                   'For Acubally
                                    cc1 = cc1
                                Else
                                    cc1 = cc1 + addtaxamt                                                                            '  Add oth.amt.
                                End If
                                If sTaxLessPer <> 0 Then                                                                             ' if there is discount on amount
                                    ' lessperonamt trims the base by a percentage before tax: 1000
                                    ' with 10 gives 900.
                                    cc1 = cc1 - (cc1 * sTaxLessPer / 100)
                                End If
                                If sScmAmt <> 0 Then                                                                                 'sScmAmt free qunty scheme
                                    ' sScmAmt adds a per-unit scheme amount to the base. 2 per
                                    ' unit on 10 units adds 20.
                                    cc1 = cc1 + sScmAmt * dqty
                                End If
                                If sBillDisPer > 0 Then                                                                              'sp_rate = discountamount
                                    sp_rate = sp_rate - (sp_rate * sBillDisPer) / 100
                                End If
                                TAXINQTY = 0.0#
                                ' adscntchk starts at the base, then gains this component's tax or
                                ' loses a bracket amount.
                                adscntchk = cc1
                                ' ss is the amount the percentage is applied to. A surcharge
                                ' component replaces it just below.
                                ss = adscntchk                                                                       '  if it was not a sur charge
                                ' Components with a negative percent are skipped completely: no
                                ' tax, no change to the running amounts and no posting to any
                                ' ledger.
                                If Val(dtStr1.Rows(k)("percent")) >= 0 Then
                                    ' A surcharge (taxsur 2) is charged on tax, not on goods. With
                                    ' calculateon 2 it is charged on cc2, the first component's
                                    ' tax; otherwise on mTotalTaxAmt as it stands at this
                                    ' component.
                                    If dtStr1.Rows(k)("taxsur") = 2 Then                                             '  if it was a sur. charge
                                        If sCalOn = 2 Then
                                            ss = cc2                                                            '  Only for Actually
                                        Else
                                            ss = mTotalTaxAmt
                                        End If
                                    End If
                                    ' afterbefore 1 taxes the base after discount; any other value
                                    ' taxes it before discount. Example with base 500, discount 50
                                    ' and 12%: after gives 54.00, before gives 60.00. Tax_base_Amt
                                    ' records whichever base was used.
                                    If dtStr1.Rows(k).Item("afterbefore") = 1 Then
                                        ' taxsur 3 components stay out of the line's own tax.
                                        ' Their amount goes to H_adiscnt and Accumulate_RS and is
                                        ' taken off adscntchk. TAXINQTY stays 0, so they post 0
                                        ' unless a per-quantity rate below replaces it.
                                        If dtStr1.Rows(k).Item("taxsur") = 3 Then
                                            ' Bracket tax is (ss - sp_rate) × percent / 100.
                                            ' H_adiscnt is rebuilt from mTotalTaxAmt less its own
                                            ' old value, plus that tax. With mTotalTaxAmt 50,
                                            ' H_adiscnt 0, base 1000, no discount and 2 percent,
                                            ' H_adiscnt becomes 50 + 20 = 70.
                                            H_adiscnt = (mTotalTaxAmt - H_adiscnt) + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)     '  if after and in bracket [sur. charge]
                                            Accumulate_RS = Accumulate_RS + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                            adscntchk = adscntchk - ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                        Else
                                            ' With no bracket component H_adiscnt is 0, and
                                            ' mTotalTaxAmt simply grows. Base 500, discount 50 and
                                            ' 12 percent give 54. A second component at 6 percent
                                            ' with calculateon 2 adds 27, for 81.
                                            mTotalTaxAmt = (mTotalTaxAmt - H_adiscnt) + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)          '  if after but not in bracket [sur. charge]
                                            ' addtaxamt receives the same tax. It feeds the next
                                            ' component's base and sets cc2.
                                            addtaxamt = addtaxamt + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                            TAXINQTY = (ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100
                                            adscntchk = adscntchk + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                            ' The base after discount is kept for posting. With
                                            ' base 500 and discount 50 it is 450.
                                            Tax_base_Amt = (ss - sp_rate)
                                        End If

                                    Else
                                        If dtStr1.Rows(k).Item("taxsur") = 3 Then
                                            ' A before-discount bracket amount is still charged on
                                            ' ss less sp_rate, whereas the plain before-discount
                                            ' branch below uses ss without the discount.
                                            H_adiscnt = (mTotalTaxAmt - H_adiscnt) + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)      '  if before and in bracket [sur. charge]
                                            Accumulate_RS = Accumulate_RS + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                            adscntchk = adscntchk - ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                        Else
                                            ' Plain before-discount tax is ss × percent / 100, so
                                            ' base 500 at 12 percent gives 60 whatever the
                                            ' discount.
                                            mTotalTaxAmt = (mTotalTaxAmt - H_adiscnt) + (ss * dtStr1.Rows(k).Item("percent") / 100)                           '  if before but not in bracket [sur. charge]
                                            addtaxamt = addtaxamt + ss * dtStr1.Rows(k).Item("percent") / 100
                                            TAXINQTY = ss * dtStr1.Rows(k).Item("percent") / 100
                                            adscntchk = adscntchk + ss * dtStr1.Rows(k).Item("percent") / 100
                                            ' The undiscounted base is kept for posting.
                                            Tax_base_Amt = ss
                                        End If
                                    End If

                                    ' cc2 is fixed at the first non-zero addtaxamt of the line,
                                    ' normally the first component's tax. It is the surcharge base
                                    ' used with calculateon 2 above.
                                    If cc2 = 0 Then
                                        cc2 = addtaxamt
                                    End If

                                    If dtStr1.Rows(k)("taxsur") = 1 Then
                                        ss = adscntchk
                                    Else
                                        If dtStr1.Rows(k)("taxsur") = 3 Then
                                            ss = adscntchk
                                        End If
                                    End If
                                    A_2 = 0
                                    ' A positive TAXINQTY in the plan is a fixed amount per unit
                                    ' that replaces the percentage result: 2.5 per unit on 10
                                    ' units gives 25. A_2 is an Integer, so the test sees the
                                    ' value after VB rounding; 0.4 becomes 0 and the percentage
                                    ' result is kept.
                                    A_2 = IIf(IsDBNull(dtStr1.Rows(k).Item("TAXINQTY")), 0, dtStr1.Rows(k).Item("TAXINQTY"))
                                    If A_2 > 0 Then
                                        TAXINQTY = 0
                                        TAXINQTY = dqty * dtStr1.Rows(k).Item("TAXINQTY")
                                    End If
                                    AAA5 = 0
                                    ' StrP restarts at 1 for each component, so the slot count
                                    ' follows the ledger list from its first row.
                                    StrP = 1
                                    J61 = 0
                                    ' Each plan component is posted by matching its ledger name
                                    ' (tx) against the tax-ledger parties loaded before the pack
                                    ' loop. StrP counts the position in that pcode order, starting
                                    ' at 1, so slot StrP in the cgst_ arrays belongs to the same
                                    ' ledger for the whole run. The match is on pname, not pcode,
                                    ' so two ledgers sharing a name would both receive the amount.
                                    ' A component whose ledger is not an accounttype 20 party in
                                    ' that list posts nothing to any column.
                                    For J61 = 0 To dtPartyBillDetail.Rows.Count - 1
                                        If dtStr1.Rows(k)("tx") = dtPartyBillDetail.Rows(J61)("pname") Then
                                            ' GSTTYPE decides the bucket: 0 goes to IGST (column
                                            ' 8), 1 to SGST (column 6), 2 to CGST (column 7), and
                                            ' 3 or 4 to cess (column 9). The <> "" test is needed
                                            ' because Val of an empty string is also 0; without it
                                            ' a blank GSTTYPE would be booked as IGST. A blank or
                                            ' any other code reaches none of the four totals.
                                            If (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 0 And dtStr1.Rows(k)("GSTTYPE").ToString <> "") Then
                                                ' Each amount is rounded to two decimals through
                                                ' Format and converted back to Double before it is
                                                ' added, so totals are sums of rounded postings.
                                                ' Example: two postings of 3.336 add as 3.34 + 3.34
                                                ' = 6.68, not 6.67.
                                                G661T = G661T + Format(Val(TAXINQTY), "########0.00")
                                                cIGST = cIGST + Format(Val(TAXINQTY), "########0.00")
                                            ElseIf (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 1) Then
                                                ' SGST goes to the pack's column 6 total and to
                                                ' cSGST for the run.
                                                G663T = G663T + Format(Val(TAXINQTY), "########0.00")
                                                cSGST = cSGST + Format(Val(TAXINQTY), "########0.00")
                                            ElseIf (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 2) Then
                                                ' CGST goes to the pack's column 7 total and to
                                                ' cCGST for the run.
                                                G662T = G662T + Format(Val(TAXINQTY), "########0.00")
                                                cCGST = cCGST + Format(Val(TAXINQTY), "########0.00")
                                            ElseIf Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 4 Or Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 3 Then
                                                ' Cess, whether GSTTYPE is 3 or 4, goes to the
                                                ' pack's column 9 total and to cCESS for the run.
                                                G664T = G664T + Format(Val(TAXINQTY), "########0.00")
                                                cCESS = cCESS + Format(Val(TAXINQTY), "########0.00")
                                            End If
                                            ' Per-ledger slots: StrP is the ledger's 1-based
                                            ' position in dtPartyBillDetail, and index 0 is never
                                            ' written.
                                            cgst_SalRate(StrP) = Val(cgst_SalRate(StrP)) + Format(Val(TAXINQTY), "########0.00")      '  for assigning tax amount
                                            If (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 0 And dtStr1.Rows(k)("GSTTYPE").ToString <> "") Then
                                                Tax_base_Total = Tax_base_Total + 0
                                            Else
                                                If Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 2 Then     'code for CGST====
                                                    Tax_base_Total = Tax_base_Total + Val(Tax_base_Amt)
                                                Else
                                                    If Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 4 Or Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 3 Then
                                                        Tax_base_Total = Tax_base_Total + 0
                                                    Else
                                                        Tax_base_Total = Tax_base_Total + Val(Tax_base_Amt)
                                                    End If
                                                End If
                                            End If
                                            cgst_SalRateC(StrP) = Val(cgst_SalRateC(StrP)) + Format(Val(Tax_base_Amt), "########0.00")
                                            ' The line value net of discount (amount2 - discount2)
                                            ' is added to the ledger slot once for every matched
                                            ' component of that ledger.
                                            cgst_SalR(StrP) = Val(cgst_SalR(StrP)) + (dtSaleRows.Rows(J).Item("amount2") - dtSaleRows.Rows(J).Item("discount2"))
                                            cgst_CreRate(StrP) = Val(cgst_CreRate(StrP)) + Format(Val(TAXINQTY), "########0.00")
                                            cgst_CreRateC(StrP) = Val(cgst_CreRateC(StrP)) + Format(Val(Tax_base_Amt), "########0.00")
                                            cgst_CredC(StrP) = Val(cgst_CredC(StrP)) + (dtSaleRows.Rows(J).Item("amount2") - dtSaleRows.Rows(J).Item("discount2"))
                                        End If
                                        StrP = StrP + 1
                                    Next


                                End If

                            Next

                        Else
                            ' A tax name without plan rows posts no tax. When dt_exptyp, onl_bas
                            ' or oor_bas is set, such a line adds quantity × rate less discount to
                            ' schAmt, which stands in as the value for packs without tax.
                            If Val(dtSaleRows.Rows(J).Item("quantity2").ToString) > 0 And (dt_exptyp Or onl_bas Or oor_bas) Then
                                schAmt = schAmt + Val(dtSaleRows.Rows(J).Item("quantity2").ToString) * Val(dtSaleRows.Rows(J).Item("rate")) - Val(dtSaleRows.Rows(J).Item("discount2").ToString)
                            End If
                        End If
                    Next
                    colCur = colStart
                    jStep = 1
                    kStep = jStep
                    ' Credit lines are walked only when netting is on. Their lines are in
                    ' dtRetDetail, loaded above for this pack.
                    If lcr = True Or lcrall = True Then
                        schM_AMT = 0.0# : dtgrs = 0.0#
                        J = 0
                        ' Credit-note lines repeat the sales calculation but subtract every GST
                        ' posting from the pack and grand totals. The pack row and the header are
                        ' therefore net of returns.
                        For J = 0 To dtRetDetail.Rows.Count - 1
                            ' Credit line fields come from the suffixed aliases. rate1 is read
                            ' into srate first, and MR_GetSaleRate replaces it a few lines down.
                            Sdpercent = CDbl(dtRetDetail.Rows(J).Item("amount2"))
                            sp_rate = CDbl(dtRetDetail.Rows(J).Item("discount2"))
                            mTotalTaxAmt = 0.0#
                            asNewPGst = CStr(dtRetDetail.Rows(J).Item("taxtype"))
                            dqty = CDbl(dtRetDetail.Rows(J).Item("quantity2"))
                            dfreeQty = CDbl(dtRetDetail.Rows(J).Item("quantityfree2"))
                            srate = CDbl(dtRetDetail.Rows(J).Item("rate1"))
                            cgstrate = CDbl(dtRetDetail.Rows(J).Item("discountper"))
                            mrp = CDbl(dtRetDetail.Rows(J).Item("mrp"))
                            Amtdis1 = CDbl(dtRetDetail.Rows(J).Item("disfornet2") + dtRetDetail.Rows(J).Item("discountrs2"))
                            ' The plan is looked up by the credit line's taxtype, with the same
                            ' joins and orderby used for sales lines.
                            dtStr1 = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(asNewPGst)), "'", "''") & "' order by orderby", asCon)

                            ' orgrate is passed as 0 when Null. Credit lines use MR_GetSaleRate,
                            ' not the routine the sales lines use.
                            Dim gst As Double = 0.0#
                            If Not IsDBNull(dtRetDetail.Rows(J).Item("orgrate")) Then
                                gst = Val(dtRetDetail.Rows(J).Item("orgrate"))
                            End If
                            srate = MR_GetSaleRate(gst, CDbl(dtRetDetail.Rows(J).Item("rate")), dtStr1)
                            ' For status F, B or E the rate comes from the scheme string, which is
                            ' split at its first '+'. The rate is scaled by the first number over
                            ' the sum of both. Example: "10+2" with rate1 60 gives 10 × 60 / 12 =
                            ' 50 per unit, because the division by quantity cancels the multiply.
                            ' An empty scheme keeps rate1, and a sum of 0 gives rate 0. This
                            ' replaces the value from MR_GetSaleRate.
                            If dtRetDetail.Rows(J).Item("status").ToString = "F" Or dtRetDetail.Rows(J).Item("status").ToString = "B" Or dtRetDetail.Rows(J).Item("status").ToString = "E" Then
                                Dim sch As Object
                                Dim is1 As Object
                                Dim a1 As Object
                                Dim b1 As Object
                                Dim c1 As Object
                                Dim schTot As Object

                                sch = dtRetDetail.Rows(J).Item("scheme").ToString
                                If sch = "" Then
                                    ' An empty scheme gives Amt_Ds = rate1 × quantity, so the rate
                                    ' below comes back to rate1: 60 on 5 units gives 300, and 300
                                    ' / 5 = 60.
                                    Amt_Ds = dtRetDetail.Rows(J).Item("rate1") * dtRetDetail.Rows(J).Item("quantity2")
                                Else
                                    is1 = InStr(sch, "+")
                                    ' A scheme without '+' is read as its whole number with a
                                    ' second part of 0. "10" with rate1 60 gives 10 × 60 / 10 = 60
                                    ' per unit.
                                    If is1 = 0 Then is1 = Len(sch) + 1
                                    a1 = Len(LTrim(RTrim(sch)))
                                    ' b1 is the number before '+' and c1 the number after it, each
                                    ' read through Val, so text gives 0.
                                    b1 = Val(Mid(sch, 1, is1 - 1))
                                    c1 = Val(Mid(sch, is1 + 1, a1))
                                    schTot = b1 + c1
                                    Amt_Ds = 0
                                    If schTot > 0 Then
                                        Amt_Ds = ((b1 * dtRetDetail.Rows(J).Item("rate1")) / schTot) * dtRetDetail.Rows(J).Item("quantity2")
                                    End If
                                End If
                                srate = Amt_Ds / dtRetDetail.Rows(J).Item("quantity2")
                            Else
                                ' Status P uses rate2 - rate1 as the rate, for example 55 - 50 = 5
                                ' per unit.
                                If dtRetDetail.Rows(J).Item("status").ToString = "P" Then
                                    srate = dtRetDetail.Rows(J).Item("rate2") - dtRetDetail.Rows(J).Item("rate1")
                                End If
                            End If
                            ' Working values are cleared per credit line, as for sales lines.
                            Udis = 0.0#
                            Tax_base_Amt = 0.0#
                            d1 = 0.0#
                            cc = 0.0#
                            ss = 0.0#
                            addtaxamt = 0.0#
                            mTotalTaxAmt = 0.0#
                            cc1 = 0.0#
                            adscnt = 0.0#
                            H_adiscnt = 0.0#
                            k = 0
                            Tax_base_Amt = 0.0#
                            d1 = 0.0#
                            cc = 0.0#
                            ss = 0.0#
                            addtaxamt = 0.0#
                            cc2 = 0.0#
                            mTotalTaxAmt = 0.0#
                            cc1 = 0.0#
                            adscnt = 0.0#
                            adschk = 0.0#
                            ' This is the same component walk as for sales lines, with the same
                            ' base, discount, surcharge and per-unit rules.
                            If dtStr1.Rows.Count > 0 Then
                                For k = 0 To Val(dtStr1.Rows.Count - 1)
                                    u = 0.0#
                                    adscnt = adscnt + addtaxamt
                                    sTaxSur = CDbl(dtStr1.Rows(k).Item("taxsur"))
                                    fb = CDbl(dtStr1.Rows(k).Item("afterbefore"))
                                    sTaxOnRate = CDbl(dtStr1.Rows(k).Item("taxonrate"))
                                    sTaxOnFree = CDbl(dtStr1.Rows(k).Item("taxonfree"))
                                    sCalOn = CDbl(dtStr1.Rows(k).Item("calculateon"))
                                    sTaxLessPer = CDbl(dtStr1.Rows(k).Item("lessperonamt"))
                                    ' A return's rate-based base is srate, after the status rules,
                                    ' times quantity, with free units following the same taxonfree
                                    ' rule.
                                    If sTaxOnRate = 1 Then
                                        If sTaxOnFree = 0 Then
                                            cc1 = srate * dqty
                                            Amt_Chk = srate * dqty
                                        Else
                                            If sq_net = False Then
                                                cc1 = srate * (dqty + dfreeQty)                                                        'freequantity
                                                Amt_Chk = srate * (dqty + dfreeQty)
                                            Else
                                                cc1 = srate * dqty                                                                     ' if net fquantity is not checked
                                                Amt_Chk = srate * dqty
                                            End If
                                        End If
                                        If lparty_fdisper > 0 Then
                                            sp_rate = lparty_fdisper                                                        'lparty_fdisper chk for customer discount percent
                                        Else
                                            sp_rate = CDbl(Format(((Amt_Chk * cgstrate) / 100), "##########0.00"))
                                        End If
                                        If Amtdis1 > 0 Then
                                            sp_rate = sp_rate + Amtdis1
                                        End If

                                    Else
                                        If sTaxOnRate = 2 Then
                                            If sTaxOnFree = 0 Then
                                                cc1 = mrp * dqty                                                                         ' chking of M.R.P.
                                            Else
                                                If sq_net = True Then
                                                    cc1 = mrp * dqty
                                                Else
                                                    cc1 = mrp * (dqty + dfreeQty)
                                                End If
                                            End If
                                            sp_rate = 0
                                        Else
                                            If sTaxOnRate = 3 Then                                                                          '   for M.R.P. chk
                                                If sTaxOnFree = 0 Then
                                                    cc1 = (100 / (100 + Val(dtStr1.Rows(k)("percent")))) * mrp * dqty
                                                Else
                                                    If sq_net = True Then
                                                        cc1 = (100 / (100 + Val(dtStr1.Rows(k)("percent")))) * mrp * dqty
                                                    Else
                                                        cc1 = (100 / (100 + Val(dtStr1.Rows(k)("percent")))) * mrp * (dqty + dfreeQty)
                                                    End If
                                                End If
                                                sp_rate = 0
                                            End If
                                        End If
                                    End If
                                    If sCalOn = 2 Then                                                                                   'For Acubally
                                        cc1 = cc1
                                    Else
                                        cc1 = cc1 + addtaxamt                                                                            '  Add oth.amt.
                                    End If
                                    If sTaxLessPer <> 0 Then                                                                             ' if there is discount on amount
                                        cc1 = cc1 - (cc1 * sTaxLessPer / 100)
                                    End If
                                    If sScmAmt <> 0 Then                                                                                 'sScmAmt free qunty scheme
                                        cc1 = cc1 + sScmAmt * dqty
                                    End If
                                    If sBillDisPer > 0 Then                                                                              'sp_rate = discountamount
                                        sp_rate = sp_rate - (sp_rate * sBillDisPer) / 100
                                    End If
                                    TAXINQTY = 0.0#
                                    adscntchk = cc1
                                    ss = adscntchk                                                                       '  if it was not a sur charge
                                    ' Negative-percent components are skipped here too.
                                    If Val(dtStr1.Rows(k)("percent")) >= 0 Then
                                        If dtStr1.Rows(k)("taxsur") = 2 Then                                             '  if it was a sur. charge
                                            If sCalOn = 2 Then
                                                ss = cc2                                                            '  Only for Actually
                                            Else
                                                ss = mTotalTaxAmt
                                            End If
                                        End If
                                        If dtStr1.Rows(k).Item("afterbefore") = 1 Then
                                            If dtStr1.Rows(k).Item("taxsur") = 3 Then
                                                H_adiscnt = (mTotalTaxAmt - H_adiscnt) + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)     '  if after and in bracket [sur. charge]
                                                Accumulate_RS = Accumulate_RS + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                adscntchk = adscntchk - ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                            Else
                                                mTotalTaxAmt = (mTotalTaxAmt - H_adiscnt) + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)          '  if after but not in bracket [sur. charge]
                                                addtaxamt = addtaxamt + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                TAXINQTY = (ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100
                                                adscntchk = adscntchk + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                Tax_base_Amt = (ss - sp_rate)
                                            End If

                                        Else
                                            If dtStr1.Rows(k).Item("taxsur") = 3 Then
                                                H_adiscnt = (mTotalTaxAmt - H_adiscnt) + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)      '  if before and in bracket [sur. charge]
                                                Accumulate_RS = Accumulate_RS + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                adscntchk = adscntchk - ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                            Else
                                                mTotalTaxAmt = (mTotalTaxAmt - H_adiscnt) + (ss * dtStr1.Rows(k).Item("percent") / 100)                           '  if before but not in bracket [sur. charge]
                                                addtaxamt = addtaxamt + ss * dtStr1.Rows(k).Item("percent") / 100
                                                TAXINQTY = ss * dtStr1.Rows(k).Item("percent") / 100
                                                adscntchk = adscntchk + ss * dtStr1.Rows(k).Item("percent") / 100
                                                Tax_base_Amt = ss
                                            End If
                                        End If

                                        If cc2 = 0 Then
                                            cc2 = addtaxamt
                                        End If

                                        If dtStr1.Rows(k)("taxsur") = 1 Then
                                            ss = adscntchk
                                        Else
                                            If dtStr1.Rows(k)("taxsur") = 3 Then
                                                ss = adscntchk
                                            End If
                                        End If
                                        A_2 = 0
                                        A_2 = IIf(IsDBNull(dtStr1.Rows(k).Item("TAXINQTY")), 0, dtStr1.Rows(k).Item("TAXINQTY"))
                                        If A_2 > 0 Then
                                            TAXINQTY = 0
                                            TAXINQTY = dqty * dtStr1.Rows(k).Item("TAXINQTY")
                                        End If
                                        AAA5 = 0
                                        StrP = 1
                                        J61 = 0
                                        ' Ledger matching works as for sales lines. The difference
                                        ' is the sign of the tax postings below.
                                        For J61 = 0 To dtPartyBillDetail.Rows.Count - 1
                                            If dtStr1.Rows(k)("tx") = dtPartyBillDetail.Rows(J61)("pname") Then
                                                If (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 0 And dtStr1.Rows(k)("GSTTYPE").ToString <> "") Then
                                                    ' A return takes off the pack's and the run's IGST
                                                    ' the same rounded amount a sale would add: a return
                                                    ' taxed at 36.00 removes 36.00 from both.
                                                    G661T = G661T - Format(Val(TAXINQTY), "########0.00")
                                                    cIGST = cIGST - Format(Val(TAXINQTY), "########0.00")
                                                ElseIf (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 1) Then
                                                    ' SGST is reduced the same way.
                                                    G663T = G663T - Format(Val(TAXINQTY), "########0.00")
                                                    cSGST = cSGST - Format(Val(TAXINQTY), "########0.00")
                                                ElseIf (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 2) Then
                                                    ' CGST is reduced the same way.
                                                    G662T = G662T - Format(Val(TAXINQTY), "########0.00")
                                                    cCGST = cCGST - Format(Val(TAXINQTY), "########0.00")
                                                ElseIf Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 4 Or Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 3 Then
                                                    ' Cess is reduced the same way, for GSTTYPE 3 or 4.
                                                    G664T = G664T - Format(Val(TAXINQTY), "########0.00")
                                                    cCESS = cCESS - Format(Val(TAXINQTY), "########0.00")
                                                End If
                                                cgst_SalRate(StrP) = Val(cgst_SalRate(StrP)) + Format(Val(TAXINQTY), "########0.00")      '  for assigning tax amount
                                                If (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 0 And dtStr1.Rows(k)("GSTTYPE").ToString <> "") Then
                                                    Tax_base_Total = Tax_base_Total - 0
                                                Else
                                                    If Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 2 Then     'code for CGST====
                                                        ' The return's base comes off Tax_base_Total,
                                                        ' mirroring the way sales lines add it.
                                                        Tax_base_Total = Tax_base_Total - Val(Tax_base_Amt)
                                                    Else
                                                        If Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 4 Or Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 3 Then
                                                            Tax_base_Total = Tax_base_Total - 0
                                                        Else
                                                            Tax_base_Total = Tax_base_Total - Val(Tax_base_Amt)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            StrP = StrP + 1
                                        Next


                                    End If

                                Next

                            Else
                                If (Val(dtRetDetail.Rows(J).Item("quantity2")) And (dt_exptyp Or onl_bas Or oor_bas)) > 0 Then
                                    schAmt = schAmt - (dtRetDetail.Rows(J).Item("quantity2") * dtRetDetail.Rows(J).Item("rate1") - dtRetDetail.Rows(J).Item("discount2"))
                                End If
                            End If
                        Next
                    End If
                    ' Pack tax columns, as two-decimal strings: 6 SGST, 7 CGST, 8 IGST, 9 cess.
                    ' They are net of credit notes when lcr or lcrall is set.
                    dtPro(7) = Format((Val(G662T)), "########0.00")
                    dtPro(8) = Format((Val(G661T)), "########0.00")
                    dtPro(9) = Format((Val(G664T)), "########0.00")
                    dtPro(6) = Format((Val(G663T)), "########0.00")

                    ' A pack with quantity but no tax and no base shows schAmt as both value and
                    ' taxable value. Otherwise column 4 is column 5 plus all four taxes; taxable
                    ' 1000 with CGST 60 and SGST 60 gives 1120.
                    If Val(dtPro(3)) > 0 And Val(Val(Tax_base_Total) + Val(G662T) + Val(G661T) + Val(G663T) + Val(G664T)) = 0 Then
                        dtPro(4) = Format(Val(schAmt), "########0.00")
                        dtPro(5) = Format(Val(schAmt), "########0.00")
                        ' Grand totals add the rounded figures shown in the row, so the header
                        ' agrees with the sum of the pack rows.
                        Txval = Txval + Val(Format(Val(schAmt), "########0.00"))
                        Txblvalue = Txblvalue + Val(Format(Val(schAmt), "########0.00"))

                    Else
                        ' In this branch column 4 includes schAmt as well as the taxable total and
                        ' the four taxes. Taxable 1000, schAmt 200, CGST 60 and SGST 60 give 1320.
                        dtPro(4) = Format(Val(Tax_base_Total) + Val(schAmt) + Val(G662T) + Val(G661T) + Val(G663T) + Val(G664T), "########0.00")
                        ' Column 5 is the taxable total plus schAmt, 1200 in the same example.
                        dtPro(5) = Format(Val(Tax_base_Total) + Val(schAmt), "########0.00")
                        Txval = Txval + Val(Format(Val(Tax_base_Total) + Val(schAmt), "########0.00"))
                        Txblvalue = Txblvalue + Val(Format(Val(Tax_base_Total) + Val(schAmt) + Val(G662T) + Val(G661T) + Val(G663T) + Val(G664T), "########0.00"))

                    End If

                    ' Tax_base_Total, Val4 and schAmt are not cleared at the top of the pack loop.
                    ' They must be reset here before the next pack, or its figures would include
                    ' this one.
                    cc8 = cc8 + Tax_base_Total
                    Val3 = Val3 + Val4
                    Tax_base_Total = 0
                    Val4 = 0
                    schAmt = 0
                    ' The row joins dtMain only now, after every column has been set.
                    dtMain.Rows.Add(dtPro)
                    I = I + 1
                Else
                    ' A pack with no positive sales or transfer quantity still gets a row from its
                    ' credit notes alone when they are being netted.
                    If lcr = True Or lcrall = True Then
                        If lcrall = True Then
                            ' With lcrall, every credit note of the period for the pack is summed
                            ' into dtTrDetail, which is reused here for return sums.
                            dtTrDetail = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,sum(qtyrepl) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select credit.creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) ", asCon)
                        Else
                            If lcr = True Then
                                ' With lcr, the sums use the same registered and out-of-state
                                ' filter as the other lcr queries.
                                dtTrDetail = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,sum(qtyrepl) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompanyDetail.Rows(0).Item("STATECODE") & "',sale.gross >" & dc_unregsaleinvalval & ",party.bstno <> '')" & _
                                                            " and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) ",
                                                            asCon)

                            End If
                        End If
                        ' Return quantities are added onto sqty and its siblings, which the failed
                        ' test above left at 0 or below.
                        If Not IsDBNull(dtTrDetail.Rows(0).Item("ss").ToString) Then
                            sqty = sqty + CDbl(Val(dtTrDetail.Rows(0).Item("ss").ToString))
                        End If
                        If Not IsDBNull(dtTrDetail.Rows(0).Item("ssfree").ToString) Then
                            sfreeQty = sfreeQty + CDbl(Val(dtTrDetail.Rows(0).Item("ssfree").ToString))
                        End If
                        If Not IsDBNull(dtTrDetail.Rows(0).Item("ssrepl").ToString) Then
                            srepqty = srepqty + CDbl(Val(dtTrDetail.Rows(0).Item("ssrepl").ToString))
                        End If
                        If Not IsDBNull(dtTrDetail.Rows(0).Item("SSS").ToString) Then
                            samt = samt + CDbl(Val(dtTrDetail.Rows(0).Item("SSS").ToString))
                        End If
                        If Not IsDBNull(dtTrDetail.Rows(0).Item("sssdis").ToString) Then
                            Amtdis = Amtdis + CDbl(Val(dtTrDetail.Rows(0).Item("sssdis").ToString))
                        End If

                        If Not IsDBNull(dtTrDetail.Rows(0).Item("esssfree").ToString) Then
                            sfreeQty1 = sfreeQty1 + CDbl(Val(dtTrDetail.Rows(0).Item("esssfree").ToString))
                        End If
                        ' The credit-note quantities are added to whatever the sales sums gave, so
                        ' a pack with returns but no sales is reported with its returned quantity.
                        If sqty > 0 Or sfreeQty > 0 Or srepqty > 0 Then
                            ' The row is built as a sales row is, with name, unit and sums taken
                            ' from the credit notes.
                            dtPro = dtMain.NewRow
                            dtPro(0) = If(dtPurDetail.Rows(intK).Item("ProdPack").ToString = "Blank", "", dtPurDetail.Rows(intK).Item("ProdPack"))

                            ' Name and unit come from the credit notes here; only the first result
                            ' row is read.
                            strsql = "select last(pname) as ProductName,last([unit].unitname) as unitname " & _
                            "from  ((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product " & _
                                 "ON creditdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno " & _
                                 "where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
                                "and creditdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "

                            ' dtPurDetailT now holds the credit-note name and unit for this pack.
                            dtPurDetailT = pmsFillTable(strsql, asCon)
                            strsql = "SELECT  sum(creditdetail.amount) AS gross " & _
                                     "from (credit left join creditdetail on credit.creditno=creditdetail.creditno) " & _
                                     "where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' " & _
                                     "and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) " & _
                                      "and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

                            dtSaleDetailT = pmsFillTable(strsql, asCon)
                            If dtPurDetail.Rows(intK).Item("ProdPack").ToString = "Blank" Then
                                dtPro(1) = CStr(dtPurDetailT.Rows(0).Item("ProductName").ToString.Replace("*", "").Replace("(", "").Replace(")", "").Replace("/", ""))
                            Else
                                dtPro(1) = ""
                            End If
                            ' The unit goes through findstr, as for sales rows.
                            dtPro(2) = findstr(CStr(dtPurDetailT.Rows(0).Item("unitname").ToString))
                            ' Column 3 shows the combined sum above. With no sales, that is the
                            ' returned quantity, shown without a minus sign.
                            If sqty > 0 Then
                                'facing problem purchase Qty 0.01 & showing 0
                                If Not Int(sqty) - sqty = 0 Then
                                    sqty = CDbl(Val(sqty))
                                End If
                                dtPro(3) = CDbl(Val(sqty))
                                c3 = c3 + CDbl(Val(sqty))
                            Else
                                dtPro(3) = 0
                            End If
                            rowK = 0
                            rowJ = 0
                            colStart = 7
                            Udis = 0.0#
                            srate1 = 0.0#
                            If lcrall = True Then
                                ' Aliases here have no 2 suffix, and the loop below reads them by
                                ' these names.
                                strsql = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                                dtRetDetail = pmsFillTable(strsql, asCon)
                            Else
                                If lcr = True Then
                                    ' The lcr filter again matches the one used for the sums
                                    ' above.
                                    strsql = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompanyDetail.Rows(0).Item("STATECODE") & "',sale.gross >" & dc_unregsaleinvalval & ",party.bstno <> '')" & _
                           " and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & tp & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & asCol1 & " " & asCol14 & " " & asCol6 & "  or product.gstProdCategory is null )) "
                                    dtRetDetail = pmsFillTable(strsql, asCon)
                                End If
                            End If
                            colCur = colStart
                            jStep = 1
                            kStep = jStep
                            If lcr = True Or lcrall = True Then
                                schM_AMT = 0.0# : dtgrs = 0.0#
                                J = 0
                                ' The same tax walk as for credit notes above, subtracting from
                                ' the pack and grand totals.
                                For J = 0 To dtRetDetail.Rows.Count - 1
                                    Sdpercent = CDbl(dtRetDetail.Rows(J).Item("amount"))
                                    sp_rate = CDbl(dtRetDetail.Rows(J).Item("discount"))
                                    mTotalTaxAmt = 0.0#
                                    asNewPGst = CStr(dtRetDetail.Rows(J).Item("taxtype"))
                                    dqty = CDbl(dtRetDetail.Rows(J).Item("quantity"))
                                    dfreeQty = CDbl(dtRetDetail.Rows(J).Item("quantityfree"))
                                    ' rate1 seeds srate, and MR_GetSaleRate and the status rules
                                    ' may then replace it.
                                    srate = CDbl(dtRetDetail.Rows(J).Item("rate1"))
                                    cgstrate = CDbl(dtRetDetail.Rows(J).Item("discountper"))
                                    mrp = CDbl(dtRetDetail.Rows(J).Item("mrp"))
                                    Amtdis1 = CDbl(dtRetDetail.Rows(J).Item("disfornet") + dtRetDetail.Rows(J).Item("discountrs"))
                                    ' The plan is fetched for the credit line's taxtype with the
                                    ' same query used elsewhere.
                                    dtStr1 = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(asNewPGst)), "'", "''") & "' order by orderby", asCon)

                                    Dim gst As Double = 0.0#
                                    If Not IsDBNull(dtRetDetail.Rows(J).Item("orgrate")) Then
                                        gst = Val(dtRetDetail.Rows(J).Item("orgrate"))
                                    End If
                                    srate = MR_GetSaleRate(gst, CDbl(dtRetDetail.Rows(J).Item("rate")), dtStr1)
                                    ' Statuses F, B and E split the scheme as in the earlier
                                    ' credit loop. "5+1" with rate1 36 gives 5 × 36 / 6 = 30 per
                                    ' unit.
                                    If dtRetDetail.Rows(J).Item("status").ToString = "F" Or dtRetDetail.Rows(J).Item("status").ToString = "B" Or dtRetDetail.Rows(J).Item("status").ToString = "E" Then
                                        Dim sch As Object
                                        Dim is1 As Object
                                        Dim a1 As Object
                                        Dim b1 As Object
                                        Dim c1 As Object
                                        Dim schTot As Object

                                        sch = dtRetDetail.Rows(J).Item("scheme").ToString
                                        If sch = "" Then
                                            Amt_Ds = dtRetDetail.Rows(J).Item("rate1") * dtRetDetail.Rows(J).Item("quantity")
                                        Else
                                            is1 = InStr(sch, "+")
                                            If is1 = 0 Then is1 = Len(sch) + 1
                                            a1 = Len(LTrim(RTrim(sch)))
                                            b1 = Val(Mid(sch, 1, is1 - 1))
                                            c1 = Val(Mid(sch, is1 + 1, a1))
                                            schTot = b1 + c1
                                            Amt_Ds = 0
                                            If schTot > 0 Then
                                                Amt_Ds = ((b1 * dtRetDetail.Rows(J).Item("rate1")) / schTot) * dtRetDetail.Rows(J).Item("quantity")
                                            End If
                                        End If
                                        srate = Amt_Ds / dtRetDetail.Rows(J).Item("quantity")
                                    Else
                                        If dtRetDetail.Rows(J).Item("status").ToString = "P" Then
                                            ' Status P takes rate2 less rate1 as the rate, so 80 -
                                            ' 72 gives 8 per unit.
                                            srate = dtRetDetail.Rows(J).Item("rate2") - dtRetDetail.Rows(J).Item("rate1")
                                        End If
                                    End If
                                    Udis = 0.0#
                                    Tax_base_Amt = 0.0#
                                    d1 = 0.0#
                                    cc = 0.0#
                                    ss = 0.0#
                                    addtaxamt = 0.0#
                                    mTotalTaxAmt = 0.0#
                                    cc1 = 0.0#
                                    adscnt = 0.0#
                                    H_adiscnt = 0.0#
                                    k = 0
                                    Tax_base_Amt = 0.0#
                                    d1 = 0.0#
                                    cc = 0.0#
                                    ss = 0.0#
                                    addtaxamt = 0.0#
                                    cc2 = 0.0#
                                    mTotalTaxAmt = 0.0#
                                    cc1 = 0.0#
                                    adscnt = 0.0#
                                    adschk = 0.0#

                                    ' This is the same ordered component walk; only the posting
                                    ' signs differ.
                                    If dtStr1.Rows.Count > 0 Then
                                        For k = 0 To Val(dtStr1.Rows.Count - 1)
                                            u = 0.0#
                                            adscnt = adscnt + addtaxamt
                                            sTaxSur = CDbl(dtStr1.Rows(k).Item("taxsur"))
                                            fb = CDbl(dtStr1.Rows(k).Item("afterbefore"))
                                            sTaxOnRate = CDbl(dtStr1.Rows(k).Item("taxonrate"))
                                            sTaxOnFree = CDbl(dtStr1.Rows(k).Item("taxonfree"))
                                            sCalOn = CDbl(dtStr1.Rows(k).Item("calculateon"))
                                            sTaxLessPer = CDbl(dtStr1.Rows(k).Item("lessperonamt"))
                                            If sTaxOnRate = 1 Then
                                                If sTaxOnFree = 0 Then
                                                    cc1 = srate * dqty
                                                    Amt_Chk = srate * dqty
                                                Else
                                                    If sq_net = False Then
                                                        cc1 = srate * (dqty + dfreeQty)                                                        'freequantity
                                                        Amt_Chk = srate * (dqty + dfreeQty)
                                                    Else
                                                        cc1 = srate * dqty                                                                     ' if net fquantity is not checked
                                                        Amt_Chk = srate * dqty
                                                    End If
                                                End If
                                                If lparty_fdisper > 0 Then
                                                    sp_rate = lparty_fdisper                                                        'lparty_fdisper chk for customer discount percent
                                                Else
                                                    sp_rate = CDbl(Format(((Amt_Chk * cgstrate) / 100), "##########0.00"))
                                                End If
                                                If Amtdis1 > 0 Then
                                                    sp_rate = sp_rate + Amtdis1
                                                End If

                                            Else
                                                If sTaxOnRate = 2 Then
                                                    If sTaxOnFree = 0 Then
                                                        cc1 = mrp * dqty                                                                         ' chking of M.R.P.
                                                    Else
                                                        If sq_net = True Then
                                                            cc1 = mrp * dqty
                                                        Else
                                                            cc1 = mrp * (dqty + dfreeQty)
                                                        End If
                                                    End If
                                                    sp_rate = 0
                                                Else
                                                    If sTaxOnRate = 3 Then                                                                          '   for M.R.P. chk
                                                        If sTaxOnFree = 0 Then
                                                            cc1 = (100 / (100 + Val(dtStr1.Rows(k)("percent")))) * mrp * dqty
                                                        Else
                                                            If sq_net = True Then
                                                                cc1 = (100 / (100 + Val(dtStr1.Rows(k)("percent")))) * mrp * dqty
                                                            Else
                                                                cc1 = (100 / (100 + Val(dtStr1.Rows(k)("percent")))) * mrp * (dqty + dfreeQty)
                                                            End If
                                                        End If
                                                        sp_rate = 0
                                                    End If
                                                End If
                                            End If
                                            If sCalOn = 2 Then                                                                                   'For Acubally
                                                cc1 = cc1
                                            Else
                                                cc1 = cc1 + addtaxamt                                                                            '  Add oth.amt.
                                            End If
                                            If sTaxLessPer <> 0 Then                                                                             ' if there is discount on amount
                                                cc1 = cc1 - (cc1 * sTaxLessPer / 100)
                                            End If
                                            If sScmAmt <> 0 Then                                                                                 'sScmAmt free qunty scheme
                                                cc1 = cc1 + sScmAmt * dqty
                                            End If
                                            If sBillDisPer > 0 Then                                                                              'sp_rate = discountamount
                                                sp_rate = sp_rate - (sp_rate * sBillDisPer) / 100
                                            End If
                                            TAXINQTY = 0.0#
                                            adscntchk = cc1
                                            ss = adscntchk                                                                       '  if it was not a sur charge
                                            ' Negative-percent components post nothing here
                                            ' either.
                                            If Val(dtStr1.Rows(k)("percent")) >= 0 Then
                                                If dtStr1.Rows(k)("taxsur") = 2 Then                                             '  if it was a sur. charge
                                                    If sCalOn = 2 Then
                                                        ss = cc2                                                            '  Only for Actually
                                                    Else
                                                        ss = mTotalTaxAmt
                                                    End If
                                                End If
                                                If dtStr1.Rows(k).Item("afterbefore") = 1 Then
                                                    If dtStr1.Rows(k).Item("taxsur") = 3 Then
                                                        H_adiscnt = (mTotalTaxAmt - H_adiscnt) + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)     '  if after and in bracket [sur. charge]
                                                        Accumulate_RS = Accumulate_RS + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                        adscntchk = adscntchk - ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                    Else
                                                        mTotalTaxAmt = (mTotalTaxAmt - H_adiscnt) + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)          '  if after but not in bracket [sur. charge]
                                                        addtaxamt = addtaxamt + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                        TAXINQTY = (ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100
                                                        adscntchk = adscntchk + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                        Tax_base_Amt = (ss - sp_rate)
                                                    End If

                                                Else
                                                    If dtStr1.Rows(k).Item("taxsur") = 3 Then
                                                        H_adiscnt = (mTotalTaxAmt - H_adiscnt) + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)      '  if before and in bracket [sur. charge]
                                                        Accumulate_RS = Accumulate_RS + ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                        adscntchk = adscntchk - ((ss - sp_rate) * dtStr1.Rows(k).Item("percent") / 100)
                                                    Else
                                                        mTotalTaxAmt = (mTotalTaxAmt - H_adiscnt) + (ss * dtStr1.Rows(k).Item("percent") / 100)                           '  if before but not in bracket [sur. charge]
                                                        addtaxamt = addtaxamt + ss * dtStr1.Rows(k).Item("percent") / 100
                                                        TAXINQTY = ss * dtStr1.Rows(k).Item("percent") / 100
                                                        adscntchk = adscntchk + ss * dtStr1.Rows(k).Item("percent") / 100
                                                        Tax_base_Amt = ss
                                                    End If
                                                End If

                                                If cc2 = 0 Then
                                                    cc2 = addtaxamt
                                                End If

                                                If dtStr1.Rows(k)("taxsur") = 1 Then
                                                    ss = adscntchk
                                                Else
                                                    If dtStr1.Rows(k)("taxsur") = 3 Then
                                                        ss = adscntchk
                                                    End If
                                                End If
                                                A_2 = 0
                                                A_2 = IIf(IsDBNull(dtStr1.Rows(k).Item("TAXINQTY")), 0, dtStr1.Rows(k).Item("TAXINQTY"))
                                                If A_2 > 0 Then
                                                    TAXINQTY = 0
                                                    TAXINQTY = dqty * dtStr1.Rows(k).Item("TAXINQTY")
                                                End If
                                                AAA5 = 0
                                                StrP = 1
                                                J61 = 0
                                                For J61 = 0 To dtPartyBillDetail.Rows.Count - 1
                                                    If dtStr1.Rows(k)("tx") = dtPartyBillDetail.Rows(J61)("pname") Then
                                                        If (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 0 And dtStr1.Rows(k)("GSTTYPE").ToString <> "") Then
                                                            ' A credit-only pack starts from zero, so its taxes
                                                            ' come out negative. A return taxed at 18.00 IGST
                                                            ' leaves G661T at -18.00, and column 8 shows -18.00.
                                                            G661T = G661T - Format(Val(TAXINQTY), "########0.00")
                                                            cIGST = cIGST - Format(Val(TAXINQTY), "########0.00")
                                                        ElseIf (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 1) Then
                                                            ' SGST is reduced the same way.
                                                            G663T = G663T - Format(Val(TAXINQTY), "########0.00")
                                                            cSGST = cSGST - Format(Val(TAXINQTY), "########0.00")
                                                        ElseIf (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 2) Then
                                                            ' CGST is reduced the same way.
                                                            G662T = G662T - Format(Val(TAXINQTY), "########0.00")
                                                            cCGST = cCGST - Format(Val(TAXINQTY), "########0.00")
                                                        ElseIf Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 4 Or Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 3 Then
                                                            ' Cess is reduced the same way.
                                                            G664T = G664T - Format(Val(TAXINQTY), "########0.00")
                                                            cCESS = cCESS - Format(Val(TAXINQTY), "########0.00")
                                                        End If
                                                        cgst_SalRate(StrP) = Val(cgst_SalRate(StrP)) + Format(Val(TAXINQTY), "########0.00")      '  for assigning tax amount
                                                        If (Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 0 And dtStr1.Rows(k)("GSTTYPE").ToString <> "") Then
                                                            Tax_base_Total = Tax_base_Total - 0
                                                        Else
                                                            If Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 2 Then     'code for CGST====
                                                                ' The return's base is taken off Tax_base_Total, so
                                                                ' a credit-only pack's taxable total can fall below
                                                                ' zero.
                                                                Tax_base_Total = Tax_base_Total - Val(Tax_base_Amt)
                                                            Else
                                                                If Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 4 Or Val(dtStr1.Rows(k)("GSTTYPE").ToString) = 3 Then
                                                                    Tax_base_Total = Tax_base_Total - 0
                                                                Else
                                                                    Tax_base_Total = Tax_base_Total - Val(Tax_base_Amt)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                    StrP = StrP + 1
                                                Next


                                            End If

                                        Next

                                    Else
                                        ' Unlike the sales branch, a credit line without plan rows
                                        ' always takes quantity × rate1 less discount off schAmt,
                                        ' whatever the three type flags.
                                        If Val(dtRetDetail.Rows(J).Item("quantity")) > 0 Then
                                            schAmt = schAmt - (dtRetDetail.Rows(J).Item("quantity") * dtRetDetail.Rows(J).Item("rate1") - dtRetDetail.Rows(J).Item("discount"))
                                        End If
                                    End If
                                Next
                            End If
                            ' The pack tax columns are filled as for sales rows, and here they
                            ' hold the returned taxes with their signs reversed.
                            dtPro(7) = Format((Val(G662T)), "########0.00")
                            dtPro(8) = Format((Val(G661T)), "########0.00")
                            dtPro(9) = Format((Val(G664T)), "########0.00")
                            dtPro(6) = Format((Val(G663T)), "########0.00")
                            ' Column 5 and Txval take the taxable total here. The check below may
                            ' then overwrite column 5 with schAmt and add schAmt to Txval as well.
                            dtPro(5) = Format((Val(Tax_base_Total)), "########0.00")
                            Txval = Txval + Val(Format(Val(Tax_base_Total), "########0.00"))
                            ' The no-tax test is the same as in the sales branch: quantity above
                            ' 0, and the taxable total plus the four taxes summing to 0.
                            If Val(dtPro(3)) > 0 And Val(Val(Tax_base_Total) + Val(G662T) + Val(G661T) + Val(G663T) + Val(G664T)) = 0 Then
                                dtPro(4) = Format(Val(schAmt), "########0.00")
                                dtPro(5) = Format(Val(schAmt), "########0.00")
                                Txval = Txval + Val(Format(Val(schAmt), "########0.00"))
                                Txblvalue = Txblvalue + Val(Format(Val(schAmt), "########0.00"))

                            Else
                                ' In this branch column 4 is the taxable total plus the taxes,
                                ' without schAmt.
                                dtPro(4) = Format(Val(Tax_base_Total) + Val(G662T) + Val(G661T) + Val(G663T) + Val(G664T), "########0.00")
                                ' Txblvalue gains this row's value with tax, which lowers the run
                                ' total when the returned base and taxes are positive amounts.
                                Txblvalue = Txblvalue + Val(Format(Val(Tax_base_Total) + Val(G662T) + Val(G661T) + Val(G663T) + Val(G664T), "########0.00"))
                            End If
                            ' As in the sales branch, the pack totals are cleared before the next
                            ' pack.
                            cc8 = cc8 + Tax_base_Total
                            Val3 = Val3 + Val4
                            Tax_base_Total = 0
                            Val4 = 0
                            schAmt = 0
                            ' The credit-only row joins dtMain here.
                            dtMain.Rows.Add(dtPro)
                            I = I + 1

                        End If
                    End If

                End If


            Next
            ' Header row 1 receives the grand totals. Item 0 is the number of distinct values in
            ' column "Summary For HSN(12)", less 3. Packs shown with the same text count once, and
            ' all unnamed packs share the empty value.
            i1 = 0
            ' ToTable with True returns the distinct values of that one column across every row of
            ' dtMain. That includes any rows the table held before this call, such as the header
            ' rows.
            dtNonGstIN = dtMain.DefaultView.ToTable(True, "Summary For HSN(12)")
            i1 = dtNonGstIN.Rows.Count
            dtMain.Rows(1).Item(0) = i1 - 3
            ' The header uses the same column order as the pack rows: 4 value with tax, 5 taxable,
            ' 6 SGST, 7 CGST, 8 IGST, 9 cess.
            dtMain.Rows(1).Item(4) = Format(Txblvalue, "#######0.00")
            dtMain.Rows(1).Item(5) = Format(Txval, "#######0.00")
            dtMain.Rows(1).Item(6) = Format(cSGST, "#######0.00")
            dtMain.Rows(1).Item(7) = Format(cCGST, "#######0.00")
            dtMain.Rows(1).Item(8) = Format(cIGST, "#######0.00")
            dtMain.Rows(1).Item(9) = Format(cCESS, "#######0.00")
        End If
        ' Exit Sub keeps the success path from falling into the handler below.
        Exit Sub
DataFailed:
        ' The error text is shown and the routine ends. Pack rows appended before the failure stay
        ' in dtMain, and row 1 keeps whatever totals it held, because the header is written only
        ' at the very end.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
#End Region

End Module
