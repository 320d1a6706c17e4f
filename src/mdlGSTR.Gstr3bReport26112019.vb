' Builds the GSTR-3B return for the period cdt1 to cdt2 and hands it to RG_Gstr3BPreview. Outward
' and reverse-charge figures come from dsGSTR1's SaleTable, which frm.dorlelioGSTR3Out fills.
' Purchase figures come from dsGSTR2's PurchaseTable, which frm.dorlelioGSTR3In fills. Debit
' totals on tax accounts are read from voucherdetail over the OleDb connection. Each fill call
' must run before its table is read. Each section's totals are summed with DataTable.Compute,
' rounded, and written both into display tables and as pipe-joined strings into one row of a flat
' field table. The tax payable per head is carried from section 3.1 into section 6.1.
Imports System.Data.OleDb
Imports System.IO.Compression
Partial Module mdlGSTR

    ''' <summary>
    ''' frm is late-bound, so lblProcess, btnCRReport, btnSync, lblSheetName, lblGSTR, dtp1,
    ''' dorlelioGSTR3Out and dorlelioGSTR3In are resolved at run time. A missing member only
    ''' surfaces when that line executes.
    ''' </summary>
    Public Sub GSTR3_GSTR3BReport_g26112019(ByVal frm As Object, ByVal Rptname As String)
        ' With this in effect, a statement that raises an error is skipped and the next one runs,
        ' so the report is still built from whatever totals were set before the failure; a total
        ' whose Compute failed keeps its last assigned value, which is 0 after each reset block.
        On Error Resume Next
        ' The one connection serves the selection dialog and the four voucherdetail queries, and
        ' is disposed at the end of the method.
        Dim cn As New OleDb.OleDbConnection
        pmsOpenConnection(cn)
        ' The status text is cleared again once the preview has been shown.
        frm.lblProcess.Text = "Prepairing GSTR-3B Report ..."
        ' Lets the status label repaint before the long Compute sequence starts.
        Application.DoEvents()
        ' Both buttons are enabled while the report is built, and their final state is set at the
        ' end from Rptname.
        frm.btnCRReport.Enabled = True
        frm.btnSync.Enabled = True
        ' Both dates start as the default Date value and are overwritten from cdt1 and cdt2 before
        ' any query uses them.
        Dim dtf As Date = Nothing
        Dim dtt As Date = Nothing
        ' Only "All" sets the sheet label this early; every name sets it again after the preview.
        If Rptname = "All" Then
            frm.lblSheetName.Text = Rptname
        End If

        ' The P_Dt values are stored as yyyy/MM/dd text. dtf and dtt keep the Date values, which
        ' the voucher queries reformat.
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        dtf = cdt1
        dtt = cdt2
        ' These four heads start with the net outward taxes of 3.1(a) and then gain the
        ' reverse-charge taxes of 3.1(d). They become the TaxPayable values of section 6.1.
        Dim TaxPayableIgst, TaxPayableCgst, TaxPayableSgst, TaxPayableCess As Double
        ' The defaults (0 and False) mean no credit or debit notes are deducted and the purchase
        ' fill gets False, unless the dialog rows below are ticked.
        Dim selectindex As Integer = 0
        Dim addGroupWise As Boolean = False
        ' The two comma-separated option lists are the choices shown to the user. The answers are
        ' read back below from JK_FrmCusparty's two grids: rows 0 and 1 of the first grid, and row
        ' 1 of the second.
        JK_LoadCusparty("Less Credit/Debit(On GST Criteria),Less Credit/Debit(All)", 1, "SELECT TYPE", "2000", "1", 2, cn, 0, "", "", "|SL|By Rec Date,By Invdate", 1, "Select:", "1500", "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
        ' When both options in the first grid are ticked, the second check runs last and
        ' selectindex ends as 2.
        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then selectindex = 1
        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then selectindex = 2
        ' Only row 1 of the second grid is read. The resulting flag goes to the purchase fill call
        ' as its last argument.
        If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then addGroupWise = True
        ' Runs with the chosen selectindex before any read of dsGSTR1 below.
        frm.dorlelioGSTR3Out("ALL", 1, Nothing, selectindex)
        ' This placeholder table is replaced by a reference to SaleTable when that table exists.
        ' Otherwise it stays empty with no columns, so every Compute on it raises an error that is
        ' skipped, and the totals keep their reset value of 0.
        Dim dtsale As New DataTable
        ' Holds the rows of section 3.1 (a) to (e) and is added to ds after row (e).
        Dim dt As New DataTable("dtGstr3B")
        Dim ds As New DataSet
        ' These accumulators are reused by every section and reset between sections. TotalNetSale
        ' and TotalTaxAmt are only ever set to 0 here, so in each TotalGrossSale sum they add
        ' nothing.
        Dim TaxableAmt, TotalGstInAmt, TotalNetSale, TotalTaxAmt, TotalIgst, TotalCGSTamt, TotalSGSTamt, TotalTaxAmtPayable, TotalGrossSale As Double
        ' These hold credit-note amounts. They are assigned only inside the credit branch, so they
        ' stay 0 when no deduction option is ticked.
        Dim TaxableAmt1, TotalIgst1, TotalCGSTamt1, TotalSGSTamt1, TotalCess1 As Double
        ' One row per qualifying state and buyer type for table 3.2. _TYPE a, b or c names the
        ' buyer type, 3-2A the place label, 3-2B the taxable value and 3-2C the IGST.
        Dim dta_type As New DataTable
        Dim drbc_type As DataRow
        dta_type.Columns.Add("_TYPE")
        dta_type.Columns.Add("3-2A")
        dta_type.Columns.Add("3-2B")
        dta_type.Columns.Add("3-2C")
        ' The flat field table has untyped columns, one per return cell, and gets the single row
        ' drdr. Section 3.1 cells hold taxable|IGST|CGST|SGST|cess, section 4 cells hold
        ' IGST|CGST|SGST|cess, section 5 cells hold interstate|intrastate, and section 6.1 cells
        ' hold payable|IGST|CGST|SGST|cess.
        Dim dr As New DataTable
        dr.Columns.Add("3-1A")
        dr.Columns.Add("3-1B")
        dr.Columns.Add("3-1C")
        dr.Columns.Add("3-1D")
        dr.Columns.Add("3-1E")
        dr.Columns.Add("4-A1")
        dr.Columns.Add("4-A2")
        dr.Columns.Add("4-A3")
        dr.Columns.Add("4-A4")
        dr.Columns.Add("4-A5")
        dr.Columns.Add("4-B1")
        dr.Columns.Add("4-B2")
        dr.Columns.Add("4-C")
        dr.Columns.Add("4-D1")
        dr.Columns.Add("4-D2")
        dr.Columns.Add("5-A")
        dr.Columns.Add("5-B")
        dr.Columns.Add("6-1-A")
        dr.Columns.Add("6-1-B")
        dr.Columns.Add("6-1-C")
        dr.Columns.Add("6-1-D")
        dr.Columns.Add("6-2A")
        dr.Columns.Add("6-2B")
        ' drdr is filled cell by cell throughout the method and added to dr only at the end, after
        ' the last 6.1 cell is set.
        Dim drdr As DataRow = dr.NewRow
        ' The amount columns are typed Double, so the rows added below pass rounded numbers rather
        ' than strings.
        dt.Columns.Add("NatureofSupplies", Type.GetType("System.String"))
        dt.Columns.Add("TotalTaxableValue", Type.GetType("System.Double"))
        dt.Columns.Add("IntegratedTax", Type.GetType("System.Double"))
        dt.Columns.Add("CentralTax", Type.GetType("System.Double"))
        dt.Columns.Add("StateUTtax", Type.GetType("System.Double"))
        dt.Columns.Add("Cess", Type.GetType("System.Double"))

        TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
        TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
        TotalGrossSale = 0
        Dim gstinclude As Double = 0
        ' Without a SaleTable, row 3.1(a) reports zeros and the four payable heads keep their
        ' default of 0.
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dtsale = dsGSTR1.Tables("SaleTable")
            ' Compute returns DBNull when no row matches; ToString then gives an empty string and
            ' Val turns it into 0, so every empty category reports 0 rather than failing.
            TaxableAmt = Val(dtsale.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            TotalGstInAmt = Val(dtsale.Compute("sum(centralTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            TotalIgst = Val(dtsale.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            TotalCGSTamt = Val(dtsale.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            TotalSGSTamt = Val(dtsale.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            TotalTaxAmtPayable = Val(dtsale.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            ' Either dialog option deducts CREDIT documents the same way. selectindex is 0 only
            ' when neither is ticked.
            If selectindex = 1 Or selectindex = 2 Then
                gstinclude = Val(dtsale.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                TaxableAmt1 = Val(dtsale.Compute("sum(centralTaxOnAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                TotalIgst1 = Val(dtsale.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                TotalCGSTamt1 = Val(dtsale.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                TotalSGSTamt1 = Val(dtsale.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                TotalCess1 = Val(dtsale.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                ' Each tax head is reduced by the matching credit total. For example, sale IGST of
                ' 1800 less credit IGST of 180 leaves 1620.
                TotalIgst = TotalIgst - TotalIgst1
                TotalCGSTamt = TotalCGSTamt - TotalCGSTamt1
                TotalSGSTamt = TotalSGSTamt - TotalSGSTamt1
                TotalTaxAmtPayable = TotalTaxAmtPayable - TotalCess1
            End If
            ' Continuing the example: 10000 + 5000 - (1000 credit IGST-taxable + 500 credit
            ' CGST-taxable) = 13500. With no deduction, gstinclude and TaxableAmt1 are 0 and the
            ' gross stays 15000.
            TotalGrossSale = TaxableAmt + TotalGstInAmt + TotalNetSale + TotalTaxAmt
            TotalGrossSale = TotalGrossSale - (gstinclude + TaxableAmt1)
            ' The payable heads take the net 3.1(a) taxes before the reset below clears the
            ' section totals.
            TaxPayableIgst = TotalIgst
            TaxPayableCgst = TotalCGSTamt
            TaxPayableSgst = TotalSGSTamt
            TaxPayableCess = TotalTaxAmtPayable
        End If
        Dim pdt1 As String
        ' Every amount is rounded to two places for both the display row and the field string. A
        ' whole amount joins without decimals, so 13500 and 1620 give "13500|1620|…".
        dt.Rows.Add("(a)Outward taxable supplies (other than zero rated, nil rated and exempted)", Math.Round(TotalGrossSale, 2), Math.Round(TotalIgst, 2), Math.Round(TotalCGSTamt, 2), Math.Round(TotalSGSTamt, 2), Math.Round(TotalTaxAmtPayable, 2))
        pdt1 = Math.Round(TotalGrossSale, 2) & "|" & Math.Round(TotalIgst, 2) & "|" & Math.Round(TotalCGSTamt, 2) & "|" & Math.Round(TotalSGSTamt, 2) & "|" & Math.Round(TotalTaxAmtPayable, 2)
        drdr("3-1A") = pdt1
        ' This reset keeps the 3.1(a) totals from leaking into 3.1(b), and the same reset pattern
        ' separates every later section.
        TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
        TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
        TotalGrossSale = 0
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dtsale = dsGSTR1.Tables("SaleTable")
            'On GST Percent 
            TaxableAmt = Val(dtsale.Compute("sum(NetAmount)", "productcategory in(1,0) and IntegratedTaxPercent =0 and CentralTaxPercent =0 and stateTaxPercent =0 and DocumentType='SALE'").ToString)
            TotalIgst = Val(dtsale.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and IntegratedTaxPercent =0 and DocumentType='SALE'").ToString)
            TotalCGSTamt = Val(dtsale.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and CentralTaxPercent =0 and DocumentType='SALE'").ToString)
            TotalSGSTamt = Val(dtsale.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and stateTaxPercent =0 and DocumentType='SALE'").ToString)
            TotalTaxAmtPayable = Val(dtsale.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and cessTaxPercent =0 and DocumentType='SALE'").ToString)

            TotalGrossSale = TaxableAmt + TotalGstInAmt + TotalNetSale + TotalTaxAmt
        End If
        dt.Rows.Add("(b)Outward taxable supplies (zero rated)", Math.Round(TotalGrossSale, 2), Math.Round(TotalIgst, 2), Math.Round(TotalCGSTamt, 2), Math.Round(TotalSGSTamt, 2), Math.Round(TotalTaxAmtPayable, 2))
        ' The flat 3.1(b) cell is a fixed string of five zeros, whatever the totals just placed in
        ' dt.
        Dim pdt2 As String = "0|0|0|0|0"
        drdr("3-1B") = pdt2
        TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
        TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
        TotalGrossSale = 0
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dtsale = dsGSTR1.Tables("SaleTable")
            ' Product categories 2 and 3 are reported under nil rated and exempted, with no tax
            ' columns.
            TaxableAmt = Val(dtsale.Compute("sum(NetAmount)", "productcategory in(2,3) and DocumentType='SALE'").ToString)
            TotalGrossSale = TaxableAmt + TotalGstInAmt + TotalNetSale + TotalTaxAmt
        End If
        dt.Rows.Add("(c)Other Outward supplies (Nil rated,exempted)", Math.Round(TotalGrossSale, 2), Math.Round(TotalIgst, 2), Math.Round(TotalCGSTamt, 2), Math.Round(TotalSGSTamt, 2), Math.Round(TotalTaxAmtPayable, 2))
        Dim pdt3 As String
        pdt3 = Math.Round(TotalGrossSale, 2) & "|" & Math.Round(TotalIgst, 2) & "|" & Math.Round(TotalCGSTamt, 2) & "|" & Math.Round(TotalSGSTamt, 2) & "|" & Math.Round(TotalTaxAmtPayable, 2)
        drdr("3-1C") = pdt3
        TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
        TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
        TotalGrossSale = 0
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dtsale = dsGSTR1.Tables("SaleTable")
            ' The filter text must match the stored DocumentType exactly. Rows of this type carry
            ' no productcategory condition.
            TaxableAmt = Val(dtsale.Compute("sum(IntegratedTaxOnAmount)", "DocumentType='PURREVERCE'").ToString)
            TotalGstInAmt = Val(dtsale.Compute("sum(centralTaxOnAmount)", "DocumentType='PURREVERCE'").ToString)
            TotalIgst = Val(dtsale.Compute("sum(IntegratedTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            TotalCGSTamt = Val(dtsale.Compute("sum(centralTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            TotalSGSTamt = Val(dtsale.Compute("sum(stateTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            TotalTaxAmtPayable = Val(dtsale.Compute("sum(cessTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            ' The reverse-charge taxable value joins the IGST-taxable and CGST-taxable sums, as in
            ' 3.1(a), with no note deduction.
            TotalGrossSale = TaxableAmt + TotalGstInAmt + TotalNetSale + TotalTaxAmt
            ' Reverse-charge tax adds to what was carried from 3.1(a). For example, IGST 1620 plus
            ' reverse-charge IGST 90 makes TaxPayableIgst 1710.
            TaxPayableIgst += TotalIgst
            TaxPayableCgst += TotalCGSTamt
            TaxPayableSgst += TotalSGSTamt
            TaxPayableCess += TotalTaxAmtPayable
        End If
        dt.Rows.Add("(d)Inward supplies (liable to reverse charge)", Math.Round(TotalGrossSale, 2), Math.Round(TotalIgst, 2), Math.Round(TotalCGSTamt, 2), Math.Round(TotalSGSTamt, 2), Math.Round(TotalTaxAmtPayable, 2))
        Dim pdt4 As String
        pdt4 = Math.Round(TotalGrossSale, 2) & "|" & Math.Round(TotalIgst, 2) & "|" & Math.Round(TotalCGSTamt, 2) & "|" & Math.Round(TotalSGSTamt, 2) & "|" & Math.Round(TotalTaxAmtPayable, 2)
        drdr("3-1D") = pdt4
        TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
        TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
        TotalGrossSale = 0
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dtsale = dsGSTR1.Tables("SaleTable")
            ' Category 4 is reported as non-GST. This filter has no DocumentType condition.
            TaxableAmt = Val(dtsale.Compute("sum(NetAmount)", "productcategory=4").ToString)
            TotalGrossSale = TaxableAmt + TotalGstInAmt + TotalNetSale + TotalTaxAmt
        End If
        dt.Rows.Add("(e)Non-GST outward supplies", Math.Round(TotalGrossSale, 2), Math.Round(TotalIgst, 2), Math.Round(TotalCGSTamt, 2), Math.Round(TotalSGSTamt, 2), Math.Round(TotalTaxAmtPayable, 2))
        Dim pdt5 As String
        pdt5 = Math.Round(TotalGrossSale, 2) & "|" & Math.Round(TotalIgst, 2) & "|" & Math.Round(TotalCGSTamt, 2) & "|" & Math.Round(TotalSGSTamt, 2) & "|" & Math.Round(TotalTaxAmtPayable, 2)
        drdr("3-1E") = pdt5
        ' dt now holds rows (a) to (e) in that order.
        ds.Tables.Add(dt)

        ' The first column name includes the square brackets as literal text.
        Dim dtt3_2 As New DataTable("dtGSTR3B3_2")
        dtt3_2.Columns.Add("[3.2]", GetType(String))
        dtt3_2.Columns.Add("placeofsupply", GetType(String))
        dtt3_2.Columns.Add("TotalTaxableValue", GetType(Double))
        dtt3_2.Columns.Add("AmountOfIntegratedTax", GetType(Double))

        ' pdtBase keeps the home state code as text. The section 3.2 loop compares it numerically,
        ' and the section 5 filters embed it in quotes.
        Dim pdtBase As String = ""
        Dim dtState As New DataTable
        ' The view is built from the last table assigned to dtsale, so state codes come only from
        ' SaleTable rows.
        Dim dvState As New DataView(dtsale)
        Dim filterstr As String = ""
        Dim CompTaxable, UinTaxable, CompIgst, UinIgst As Double
        Dim hasUnregistered, hasComposition, hasUin As Boolean
        ' The home state comes from the first row of the company table. Every interstate test
        ' below depends on it.
        pdtBase = dsGSTR1.Tables("company").Rows(0).Item("statecode")
        ' ToTable(True, ...) keeps one row per distinct statecode/StateName pair.
        dtState = dvState.ToTable(True, "statecode", "StateName")
        ' Each distinct state is handled on its own, and the totals are reset at the start of each
        ' pass.
        For Each dr1 As DataRow In dtState.Rows
            TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
            TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
            TotalGrossSale = 0
            ' Only interstate rows reach table 3.2. Rows with a null, zero, blank or home-state
            ' code are skipped.
            If IsDBNull(dr1("statecode")) Then Continue For
            If Val(dr1("statecode").ToString) = 0 Then Continue For
            ' Val turns the code into a number, so comparing it with the string pdtBase is
            ' numeric. A code of "07" therefore matches a home code of "7".
            If Val(dr1("statecode").ToString) = pdtBase Or dr1("statecode").ToString = "" Then Continue For
            ' Within one state, an empty GSTIN marks an unregistered buyer. partytaxnature 1 with
            ' a GSTIN marks a composition buyer, and partytaxnature 4 marks a UIN holder whatever
            ' its GSTIN.
            TaxableAmt = Val(dtsale.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & dr1("statecode") & "' and GSTIN=''").ToString)
            TotalIgst = Val(dtsale.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & dr1("statecode") & "' and GSTIN=''").ToString)
            CompTaxable = Val(dtsale.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & dr1("statecode") & "' and partytaxnature =1 and GSTIN <> ''").ToString)
            CompIgst = Val(dtsale.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & dr1("statecode") & "' and  partytaxnature =1 and GSTIN <> ''").ToString)
            ' The UIN sums have no GSTIN condition. A partytaxnature 4 row with a blank GSTIN is
            ' therefore summed both here and in the unregistered totals.
            UinTaxable = Val(dtsale.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE' and partytaxnature =4 and  statecode='" & dr1("statecode") & "'").ToString)
            UinIgst = Val(dtsale.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE' and partytaxnature =4 and statecode='" & dr1("statecode") & "'").ToString)
            ' A row is added only when the IGST for that buyer type is above 0, so a state with
            ' taxable value but zero IGST does not appear in 3.2.
            If TotalIgst > 0 Then
                ' The 3.2 display row shows the bare statecode. The type row labels the place as
                ' the state name, a space, then the code.
                dtt3_2.Rows.Add("Supplies made to unregistered Persons", dr1("statecode"), TaxableAmt, TotalIgst)
                drbc_type = dta_type.NewRow
                drbc_type("_TYPE") = "a"
                drbc_type("3-2A") = dr1("statename") & " " & dr1("statecode")
                drbc_type("3-2B") = TaxableAmt
                drbc_type("3-2C") = TotalIgst
                dta_type.Rows.Add(drbc_type)
                hasUnregistered = True
            Else
            End If
            ' Composition rows follow the same pattern under _TYPE b.
            If CompIgst > 0 Then
                dtt3_2.Rows.Add("Supplies made to Composition Taxable Persons", dr1("statecode"), CompTaxable, CompIgst)
                drbc_type = dta_type.NewRow
                drbc_type("_TYPE") = "b"
                drbc_type("3-2A") = dr1("statename") & " " & dr1("statecode")
                drbc_type("3-2B") = CompTaxable
                drbc_type("3-2C") = CompIgst
                dta_type.Rows.Add(drbc_type)
                hasComposition = True
            Else
            End If
            ' UIN rows follow the same pattern under _TYPE c.
            If UinIgst > 0 Then
                dtt3_2.Rows.Add("Supplies made to UIN holder", dr1("statecode"), UinTaxable, UinIgst)
                drbc_type = dta_type.NewRow
                drbc_type("_TYPE") = "c"
                drbc_type("3-2A") = dr1("statename") & " " & dr1("statecode")
                drbc_type("3-2B") = UinTaxable
                drbc_type("3-2C") = UinIgst
                dta_type.Rows.Add(drbc_type)
                hasUin = True
            Else
            End If
        Next
        ' These placeholder rows make sure _TYPE a, b and c each occur at least once in dta_type,
        ' even when no state qualified. The flags are declared outside the loop and only ever set
        ' to True.
        If Not hasUnregistered Then
            ' The placeholder has a blank place label and zero amounts, so it adds nothing to any
            ' 3.2 total.
            drbc_type = dta_type.NewRow
            drbc_type("_TYPE") = "a"
            drbc_type("3-2A") = ""
            drbc_type("3-2B") = 0
            drbc_type("3-2C") = 0
            dta_type.Rows.Add(drbc_type)
        End If
        If Not hasComposition Then
            drbc_type = dta_type.NewRow
            drbc_type("_TYPE") = "b"
            drbc_type("3-2A") = ""
            drbc_type("3-2B") = 0
            drbc_type("3-2C") = 0
            dta_type.Rows.Add(drbc_type)
        End If
        If Not hasUin Then
            drbc_type = dta_type.NewRow
            drbc_type("_TYPE") = "c"
            drbc_type("3-2A") = ""
            drbc_type("3-2B") = 0
            drbc_type("3-2C") = 0
            dta_type.Rows.Add(drbc_type)
        End If
        ' dtt3_2 holds only the rows that had IGST above 0, with no placeholders.
        ds.Tables.Add(dtt3_2)

        ' Section 4 rows carry tax amounts only and have no taxable-value column.
        Dim dtt4 As New DataTable("dtGSTR3B_4")
        dtt4.Columns.Add("Details", GetType(String))
        dtt4.Columns.Add("IntegratedTax", GetType(Double))
        dtt4.Columns.Add("CentralTax", GetType(Double))
        dtt4.Columns.Add("StateTax", GetType(Double))
        dtt4.Columns.Add("Cess", GetType(Double))
        ' Cells 4-A1 and 4-A2 are always a fixed string of four zeros.
        Dim pdt6 As String = "0|0|0|0"
        drdr("4-A1") = pdt6
        Dim pdt7 As String = "0|0|0|0"
        drdr("4-A2") = pdt7
        TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
        TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
        TotalGrossSale = 0
        ' Rows with ITC = 2 are left out of every ITC total in section 4.
        TaxableAmt = Val(dtsale.Compute("sum(IntegratedTaxOnAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        TotalGstInAmt = Val(dtsale.Compute("sum(centralTaxOnAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        TotalIgst = Val(dtsale.Compute("sum(IntegratedTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        TotalCGSTamt = Val(dtsale.Compute("sum(centralTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        TotalSGSTamt = Val(dtsale.Compute("sum(stateTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        TotalTaxAmtPayable = Val(dtsale.Compute("sum(cessTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        TotalGrossSale = TaxableAmt + TotalGstInAmt + TotalNetSale + TotalTaxAmt
        ' Row (3) takes the reverse-charge tax not excluded by ITC, and the same figures go into
        ' cell 4-A3.
        dtt4.Rows.Add("(3)Inward supplies liable to reverse charge (Other than 1 & 2 above)", Math.Round(TotalIgst, 2), Math.Round(TotalCGSTamt, 2), Math.Round(TotalSGSTamt, 2), Math.Round(TotalTaxAmtPayable, 2))
        Dim pdt8 As String = Math.Round(TotalIgst, 2) & "|" & Math.Round(TotalCGSTamt, 2) & "|" & Math.Round(TotalSGSTamt, 2) & "|" & Math.Round(TotalTaxAmtPayable, 2)
        drdr("4-A3") = pdt8
        TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
        TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
        TotalGrossSale = 0
        ' The ISD row narrows the same filter to ProductType 'S'. Its totals go only into dtt4,
        ' because cell 4-A4 is set to fixed zeros below.
        TaxableAmt = Val(dtsale.Compute("sum(IntegratedTaxOnAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        TotalGstInAmt = Val(dtsale.Compute("sum(centralTaxOnAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        TotalIgst = Val(dtsale.Compute("sum(IntegratedTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        TotalCGSTamt = Val(dtsale.Compute("sum(centralTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        TotalSGSTamt = Val(dtsale.Compute("sum(stateTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        TotalTaxAmtPayable = Val(dtsale.Compute("sum(cessTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        TotalGrossSale = TaxableAmt + TotalGstInAmt + TotalNetSale + TotalTaxAmt
        dtt4.Rows.Add("(4)Inward supplies from ISD", Math.Round(TotalIgst, 2), Math.Round(TotalCGSTamt, 2), Math.Round(TotalSGSTamt, 2), Math.Round(TotalTaxAmtPayable, 2))
        Dim pdt9 As String = "0|0|0|0"
        drdr("4-A4") = pdt9
        ' This 4-A5 value is only a placeholder and is overwritten once the "All other ITC" totals
        ' are known.
        Dim pdt10 As String = "0|0|0|0"
        drdr("4-A5") = pdt10
        ' Cells 4-B1 through 4-D2 always hold fixed zeros.
        Dim pdt11 As String = "0|0|0|0"
        drdr("4-B1") = pdt11
        Dim pdt12 As String = "0|0|0|0"
        drdr("4-B2") = pdt12
        Dim pdt13 As String = "0|0|0|0"
        drdr("4-C") = pdt13
        Dim pdt14 As String = "0|0|0|0"
        drdr("4-D1") = pdt14
        Dim pdt15 As String = "0|0|0|0"
        drdr("4-D2") = pdt15
        ' This call must run before PurchaseTable is read from dsGSTR2 on the next lines.
        frm.dorlelioGSTR3In("INVOICES+DEBIT", 1, Nothing, addGroupWise)

        Dim dtt15 As New DataTable("dtGSTR3B_5")
        Dim dtsale3in As New DataTable
        ' dtsale3in refers to the filled PurchaseTable itself and drops the empty table created on
        ' the line above.
        dtsale3in = dsGSTR2.Tables("PurchaseTable")
        TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
        TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
        TotalGrossSale = 0
        ' Both 'PUR' and 'vchinv' documents count as ITC purchases. Only 'PUR' is used in section
        ' 5.
        TaxableAmt = Val(dtsale3in.Compute("sum(IntegratedTaxOnAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        TotalGstInAmt = Val(dtsale3in.Compute("sum(centralTaxOnAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        TotalIgst = Val(dtsale3in.Compute("sum(IntegratedTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        TotalCGSTamt = Val(dtsale3in.Compute("sum(centralTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        TotalSGSTamt = Val(dtsale3in.Compute("sum(stateTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        TotalTaxAmtPayable = Val(dtsale3in.Compute("sum(cessTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        ' These hold debit-note amounts. They are assigned only inside the branch below, so they
        ' stay 0 when no deduction option is ticked.
        Dim TaxableAmt2, TotalIgst2, TotalCGSTamt2, TotalSGSTamt2, TotalCess2 As Double
        Dim dr51 As Double = 0
        ' Debit documents are deducted from ITC under the same selectindex rule that deducts
        ' credit documents from outward tax.
        If selectindex = 1 Or selectindex = 2 Then
            dr51 = Val(dtsale3in.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            TaxableAmt2 = Val(dtsale3in.Compute("sum(centralTaxOnAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            TotalIgst2 = Val(dtsale3in.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            TotalCGSTamt2 = Val(dtsale3in.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            TotalSGSTamt2 = Val(dtsale3in.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            TotalCess2 = Val(dtsale3in.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            ' For example, ITC IGST of 900 less debit IGST of 90 leaves 810 in the "All other ITC"
            ' row.
            TotalIgst = TotalIgst - TotalIgst2
            TotalCGSTamt = TotalCGSTamt - TotalCGSTamt2
            TotalSGSTamt = TotalSGSTamt - TotalSGSTamt2
            TotalTaxAmtPayable = TotalTaxAmtPayable - TotalCess2
        End If
        TotalGrossSale = TaxableAmt + TotalGstInAmt + TotalNetSale + TotalTaxAmt
        TotalGrossSale = TotalGrossSale - (dr51 + TaxableAmt2)
        ' Row (5) completes dtt4, which is then added to ds.
        dtt4.Rows.Add("(5)All other ITC", Math.Round(TotalIgst, 2), Math.Round(TotalCGSTamt, 2), Math.Round(TotalSGSTamt, 2), Math.Round(TotalTaxAmtPayable, 2))
        ds.Tables.Add(dtt4)
        ' This replaces the placeholder zeros set earlier for 4-A5 with the net ITC figures.
        pdt10 = Math.Round(TotalIgst, 2) & "|" & Math.Round(TotalCGSTamt, 2) & "|" & Math.Round(TotalSGSTamt, 2) & "|" & Math.Round(TotalTaxAmtPayable, 2)
        drdr("4-A5") = pdt10
        TaxableAmt = 0 : TotalGstInAmt = 0 : TotalNetSale = 0 : TotalTaxAmt = 0
        TotalIgst = 0 : TotalCGSTamt = 0 : TotalSGSTamt = 0 : TotalTaxAmtPayable = 0
        TotalGrossSale = 0
        dtt15.Columns.Add("NatureOfSupplies", GetType(String))
        dtt15.Columns.Add("InterStateSupplies", GetType(Double))
        dtt15.Columns.Add("IntraStateSupplies", GetType(Double))
        ' With an empty PurchaseTable, columns 5-A and 5-B are never assigned and stay unset in
        ' drdr.
        If dtsale3in.Rows.Count > 0 Then
            Dim dr531 As Double
            Dim dr532 As Double
            Dim drd531 As Double
            Dim drd532 As Double
            ' The split into interstate and intrastate uses the supplier's statecode against the
            ' company's. The first column of each pair is interstate and the second is intrastate.
            dr531 = Val(dtsale3in.Compute("sum(NetAmount)", "DocumentType='PUR' and statecode <> '" & pdtBase & "' and partytaxnature =1 ").ToString)
            dr532 = Val(dtsale3in.Compute("sum(NetAmount)", "DocumentType='PUR' and statecode = '" & pdtBase & "' and partytaxnature =1").ToString)
            dr531 = dr531 + Val(dtsale3in.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory in(3,2) and statecode <> '" & pdtBase & "' ").ToString)
            dr532 = dr532 + Val(dtsale3in.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory in(3,2) and statecode = '" & pdtBase & "' ").ToString)
            TotalSGSTamt = 0 : TotalCGSTamt = 0
            ' Category 4 purchases form the non-GST pair, split by the same statecode test.
            drd531 = Val(dtsale3in.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory=4 and statecode <> '" & pdtBase & "'").ToString)
            drd532 = Val(dtsale3in.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory=4 and statecode = '" & pdtBase & "'").ToString)
            dtt15.Rows.Add("From a supplier under composition scheme,Exempt, and Nil rated supply", Math.Round(dr531, 2), Math.Round(dr532, 2))
            dtt15.Rows.Add("Non GST supply", Math.Round(drd531, 2), Math.Round(drd532, 2))
            ' Each section 5 cell is interstate|intrastate rounded to two places. For example,
            ' 12000 and 3500 give "12000|3500".
            Dim pdt17 As String = Math.Round(dr531, 2) & "|" & Math.Round(dr532, 2)
            Dim pdt18 As String = Math.Round(drd531, 2) & "|" & Math.Round(drd532, 2)
            drdr("5-A") = pdt17
            drdr("5-B") = pdt18
        End If
        ds.Tables.Add(dtt15)
        ' dt16 defines the section 6.1 display layout, and dt17 receives each voucherdetail query
        ' result in turn.
        Dim dt16 As New DataTable
        Dim dt17 As New DataTable
        dt16.Columns.Add("Description", GetType(String))
        dt16.Columns.Add("TaxPayable", GetType(Double))
        dt16.Columns.Add("IntegratedTax", GetType(Double))
        dt16.Columns.Add("CentralTax", GetType(Double))
        dt16.Columns.Add("StateTax", GetType(Double))
        dt16.Columns.Add("Cess", GetType(Double))
        ' One DataRow is reused for all four tax heads, so each block overwrites every field the
        ' previous block set.
        Dim drt1 As DataRow
        drt1 = dt16.NewRow
        Dim pdt19 As String
        Dim pdt20 As String
        Dim pdt21 As String
        Dim pdt22 As String
        ' The # literals use month-first dates for the OleDb query, and BETWEEN includes both end
        ' dates. SUM over no rows still returns one row holding NULL, so the first branch normally
        ' runs and Val gives 0.
        dt17 = pmsFillTable("select sum(dramount) as IGSTAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=1) and acctype='Dr' and voucherdetail.mdate between #" & Format(dtf, "MM\/dd\/yyyy") & "# and #" & Format(dtt, "MM\/dd\/yyyy") & "#", cn)
        ' Each head's paid value is the sum of dramount on 'Dr' lines for accounts of one gsttype.
        ' IGST uses gsttype 1 and fills the second slot, so a payable of 1710 with 1500 debited
        ' gives "1710|1500|0|0|0".
        If dt17.Rows.Count > 0 Then
            drt1("Description") = "Integrated Tax"
            drt1("TaxPayable") = TaxPayableIgst
            drt1("IntegratedTax") = Val(dt17.Rows(0).Item("IGSTAMT").ToString)
            drt1("CentralTax") = 0
            drt1("StateTax") = 0
            drt1("Cess") = 0
            ' The layout is payable|IGST|CGST|SGST|cess. The payable figure is joined unrounded
            ' here, unlike the two-decimal values in sections 3 and 4.
            pdt19 = TaxPayableIgst & "|" & Val(dt17.Rows(0).Item("IGSTAMT").ToString) & "|" & 0 & "|" & 0 & "|" & 0
        Else
            drt1("Description") = "Integrated Tax"
            drt1("TaxPayable") = TaxPayableIgst
            drt1("IntegratedTax") = 0
            drt1("CentralTax") = 0
            drt1("StateTax") = 0
            drt1("Cess") = 0
            pdt19 = TaxPayableIgst & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
        End If
        drdr("6-1-A") = pdt19
        ' Central tax uses gsttype 2 and puts its debit sum in the third slot, giving
        ' payable|0|CGST|0|0.
        dt17 = pmsFillTable("select sum(dramount) as CGSTAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=2) and acctype='Dr' and voucherdetail.mdate between #" & Format(dtf, "MM\/dd\/yyyy") & "# and #" & Format(dtt, "MM\/dd\/yyyy") & "#", cn)
        If dt17.Rows.Count > 0 Then
            drt1("Description") = "Central Tax"
            drt1("TaxPayable") = TaxPayableCgst
            drt1("IntegratedTax") = 0
            drt1("CentralTax") = Val(dt17.Rows(0).Item("CGSTAMT").ToString)
            drt1("StateTax") = 0
            drt1("Cess") = 0
            pdt20 = TaxPayableCgst & "|" & 0 & "|" & Val(dt17.Rows(0).Item("CGSTAMT").ToString) & "|" & 0 & "|" & 0
        Else
            drt1("Description") = "Central Tax"
            drt1("TaxPayable") = TaxPayableCgst
            drt1("IntegratedTax") = 0
            drt1("CentralTax") = 0
            drt1("StateTax") = 0
            drt1("Cess") = 0
            pdt20 = TaxPayableCgst & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
        End If
        drdr("6-1-B") = pdt20
        ' State/UT tax uses gsttype 0 and puts its debit sum in the fourth slot, giving
        ' payable|0|0|SGST|0.
        dt17 = pmsFillTable("select sum(dramount) as SGSTAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=0) and acctype='Dr' and voucherdetail.mdate between #" & Format(dtf, "MM\/dd\/yyyy") & "# and #" & Format(dtt, "MM\/dd\/yyyy") & "#", cn)
        If dt17.Rows.Count > 0 Then
            drt1("Description") = "State/UT Tax"
            drt1("TaxPayable") = TaxPayableSgst
            drt1("IntegratedTax") = 0
            drt1("CentralTax") = 0
            drt1("StateTax") = Val(dt17.Rows(0).Item("SGSTAMT").ToString)
            drt1("Cess") = 0
            pdt21 = TaxPayableSgst & "|" & 0 & "|" & 0 & "|" & Val(dt17.Rows(0).Item("SGSTAMT").ToString) & "|" & 0
        Else
            drt1("Description") = "State/UT Tax"
            drt1("TaxPayable") = TaxPayableSgst
            drt1("IntegratedTax") = 0
            drt1("CentralTax") = 0
            drt1("StateTax") = 0
            drt1("Cess") = 0
            pdt21 = TaxPayableSgst & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
        End If
        drdr("6-1-C") = pdt21
        ' Cess uses gsttype 4 and puts its debit sum in the fifth slot, giving payable|0|0|0|cess.
        dt17 = pmsFillTable("select sum(dramount) as CESSAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=4) and acctype='Dr' and voucherdetail.mdate between #" & Format(dtf, "MM\/dd\/yyyy") & "# and #" & Format(dtt, "MM\/dd\/yyyy") & "#", cn)
        If dt17.Rows.Count > 0 Then
            drt1("Description") = "Cess"
            drt1("TaxPayable") = TaxPayableCess
            drt1("IntegratedTax") = 0
            drt1("CentralTax") = 0
            drt1("StateTax") = 0
            drt1("Cess") = Val(dt17.Rows(0).Item("CESSAMT").ToString)
            pdt22 = TaxPayableCess & "|" & 0 & "|" & 0 & "|" & 0 & "|" & Val(dt17.Rows(0).Item("CESSAMT").ToString)
        Else
            drt1("Description") = "Cess"
            drt1("TaxPayable") = TaxPayableCess
            drt1("IntegratedTax") = 0
            drt1("CentralTax") = 0
            drt1("StateTax") = 0
            drt1("Cess") = 0
            pdt22 = TaxPayableCess & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
        End If
        drdr("6-1-D") = pdt22
        ' Cells 6-2A and 6-2B are never assigned, so they stay unset in the row passed on.
        dr.Rows.Add(drdr)
        ' Only the flat field row and the 3.2 type table are passed to the preview.
        RG_Gstr3BPreview(dr, dta_type)
        ' The month shown comes from dtp1, not from cdt1 or cdt2.
        frm.lblGSTR.Text = "GSTR-3 (" & Rptname & ") [" & Format(frm.dtp1.Value.Date, "MMM yyyy") & "]"
        ' Clears the status text set at the start now that the preview has been shown.
        frm.lblProcess.Text = ""
        frm.lblSheetName.Text = Rptname
        ' For "All" the buttons are disabled and their Tag cleared. For any other name both
        ' buttons carry the Tag "GSTR3".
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
        ' Because errors resume at the next statement, this line still runs after an earlier
        ' failure and releases the connection.
        cn.Dispose()
    End Sub

End Module
