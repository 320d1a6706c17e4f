' Builds a GSTR-3B summary for one period and hands it to a preview. It first settles the report
' style, asking the user unless none of the three tax-account tables exist, and collects
' credit-note options from a selection dialog. An outward pass on the form runs before dsGSTR1's
' SaleTable is read, and an inward pass runs before dsGSTR2's PurchaseTable is read. Each return
' section is summed with DataTable.Compute and written twice: as a typed row in a display table,
' and as a pipe-joined string in one cell of the single dr_3B row. Tax paid comes from voucher
' debits read through the open connection, and the finished dtGstr3B and per-state 3.2 tables go
' to RG_Gstr3BPreview.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Partial Module mdlGSTR
    Public Sub GSTR3_GSTR3BReport_WorksCreditOptionAdded10022021(ByVal frm As Object, ByVal Rptname As String)
        ' With this handler, a failing statement is skipped and the next one runs. A missing
        ' table, column or form control below leaves its values at zero or unset instead of
        ' stopping the report.
        On Error Resume Next
        Dim cnMain As New OleDbConnection
        pmsOpenConnection(cnMain)
        ' DoEvents lets the form repaint, so the status text shows before the long queries start.
        frm.lblProcess.Text = "Prepairing GSTR-3B Report ..."
        Application.DoEvents()
        ' Both buttons are switched on here and set again at the end, where Rptname decides their
        ' final state.
        frm.btnCRReport.Enabled = True
        frm.btnSync.Enabled = True
        Dim Dt1 As New Date
        Dim Dt2 As New Date
        Dim TaxPayableIntegrated As Double, TaxPayableCentral As Double, TaxPayableState As Double, TaxPayableCess As Double

        Dim Integratedtax As Double
        Dim CentralTax As Double
        Dim StateTax As Double
        Dim CessTax As Double
        Dim vNewGstr11 As Integer = 1
        Dim TblFound As Boolean = False
        Dim chk1 As Integer = 0
        Dim chk2 As Integer = 0
        Dim chk3 As Integer = 0
        ' Billfromdate ends as the report style: 1 when all three tax-account tables are absent,
        ' otherwise whatever value the popup returns.
        Dim Billfromdate As Integer = 0
        ' Each table check sets its own flag, and the three flags are only combined afterwards.
        TblFound = MR_PMSCheckTable("Sale_TaxAc", cnMain.ConnectionString.ToString, True)
        If TblFound = False Then
            chk1 = 1
        End If
        TblFound = MR_PMSCheckTable("Tout_TaxAc", cnMain.ConnectionString.ToString, True)
        If TblFound = False Then
            chk2 = 1
        End If
        TblFound = MR_PMSCheckTable("Credit_TaxAc", cnMain.ConnectionString.ToString, True)
        If TblFound = False Then
            chk3 = 1
        End If

        ' The popup is skipped only when all three checks fail; if even one table exists, the user
        ' is asked.
        If chk1 = 1 And chk2 = 1 And chk3 = 1 Then Billfromdate = 1

        If Billfromdate <> 1 Then
            Billfromdate = AS_LoadPopUp_081011(AS_enmPopUpOption.OptionNew, "GST REPORT", "GST REPORT STYLE", "&Old GSTR-3B", "&New GSTR-3B", True, True, 1, True, 0)
        End If

        ' vNewGstr11 picks the pass pair used below. 1 calls the dorlelio routines; 2 calls the
        ' MR_ routines and also gets the date dialog. Any other value calls neither pass, and the
        ' tables already in dsGSTR1 and dsGSTR2 are read as they stand.
        vNewGstr11 = Billfromdate
        If Rptname = "All" Then frm.lblSheetName.Text = Rptname
        ' CreditOptionInInvetory is passed on to the outward and inward passes. In this routine,
        ' values 1 and 2 act the same: both net credit notes off the sales and debit notes off the
        ' purchases, while 0 leaves them in.
        Dim CreditOptionInInvetory As Integer = 0
        Dim ExcludeCreditGSTR1 As Boolean = False
        ' Only this path sets Dt1 and Dt2, which bound the voucher queries for tax paid in section
        ' 6.
        If vNewGstr11 = 2 Then
            Dim cDialog As Boolean = False
            Call Sk_CallDateDialog(cDialog)
            ' A True result from the dialog ends the routine before any table is built or shown.
            If cDialog = True Then
                Exit Sub
            End If

            ' The backslash in the format makes the slash a literal character rather than the
            ' culture's date separator, so the text is always year/month/day.
            P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
            P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
            Dt1 = cdt1
            Dt2 = cdt2

            JK_LoadCusparty("Less All UnRegister Credit/Debit From GSTR-3B", 1, "SELECT TYPE", "2000", "1", 2, cnMain, 1, "", "", "", 0, "", "", "", 0, Nothing, "|SL|By Rec Date,By Invdate", 1, "Select:", "1500", "1", 2, cnMain, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

            ' On this path the option starts at 1 and can only rise to 2, so credit and debit
            ' netting below always happens.
            CreditOptionInInvetory = 1
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                CreditOptionInInvetory = 2
            End If
            ' The exclusion flag comes from row 1 of the third grid here, but from row 1 of the
            ' second grid on the other path. It is passed only to the inward pass.
            If JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
                ExcludeCreditGSTR1 = True
            End If
        Else
            JK_LoadCusparty("Less Credit/Debit(On GST Criteria),Less Credit/Debit(All)", 1, "SELECT TYPE", "2000", "1", 2, cnMain, 0, "", "", "|SL|By Rec Date,By Invdate", 1, "Select:", "1500", "1", 2, cnMain, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' On this path the option stays 0 unless a row is ticked. If both rows are ticked, the
            ' row-1 test runs last, so the value ends as 2.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                CreditOptionInInvetory = 1
            End If
            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                CreditOptionInInvetory = 2
            End If
            If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                ExcludeCreditGSTR1 = True
            End If
        End If

        ' The outward pass runs before SaleTable is read below, so this call must stay ahead of
        ' the 3.1 sums.
        If vNewGstr11 = 1 Then
            Call frm.dorlelioGSTR3Out("ALL", 1, Nothing, CreditOptionInInvetory)
        Else
            If vNewGstr11 = 2 Then
                Call frm.MR_GSTR3BOut("ALL", 1, Nothing, CreditOptionInInvetory)
            End If
        End If
        ' After the first section, Dtb keeps pointing at SaleTable. The 3.2 loop and the section 4
        ' reverse-charge sums reuse it without checking for the table again.
        Dim Dtb As New DataTable
        Dim MainDt As New DataTable("dtGstr3B")
        Dim lDataSet As New DataSet
        ' dtGstr3B_3_2 holds one row per state and bucket for the 3.2 preview, with _TYPE set to
        ' a, b or c.
        Dim dtGstr3B_3_2 As New DataTable
        dtGstr3B_3_2.Columns.Add("_TYPE")
        dtGstr3B_3_2.Columns.Add("3-2A")
        dtGstr3B_3_2.Columns.Add("3-2B")
        dtGstr3B_3_2.Columns.Add("3-2C")
        ' dtGstr3B gets a single row, dr_3B, with one text column per return cell. 3.1 cells hold
        ' taxable|IGST|CGST|SGST|cess, 4 cells IGST|CGST|SGST|cess, 5 cells inter|intra, and 6.1
        ' cells payable|IGST|CGST|SGST|cess.
        Dim dtGstr3B As New DataTable
        dtGstr3B.Columns.Add("3-1A")
        dtGstr3B.Columns.Add("3-1B")
        dtGstr3B.Columns.Add("3-1C")
        dtGstr3B.Columns.Add("3-1D")
        dtGstr3B.Columns.Add("3-1E")
        dtGstr3B.Columns.Add("4-A1")
        dtGstr3B.Columns.Add("4-A2")
        dtGstr3B.Columns.Add("4-A3")
        dtGstr3B.Columns.Add("4-A4")
        dtGstr3B.Columns.Add("4-A5")
        dtGstr3B.Columns.Add("4-B1")
        dtGstr3B.Columns.Add("4-B2")
        dtGstr3B.Columns.Add("4-C")
        dtGstr3B.Columns.Add("4-D1")
        dtGstr3B.Columns.Add("4-D2")
        dtGstr3B.Columns.Add("5-A")
        dtGstr3B.Columns.Add("5-B")
        dtGstr3B.Columns.Add("6-1-A")
        dtGstr3B.Columns.Add("6-1-B")
        dtGstr3B.Columns.Add("6-1-C")
        dtGstr3B.Columns.Add("6-1-D")
        dtGstr3B.Columns.Add("6-2A")
        dtGstr3B.Columns.Add("6-2B")


        Dim dr_3B As DataRow
        dr_3B = dtGstr3B.NewRow

        ' MainDt is the typed display version of table 3.1, with one row for each line (a) to (e),
        ' added in that order.
        MainDt.Columns.Add("NatureofSupplies", Type.GetType("System.String"))
        MainDt.Columns.Add("TotalTaxableValue", Type.GetType("System.Double"))
        MainDt.Columns.Add("IntegratedTax", Type.GetType("System.Double"))
        MainDt.Columns.Add("CentralTax", Type.GetType("System.Double"))
        MainDt.Columns.Add("StateUTtax", Type.GetType("System.Double"))
        MainDt.Columns.Add("Cess", Type.GetType("System.Double"))

        Dim dTotal As Double = 0
        Dim dIntegrated As Double = 0
        Dim dCentral As Double = 0
        Dim dTax As Double = 0
        Dim dCess As Double = 0
        Integratedtax = 0
        CentralTax = 0
        StateTax = 0
        CessTax = 0
        ' The p-prefixed values hold credit-note sums from SaleTable and stay zero when netting is
        ' off.
        Dim pITC As Double = 0
        Dim pCITC As Double = 0
        Dim pMITC As Double = 0
        Dim pCMITC As Double = 0
        Dim pSITC As Double = 0
        Dim pSMITC As Double = 0

        ' Every 3.1 section repeats this guard, so without SaleTable each line gets a zero row and
        ' a zero cell.
        If dsGSTR1.Tables.Contains("SaleTable") = True Then
            Dtb = dsGSTR1.Tables("SaleTable")
            ' Compute returns DBNull when no row matches. ToString turns that into an empty string
            ' and Val reads it as 0, so an empty period gives zeros rather than an error.
            dIntegrated = Val(Dtb.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            dCentral = Val(Dtb.Compute("sum(centralTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)

            Integratedtax = Val(Dtb.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            CentralTax = Val(Dtb.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            StateTax = Val(Dtb.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            CessTax = Val(Dtb.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            ' Values 1 and 2 behave alike here; 0 keeps credit notes out of the totals.
            If CreditOptionInInvetory = 1 Or CreditOptionInInvetory = 2 Then

                pITC = Val(Dtb.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                pCITC = Val(Dtb.Compute("sum(centralTaxOnAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                pMITC = Val(Dtb.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                pCMITC = Val(Dtb.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                pSMITC = Val(Dtb.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                pSITC = Val(Dtb.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)

                ' Credit-note tax is subtracted column by column. Example: IGST 900 on sales and
                ' 150 on credit notes leave 750.
                Integratedtax = Integratedtax - pMITC
                CentralTax = CentralTax - pCMITC
                StateTax = StateTax - pSMITC
                CessTax = CessTax - pSITC

            End If

            ' The taxable value adds only the IGST base and the CGST base, never the SGST base.
            ' Example: an interstate sale with a 1000 IGST base, an intrastate sale with a 500
            ' CGST base and a credit note with a 200 IGST base give 1000 + 500 - 200 = 1300.
            dTax = dIntegrated + dCentral
            dTax = dTax - (pITC + pCITC)
            ' The net 3.1(a) tax seeds the payable totals shown in section 6. Reverse-charge tax
            ' from 3.1(d) is added to them later.
            TaxPayableIntegrated = Integratedtax
            TaxPayableCentral = CentralTax
            TaxPayableState = StateTax
            TaxPayableCess = CessTax
        End If

        ' Math.Round uses round-half-to-even by default, so a value stored exactly as 2.125
        ' becomes 2.12, not 2.13.
        MainDt.Rows.Add("(a)Outward taxable supplies (other than zero rated, nil rated and exempted)", System.Math.Round(dTax, 2), System.Math.Round(Integratedtax, 2), System.Math.Round(CentralTax, 2), System.Math.Round(StateTax, 2), System.Math.Round(CessTax, 2))

        ' Doubles are joined to text with the current culture's formatting, so the pipe string
        ' carries that culture's decimal separator.
        Dim Sa1 As String = Math.Round(dTax, 2) & "|" & Math.Round(Integratedtax, 2) & "|" & Math.Round(CentralTax, 2) & "|" & Math.Round(StateTax, 2) & "|" & Math.Round(CessTax, 2)
        dr_3B("3-1A") = Sa1

        dTotal = 0
        dIntegrated = 0
        dCentral = 0
        dTax = 0
        dCess = 0
        Integratedtax = 0
        CentralTax = 0
        StateTax = 0
        CessTax = 0
        If dsGSTR1.Tables.Contains("SaleTable") = True Then
            Dtb = dsGSTR1.Tables("SaleTable")

            ' Zero-rated sales are those with all three tax percents at 0. dIntegrated and
            ' dCentral are still zero here, so dTax equals the net amount of those sales.
            dTotal = Val(Dtb.Compute("sum(NetAmount)", "productcategory in(1,0) and IntegratedTaxPercent =0 and CentralTaxPercent =0 and stateTaxPercent =0 and DocumentType='SALE'").ToString)
            Integratedtax = Val(Dtb.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and IntegratedTaxPercent =0 and DocumentType='SALE'").ToString)
            CentralTax = Val(Dtb.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and CentralTaxPercent =0 and DocumentType='SALE'").ToString)
            StateTax = Val(Dtb.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and stateTaxPercent =0 and DocumentType='SALE'").ToString)
            CessTax = Val(Dtb.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and cessTaxPercent =0 and DocumentType='SALE'").ToString)

            dTax = dTotal + dIntegrated + dCentral
        End If
        MainDt.Rows.Add("(b)Outward taxable supplies (zero rated)", System.Math.Round(dTax, 2), System.Math.Round(Integratedtax, 2), System.Math.Round(CentralTax, 2), System.Math.Round(StateTax, 2), System.Math.Round(CessTax, 2))

        ' The export cell for 3.1(b) is fixed at zeros, whatever the display row above holds.
        Dim Sa2 As String = "0|0|0|0|0"
        dr_3B("3-1B") = Sa2

        dTotal = 0
        dIntegrated = 0
        dCentral = 0
        dTax = 0
        dCess = 0
        Integratedtax = 0
        CentralTax = 0
        StateTax = 0
        CessTax = 0
        If dsGSTR1.Tables.Contains("SaleTable") = True Then
            Dtb = dsGSTR1.Tables("SaleTable")

            ' Nil-rated and exempt sales are productcategory 2 and 3. Only their net amount is
            ' summed, and every tax column stays 0.
            dTotal = Val(Dtb.Compute("sum(NetAmount)", "productcategory in(2,3) and DocumentType='SALE'").ToString)
            dTax = dTotal + dIntegrated + dCentral
        End If
        MainDt.Rows.Add("(c)Other Outward supplies (Nil rated,exempted)", System.Math.Round(dTax, 2), System.Math.Round(Integratedtax, 2), System.Math.Round(CentralTax, 2), System.Math.Round(StateTax, 2), System.Math.Round(CessTax, 2))

        Dim Sa3 As String = Math.Round(dTax, 2) & "|" & Math.Round(Integratedtax, 2) & "|" & Math.Round(CentralTax, 2) & "|" & Math.Round(StateTax, 2) & "|" & Math.Round(CessTax, 2)
        dr_3B("3-1C") = Sa3

        dTotal = 0
        dIntegrated = 0
        dCentral = 0
        dTax = 0
        dCess = 0
        Integratedtax = 0
        CentralTax = 0
        StateTax = 0
        CessTax = 0
        If dsGSTR1.Tables.Contains("SaleTable") = True Then
            Dtb = dsGSTR1.Tables("SaleTable")

            ' Reverse-charge inward rows are read from SaleTable as DocumentType PURREVERCE, with
            ' no productcategory filter.
            dIntegrated = Val(Dtb.Compute("sum(IntegratedTaxOnAmount)", "DocumentType='PURREVERCE'").ToString)
            dCentral = Val(Dtb.Compute("sum(centralTaxOnAmount)", "DocumentType='PURREVERCE'").ToString)

            Integratedtax = Val(Dtb.Compute("sum(IntegratedTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            CentralTax = Val(Dtb.Compute("sum(centralTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            StateTax = Val(Dtb.Compute("sum(stateTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            CessTax = Val(Dtb.Compute("sum(cessTaxAmount)", "DocumentType='PURREVERCE'").ToString)

            dTax = dTotal + dIntegrated + dCentral
            ' Reverse-charge tax is added to the payable totals, so section 6 payable is outward
            ' net tax plus this. Example: 900 IGST from 3.1(a) plus 100 here gives 1000.
            TaxPayableIntegrated = TaxPayableIntegrated + Integratedtax
            TaxPayableCentral = TaxPayableCentral + CentralTax
            TaxPayableState = TaxPayableState + StateTax
            TaxPayableCess = TaxPayableCess + CessTax
        End If
        MainDt.Rows.Add("(d)Inward supplies (liable to reverse charge)", System.Math.Round(dTax, 2), System.Math.Round(Integratedtax, 2), System.Math.Round(CentralTax, 2), System.Math.Round(StateTax, 2), System.Math.Round(CessTax, 2))

        Dim Sa4 As String = Math.Round(dTax, 2) & "|" & Math.Round(Integratedtax, 2) & "|" & Math.Round(CentralTax, 2) & "|" & Math.Round(StateTax, 2) & "|" & Math.Round(CessTax, 2)
        dr_3B("3-1D") = Sa4

        dTotal = 0
        dIntegrated = 0
        dCentral = 0
        dTax = 0
        dCess = 0
        Integratedtax = 0
        CentralTax = 0
        StateTax = 0
        CessTax = 0
        If dsGSTR1.Tables.Contains("SaleTable") = True Then
            Dtb = dsGSTR1.Tables("SaleTable")
            ' Non-GST supplies are productcategory 4 with no DocumentType filter, so every
            ' document type in SaleTable with that category counts.
            dTotal = Val(Dtb.Compute("sum(NetAmount)", "productcategory=4").ToString)
            dTax = dTotal + dIntegrated + dCentral
        End If
        MainDt.Rows.Add("(e)Non-GST outward supplies", System.Math.Round(dTax, 2), System.Math.Round(Integratedtax, 2), System.Math.Round(CentralTax, 2), System.Math.Round(StateTax, 2), System.Math.Round(CessTax, 2))

        Dim Sa5 As String = Math.Round(dTax, 2) & "|" & Math.Round(Integratedtax, 2) & "|" & Math.Round(CentralTax, 2) & "|" & Math.Round(StateTax, 2) & "|" & Math.Round(CessTax, 2)
        dr_3B("3-1E") = Sa5

        lDataSet.Tables.Add(MainDt)
        Dim dtGstr3B3_2 As New DataTable("dtGSTR3B3_2")
        dtGstr3B3_2.Columns.Add("[3.2]", GetType(String))
        dtGstr3B3_2.Columns.Add("placeofsupply", GetType(String))
        dtGstr3B3_2.Columns.Add("TotalTaxableValue", GetType(Double))
        dtGstr3B3_2.Columns.Add("AmountOfIntegratedTax", GetType(Double))
        Dim PartyState As String = ""

        Dim Dt As New DataTable
        ' Dt holds each distinct statecode and StateName pair from SaleTable, so the loop runs
        ' once per pair. A code stored under two different names is visited twice.
        Dim dtView As DataView = New DataView(Dtb)
        Dim searchExpression As String = ""
        ' PartyState is the company's own state code, read from the first row of the company
        ' table. The 3.2 loop skips that state, and section 5 splits purchases by it.
        PartyState = dsGSTR1.Tables("company").Rows(0)("statecode")
        Dt = dtView.ToTable(True, "statecode", "StateName")
        Dim UnregisteredFound As Boolean, CompositionFound As Boolean, UINHolderFound As Boolean
        ' All running values are reset at the top of each pass, so one state's sums never carry
        ' into the next.
        For Each seDt As DataRow In Dt.Rows
            dTotal = 0
            dIntegrated = 0
            dCentral = 0
            dTax = 0
            dCess = 0
            Integratedtax = 0
            CentralTax = 0
            StateTax = 0
            CessTax = 0

            If IsDBNull(seDt("statecode")) Then Continue For
            If Val(seDt("statecode").ToString) = 0 Then Continue For

            ' This test compares numbers, so '07' and '7' both count as state 7. With PartyState
            ' '27', a row coded '27' or '027' is skipped and '07' is kept.
            If Val(seDt("statecode").ToString) = CDbl(PartyState) Or seDt("statecode").ToString = "" Then Continue For
            ' Each state gets three buckets, all built from IGST on taxable sales. A blank or Null
            ' GSTIN goes to a (unregistered). Partytaxnature 1 with a GSTIN goes to b (composition).
            ' Partytaxnature 4 goes to c (UIN holder) whatever the GSTIN, so a row with
            ' partytaxnature 4 and a blank GSTIN counts in both a and c. A bucket is written only
            ' when its IGST is above zero.
            dTotal = Val(Dtb.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & seDt("statecode") & "' and ISNULL(GSTIN,'')=''").ToString)
            ' The filter compares statecode as quoted text, so it matches the exact stored code of
            ' this pass rather than the numeric value tested above.
            Integratedtax = Val(Dtb.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & seDt("statecode") & "' and ISNULL(GSTIN,'')=''").ToString)
            Dim dTotal1 As Double = Val(Dtb.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & seDt("statecode") & "' and partytaxnature =1 and GSTIN <> ''").ToString)
            Dim Integratedtax1 As Double = Val(Dtb.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & seDt("statecode") & "' and  partytaxnature =1 and GSTIN <> ''").ToString)
            Dim dTotal2 As Double = Val(Dtb.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE' and partytaxnature =4 and  statecode='" & seDt("statecode") & "'").ToString)
            Dim Integratedtax2 As Double = Val(Dtb.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE' and partytaxnature =4 and statecode='" & seDt("statecode") & "'").ToString)

            If Integratedtax > 0 Then
                dtGstr3B3_2.Rows.Add("Supplies made to unregistered Persons", seDt("statecode"), dTotal, Integratedtax)
                Dim dr3_2 As DataRow = dtGstr3B_3_2.NewRow
                dr3_2("_TYPE") = "a"
                dr3_2("3-2A") = seDt("statename") & " " & seDt("statecode")
                dr3_2("3-2B") = dTotal
                dr3_2("3-2C") = Integratedtax
                dtGstr3B_3_2.Rows.Add(dr3_2)
                ' The found flags start as False by default and are set once a bucket gets at
                ' least one state row.
                UnregisteredFound = True
            Else

            End If

            ' Each bucket is tested on its own IGST sum, so one state can add rows to any mix of
            ' a, b and c.
            If Integratedtax1 > 0 Then
                dtGstr3B3_2.Rows.Add("Supplies made to Composition Taxable Persons", seDt("statecode"), dTotal1, Integratedtax1)
                Dim dr3_2 As DataRow = dtGstr3B_3_2.NewRow
                dr3_2("_TYPE") = "b"
                dr3_2("3-2A") = seDt("statename") & " " & seDt("statecode")
                dr3_2("3-2B") = dTotal1
                dr3_2("3-2C") = Integratedtax1
                dtGstr3B_3_2.Rows.Add(dr3_2)
                CompositionFound = True
            Else

            End If


            If Integratedtax2 > 0 Then
                dtGstr3B3_2.Rows.Add("Supplies made to UIN holder", seDt("statecode"), dTotal2, Integratedtax2)
                Dim dr3_2 As DataRow = dtGstr3B_3_2.NewRow
                dr3_2("_TYPE") = "c"
                dr3_2("3-2A") = seDt("statename") & " " & seDt("statecode")
                dr3_2("3-2B") = dTotal2
                dr3_2("3-2C") = Integratedtax2
                dtGstr3B_3_2.Rows.Add(dr3_2)
                UINHolderFound = True
            Else

            End If

        Next

        ' A bucket with no state rows gets one blank row with zero amounts, so the preview always
        ' receives at least one a, one b and one c row.
        If Not UnregisteredFound Then
            Dim dr3_2 As DataRow = dtGstr3B_3_2.NewRow
            dr3_2("_TYPE") = "a"
            dr3_2("3-2A") = ""
            dr3_2("3-2B") = 0
            dr3_2("3-2C") = 0
            dtGstr3B_3_2.Rows.Add(dr3_2)
        End If

        If Not CompositionFound Then
            Dim dr3_2 As DataRow = dtGstr3B_3_2.NewRow
            dr3_2("_TYPE") = "b"
            dr3_2("3-2A") = ""
            dr3_2("3-2B") = 0
            dr3_2("3-2C") = 0
            dtGstr3B_3_2.Rows.Add(dr3_2)
        End If

        If Not UINHolderFound Then
            Dim dr3_2 As DataRow = dtGstr3B_3_2.NewRow
            dr3_2("_TYPE") = "c"
            dr3_2("3-2A") = ""
            dr3_2("3-2B") = 0
            dr3_2("3-2C") = 0
            dtGstr3B_3_2.Rows.Add(dr3_2)
        End If

        lDataSet.Tables.Add(dtGstr3B3_2)
        ' The section 4 display table has four tax columns and no taxable-value column, matching
        ' the four-field 4 cells.
        Dim dtGstr3B_4 As New DataTable("dtGSTR3B_4")
        dtGstr3B_4.Columns.Add("Details", GetType(String))
        dtGstr3B_4.Columns.Add("IntegratedTax", GetType(Double))
        dtGstr3B_4.Columns.Add("CentralTax", GetType(Double))
        dtGstr3B_4.Columns.Add("StateTax", GetType(Double))
        dtGstr3B_4.Columns.Add("Cess", GetType(Double))

        ' 4(A)(1) and 4(A)(2) are exported as zeros and get no display row.
        Dim Sa6 As String = "0|0|0|0"
        dr_3B("4-A1") = Sa6

        Dim Sa7 As String = "0|0|0|0"
        dr_3B("4-A2") = Sa7

        dTotal = 0
        dIntegrated = 0
        dCentral = 0
        dTax = 0
        dCess = 0
        Integratedtax = 0
        CentralTax = 0
        StateTax = 0
        CessTax = 0
        ' These sums come from Dtb (SaleTable) outside any Tables.Contains guard, and rows whose
        ' ITC equals 2 are left out.
        dIntegrated = Val(Dtb.Compute("sum(IntegratedTaxOnAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        dCentral = Val(Dtb.Compute("sum(centralTaxOnAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        Integratedtax = Val(Dtb.Compute("sum(IntegratedTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        CentralTax = Val(Dtb.Compute("sum(centralTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        StateTax = Val(Dtb.Compute("sum(stateTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        CessTax = Val(Dtb.Compute("sum(cessTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        dTotal = dTotal + dIntegrated + dCentral

        dtGstr3B_4.Rows.Add("(3)Inward supplies liable to reverse charge (Other than 1 & 2 above)", System.Math.Round(Integratedtax, 2), System.Math.Round(CentralTax, 2), System.Math.Round(StateTax, 2), System.Math.Round(CessTax, 2))

        ' This cell carries the same rounded values as the display row just added.
        Dim Sa8 As String = Math.Round(Integratedtax, 2) & "|" & Math.Round(CentralTax, 2) & "|" & Math.Round(StateTax, 2) & "|" & Math.Round(CessTax, 2)
        dr_3B("4-A3") = Sa8

        dTotal = 0
        dIntegrated = 0
        dCentral = 0
        dTax = 0
        dCess = 0
        Integratedtax = 0
        CentralTax = 0
        StateTax = 0
        CessTax = 0
        ' The ISD display row sums reverse-charge rows with ProductType 'S', while its export cell
        ' 4-A4 below stays at zeros.
        dIntegrated = Val(Dtb.Compute("sum(IntegratedTaxOnAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        dCentral = Val(Dtb.Compute("sum(centralTaxOnAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        Integratedtax = Val(Dtb.Compute("sum(IntegratedTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        CentralTax = Val(Dtb.Compute("sum(centralTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        StateTax = Val(Dtb.Compute("sum(stateTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        CessTax = Val(Dtb.Compute("sum(cessTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        dTotal = dTotal + dIntegrated + dCentral

        dtGstr3B_4.Rows.Add("(4)Inward supplies from ISD", System.Math.Round(Integratedtax, 2), System.Math.Round(CentralTax, 2), System.Math.Round(StateTax, 2), System.Math.Round(CessTax, 2))

        Dim Sa9 As String = "0|0|0|0"

        dr_3B("4-A4") = Sa9

        ' Sa10 starts as a zero placeholder; 4-A5 is written again once the purchase sums are
        ' known.
        Dim Sa10 As String = "0|0|0|0"

        dr_3B("4-A5") = Sa10

        Dim Sa11 As String = "0|0|0|0"
        dr_3B("4-B1") = Sa11
        Dim Sa12 As String = "0|0|0|0"
        dr_3B("4-B2") = Sa12
        Dim Sa13 As String = "0|0|0|0"
        dr_3B("4-C") = Sa13
        Dim Sa14 As String = "0|0|0|0"
        dr_3B("4-D1") = Sa14
        Dim Sa15 As String = "0|0|0|0"
        dr_3B("4-D2") = Sa15
        ' The inward pass must run before PurchaseTable is read from dsGSTR2 just below.
        ' ExcludeCreditGSTR1 reaches only this pass.
        If vNewGstr11 = 1 Then
            Call frm.dorlelioGSTR3In("INVOICES+DEBIT", 1, Nothing, ExcludeCreditGSTR1)
        Else
            If vNewGstr11 = 2 Then
                Call frm.MR_GSTR3BIn("INVOICES+DEBIT", 1, Nothing, ExcludeCreditGSTR1, CreditOptionInInvetory)
            End If
        End If
        Dim dtGstr3B_5 As New DataTable("dtGSTR3B_5")
        Dim DtTemp As New DataTable
        DtTemp = dsGSTR2.Tables("PurchaseTable")

        dTotal = 0
        dIntegrated = 0
        dCentral = 0
        dTax = 0
        dCess = 0
        Integratedtax = 0
        CentralTax = 0
        StateTax = 0
        CessTax = 0
        ' Taxable purchases are document types PUR and vchinv in categories 0 and 1, leaving out
        ' rows whose ITC equals 2.
        dIntegrated = Val(DtTemp.Compute("sum(IntegratedTaxOnAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        dCentral = Val(DtTemp.Compute("sum(centralTaxOnAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        Integratedtax = Val(DtTemp.Compute("sum(IntegratedTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        CentralTax = Val(DtTemp.Compute("sum(centralTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        StateTax = Val(DtTemp.Compute("sum(stateTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        CessTax = Val(DtTemp.Compute("sum(cessTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)

        ' The debit variable names don't follow their columns. pDebitCITC holds IGST, dDebitCITC
        ' CGST, dDebitITC SGST and pDebitITC cess, while dDebitTotal and dDebitCentral hold the
        ' IGST and CGST bases.
        Dim dDebitTotal As Double = 0
        Dim dDebitCentral As Double = 0
        Dim dDebitITC As Double = 0
        Dim dDebitCITC As Double = 0
        Dim pDebitITC As Double = 0
        Dim pDebitCITC As Double = 0
        If CreditOptionInInvetory = 1 Or CreditOptionInInvetory = 2 Then
            ' Debit notes are summed without the ITC<>2 filter used for the invoices above.
            ' Example: 500 IGST on invoices and 50 on debit notes leave 450 in 4(A)(5).
            dDebitTotal = Val(DtTemp.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            dDebitCentral = Val(DtTemp.Compute("sum(centralTaxOnAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)

            pDebitCITC = Val(DtTemp.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            dDebitCITC = Val(DtTemp.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            dDebitITC = Val(DtTemp.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            pDebitITC = Val(DtTemp.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)

            Integratedtax = Integratedtax - pDebitCITC
            CentralTax = CentralTax - dDebitCITC
            StateTax = StateTax - dDebitITC
            CessTax = CessTax - pDebitITC

        End If
        dTax = dIntegrated + dCentral
        dTax = dTax - (dDebitTotal + dDebitCentral)


        dtGstr3B_4.Rows.Add("(5)All other ITC", System.Math.Round(Integratedtax, 2), System.Math.Round(CentralTax, 2), System.Math.Round(StateTax, 2), System.Math.Round(CessTax, 2))

        lDataSet.Tables.Add(dtGstr3B_4)

        ' 4-A5 is overwritten here with the netted values, replacing the zero placeholder set
        ' earlier.
        Sa10 = Math.Round(Integratedtax, 2) & "|" & Math.Round(CentralTax, 2) & "|" & Math.Round(StateTax, 2) & "|" & Math.Round(CessTax, 2)
        dr_3B("4-A5") = Sa10

        dTotal = 0
        dIntegrated = 0
        dCentral = 0
        dTax = 0
        dCess = 0
        Integratedtax = 0
        CentralTax = 0
        StateTax = 0
        CessTax = 0
        'GST table insert
        dtGstr3B_5.Columns.Add("NatureOfSupplies", GetType(String))
        ' Section 5 rows carry inter-state and intra-state amounts only, with no tax columns.
        dtGstr3B_5.Columns.Add("InterStateSupplies", GetType(Double))
        dtGstr3B_5.Columns.Add("IntraStateSupplies", GetType(Double))

        ' With no purchase rows, section 5 gets no rows, and cells 5-A and 5-B stay unset.
        If DtTemp.Rows.Count > 0 Then
            ' Inter and intra are split by a text comparison with PartyState, not the numeric test
            ' of the 3.2 loop, so '07' and '7' count as different states here.
            Dim dExemptInter As Double = Val(DtTemp.Compute("sum(NetAmount)", "DocumentType='PUR' and statecode <> '" & PartyState & "' and partytaxnature =1 ").ToString)
            Dim dExemptIntra As Double = Val(DtTemp.Compute("sum(NetAmount)", "DocumentType='PUR' and statecode = '" & PartyState & "' and partytaxnature =1").ToString)

            ' A PUR row from a partytaxnature 1 party in category 2 or 3 matches both filters, so
            ' it is added to these sums twice.
            dExemptInter = dExemptInter + Val(DtTemp.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory in(3,2) and statecode <> '" & PartyState & "' ").ToString)
            dExemptIntra = dExemptIntra + Val(DtTemp.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory in(3,2) and statecode = '" & PartyState & "' ").ToString)

            StateTax = 0
            CentralTax = 0
            ' Non-GST purchases are category 4, split between the company's state and other states
            ' in the same way.
            Dim dngst As Double = Val(DtTemp.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory=4 and statecode <> '" & PartyState & "'").ToString)
            Dim dngstintra As Double = Val(DtTemp.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory=4 and statecode = '" & PartyState & "'").ToString)
            dtGstr3B_5.Rows.Add("From a supplier under composition scheme,Exempt, and Nil rated supply", Math.Round(dExemptInter, 2), Math.Round(dExemptIntra, 2))
            dtGstr3B_5.Rows.Add("Non GST supply", System.Math.Round(dngst, 2), System.Math.Round(dngstintra, 2))
            Dim Sa18 As String = Math.Round(dExemptInter, 2) & "|" & Math.Round(dExemptIntra, 2)

            Dim Sa19 As String = Math.Round(dngst, 2) & "|" & Math.Round(dngstintra, 2)
            dr_3B("5-A") = Sa18
            dr_3B("5-B") = Sa19
        End If
        lDataSet.Tables.Add(dtGstr3B_5)

        Dim dtGstr3B_6 As New DataTable
        Dim DtTemp3 As New DataTable
        dtGstr3B_6.Columns.Add("Description", GetType(String))
        dtGstr3B_6.Columns.Add("TaxPayable", GetType(Double))
        dtGstr3B_6.Columns.Add("IntegratedTax", GetType(Double))
        dtGstr3B_6.Columns.Add("CentralTax", GetType(Double))
        dtGstr3B_6.Columns.Add("StateTax", GetType(Double))
        dtGstr3B_6.Columns.Add("Cess", GetType(Double))

        ' Every section 6 block fills this same row, writing its own description and amounts.
        Dim dr_3B_1 As DataRow = dtGstr3B_6.NewRow
        ' Tax paid is the sum of debits to accounts whose taxplanstructure gsttype is 1, which the
        ' query labels IGST. Below, 2 is read as CGST, 0 as SGST and 4 as cess. The dates go
        ' inside # marks as month/day/year, with the slashes escaped. A
        ' SUM with no matching rows still returns one row holding null, which Val turns into 0.
        DtTemp3 = pmsFillTable("select sum(dramount) as IGSTAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=1) and acctype='Dr' and voucherdetail.mdate between #" & Format(Dt1, "MM\/dd\/yyyy") & "# and #" & Format(Dt2, "MM\/dd\/yyyy") & "#", cnMain)
        ' Each block pairs a payable total with the debit sum in its own column. The payable
        ' figure is joined unrounded, unlike the 3.1 cells, so 1234.5678 is written as it stands.
        If DtTemp3.Rows.Count > 0 Then
            dr_3B_1("Description") = "Integrated Tax"
            dr_3B_1("TaxPayable") = TaxPayableIntegrated
            dr_3B_1("IntegratedTax") = Val(DtTemp3.Rows(0)("IGSTAMT").ToString)
            dr_3B_1("CentralTax") = 0
            dr_3B_1("StateTax") = 0
            dr_3B_1("Cess") = 0
            Dim Sa21 As String = TaxPayableIntegrated & "|" & Val(DtTemp3.Rows(0)("IGSTAMT").ToString) & "|" & 0 & "|" & 0 & "|" & 0
            dr_3B("6-1-A") = Sa21
        Else
            dr_3B_1("Description") = "Integrated Tax"
            dr_3B_1("TaxPayable") = TaxPayableIntegrated
            dr_3B_1("IntegratedTax") = 0
            dr_3B_1("CentralTax") = 0
            dr_3B_1("StateTax") = 0
            dr_3B_1("Cess") = 0
            Dim Sa21 As String = TaxPayableIntegrated & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
            dr_3B("6-1-A") = Sa21
        End If

        ' The CGST paid sum lands in the third field of 6-1-B, keeping the
        ' payable|IGST|CGST|SGST|cess order.
        DtTemp3 = pmsFillTable("select sum(dramount) as CGSTAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=2) and acctype='Dr' and voucherdetail.mdate between #" & Format(Dt1, "MM\/dd\/yyyy") & "# and #" & Format(Dt2, "MM\/dd\/yyyy") & "#", cnMain)
        If DtTemp3.Rows.Count > 0 Then
            dr_3B_1("Description") = "Central Tax"
            dr_3B_1("TaxPayable") = TaxPayableCentral
            dr_3B_1("IntegratedTax") = 0
            dr_3B_1("CentralTax") = Val(DtTemp3.Rows(0)("CGSTAMT").ToString)
            dr_3B_1("StateTax") = 0
            dr_3B_1("Cess") = 0
            Dim Sa22 As String = TaxPayableCentral & "|" & 0 & "|" & Val(DtTemp3.Rows(0)("CGSTAMT").ToString) & "|" & 0 & "|" & 0
            dr_3B("6-1-B") = Sa22
        Else
            dr_3B_1("Description") = "Central Tax"
            dr_3B_1("TaxPayable") = TaxPayableCentral
            dr_3B_1("IntegratedTax") = 0
            dr_3B_1("CentralTax") = 0
            dr_3B_1("StateTax") = 0
            dr_3B_1("Cess") = 0
            Dim Sa22 As String = TaxPayableCentral & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
            dr_3B("6-1-B") = Sa22
        End If

        ' The SGST paid sum lands in the fourth field of 6-1-C.
        DtTemp3 = pmsFillTable("select sum(dramount) as SGSTAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=0) and acctype='Dr' and voucherdetail.mdate between #" & Format(Dt1, "MM\/dd\/yyyy") & "# and #" & Format(Dt2, "MM\/dd\/yyyy") & "#", cnMain)
        If DtTemp3.Rows.Count > 0 Then
            dr_3B_1("Description") = "State/UT Tax"
            dr_3B_1("TaxPayable") = TaxPayableState
            dr_3B_1("IntegratedTax") = 0
            dr_3B_1("CentralTax") = 0
            dr_3B_1("StateTax") = Val(DtTemp3.Rows(0)("SGSTAMT").ToString)
            dr_3B_1("Cess") = 0
            Dim Sa23 As String = TaxPayableState & "|" & 0 & "|" & 0 & "|" & Val(DtTemp3.Rows(0)("SGSTAMT").ToString) & "|" & 0
            dr_3B("6-1-C") = Sa23
        Else
            dr_3B_1("Description") = "State/UT Tax"
            dr_3B_1("TaxPayable") = TaxPayableState
            dr_3B_1("IntegratedTax") = 0
            dr_3B_1("CentralTax") = 0
            dr_3B_1("StateTax") = 0
            dr_3B_1("Cess") = 0
            Dim Sa23 As String = TaxPayableState & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
            dr_3B("6-1-C") = Sa23
        End If

        ' The cess paid sum lands in the last field of 6-1-D.
        DtTemp3 = pmsFillTable("select sum(dramount) as CESSAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=4) and acctype='Dr' and voucherdetail.mdate between #" & Format(Dt1, "MM\/dd\/yyyy") & "# and #" & Format(Dt2, "MM\/dd\/yyyy") & "#", cnMain)
        If DtTemp3.Rows.Count > 0 Then
            dr_3B_1("Description") = "Cess"
            dr_3B_1("TaxPayable") = TaxPayableCess
            dr_3B_1("IntegratedTax") = 0
            dr_3B_1("CentralTax") = 0
            dr_3B_1("StateTax") = 0
            dr_3B_1("Cess") = Val(DtTemp3.Rows(0)("CESSAMT").ToString)
            Dim Sa24 As String = TaxPayableCess & "|" & 0 & "|" & 0 & "|" & 0 & "|" & Val(DtTemp3.Rows(0)("CESSAMT").ToString)
            dr_3B("6-1-D") = Sa24
        Else
            dr_3B_1("Description") = "Cess"
            dr_3B_1("TaxPayable") = TaxPayableCess
            dr_3B_1("IntegratedTax") = 0
            dr_3B_1("CentralTax") = 0
            dr_3B_1("StateTax") = 0
            dr_3B_1("Cess") = 0
            Dim Sa24 As String = TaxPayableCess & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
            dr_3B("6-1-D") = Sa24
        End If

        ' The single dr_3B row is added only now, after every cell has been set, so dtGstr3B holds
        ' exactly one row when it reaches the preview.
        dtGstr3B.Rows.Add(dr_3B)

        ' Only dtGstr3B and dtGstr3B_3_2 are passed to the preview.
        Call RG_Gstr3BPreview(dtGstr3B, dtGstr3B_3_2)

        ' The caption month comes from the form's dtp1 picker, not from the dialog dates that
        ' bound the voucher queries.
        frm.lblGSTR.Text = "GSTR-3 (" & Rptname & ") [" & Format(frm.dtp1.Value.Date, "MMM yyyy") & "]"
        frm.lblProcess.Text = ""
        frm.lblSheetName.Text = Rptname
        ' For 'All' the buttons end disabled with empty tags; for any other name they are enabled
        ' and tagged GSTR3.
        If Rptname = "All" Then
            frm.btnCRReport.Enabled = False
            frm.btnSync.Enabled = False
            frm.btnCRReport.Tag = ""
            frm.btnSync.Tag = ""
        Else
            frm.btnCRReport.Enabled = True
            frm.btnSync.Enabled = True
            frm.btnCRReport.Tag = "GSTR3"
            frm.btnSync.Tag = "GSTR3"
        End If
    End Sub

End Module
