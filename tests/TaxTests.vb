''' <summary>
''' xUnit tests that pin down the GST tax calculation in mdlCommon, a few lookup helpers and the HSN
''' bill-wise GSTR-1 grid. Plans and Structures build fresh in-memory tables for each call, so a
''' test can change one plan row without affecting other tests. Tax passes them to pmsCalTaxAmt and
''' returns the tax amount together with the breakup string, which the call fills through its
''' argument. The HSN test instead builds a database through the GstFormsTests helpers and reads the
''' rows of the form's grid.
''' </summary>
Public Class TaxTests

    ' Tax plans as "Auto GST Tax Creation" makes them: GST18% = SGST 9 (account 101, orderby 1) +
    ' CGST 9 (102, orderby 2); IGST18% = IGST 18 (103). TaxOnRate 1, CalculateOn 2, afterbefore 1.
    Private Shared Function Plans() As DataTable
        Dim dt As New DataTable
        For Each c As String In {"taxname", "account", "percent", "taxsur", "afterbefore", "orderby", "TaxOnRate", "TaxOnFree", "CalculateOn", "LessPerOnAmt", "TAXINQTY", "InclusiveInSaleRate", "InclusiveInMrp"}
            ' taxname is String, the two Inclusive flags and TaxOnFree are Boolean, and every
            ' other column is Double.
            dt.Columns.Add(c, If(c = "taxname", GetType(String), If(c.StartsWith("Inclusive") Or c = "TaxOnFree", GetType(Boolean), GetType(Double))))
        Next
        AddPlan(dt, "GST18%", 101, 9, 1) : AddPlan(dt, "GST18%", 102, 9, 2)
        AddPlan(dt, "IGST18%", 103, 18, 1)
        Return dt
    End Function

    Private Shared Function AddPlan(dt As DataTable, name As String, acc As Integer, pct As Double, order As Integer) As DataRow
        ' The values follow the column order: taxsur 1, afterbefore 1, TaxOnRate 1, TaxOnFree
        ' False, CalculateOn 2, and LessPerOnAmt and TAXINQTY both 0.
        Return dt.Rows.Add(name, acc, pct, 1, 1, order, 1, False, 2, 0, 0, False, False)
    End Function

    Private Shared Function Structures() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("AccountNo", GetType(Integer)) : dt.Columns.Add("GSTTYPE", GetType(Integer)) : dt.Columns.Add("StructureName", GetType(String))
        ' The GSTTYPE values 0, 2 and 1 come back as the sixth field of each breakup entry.
        dt.Rows.Add(101, 0, "SGST") : dt.Rows.Add(102, 2, "CGST") : dt.Rows.Add(103, 1, "IGST")
        Return dt
    End Function

    Private Shared Function Tax(plans As DataTable, plan As String, qty As Double, rate As Double, Optional mrp As Double = 0, Optional free As Double = 0, Optional discPer As Double = 0, Optional discAmt As Double = 0) As Tuple(Of Double, String)
        Dim breakup As String = ""
        Dim amt As Double = mdlCommon.pmsCalTaxAmt(Nothing, plan, qty, rate, mrp, free, discPer, 0, 0, 0, discAmt, breakup, plans, Structures(), "PMS", 0, Nothing)
        Return Tuple.Create(amt, breakup)
    End Function

    <Fact>
    Public Sub IntraStatePlan_SplitsIntoSgstAndCgst_InterStatePlan_IsOneIgstEntry()
        Dim intra = Tax(Plans(), "GST18%", 10, 100)
        Assert.Equal(180.0, intra.Item1)
        ' Each entry reads taxable;percent;tax;account;structure;GSTTYPE;LessPerOnAmt;0. Entries
        ' are joined by "|PMS|", which matches the module name passed in. Here 10 × 100 = 1000,
        ' and 9% of 1000 = 90 for each half.
        Assert.Equal("1000;9;90;101;SGST;0;0;0|PMS|1000;9;90;102;CGST;2;0;0", intra.Item2)
        Dim inter = Tax(Plans(), "IGST18%", 10, 100)
        Assert.Equal(180.0, inter.Item1)
        Assert.Equal("1000;18;180;103;IGST;1;0;0", inter.Item2)
        ' The dorlelio name gives the same result; an unknown plan gives no tax and no breakup.
        Dim s As String = ""
        Assert.Equal(180.0, mdlCommon.dorlelioCalTaxAmt(Nothing, "IGST18%", 10, 100, 0, 0, 0, 0, 0, 0, 0, s, Plans(), Structures(), "DORLELIO", 0, Nothing))
        Assert.Equal(0.0, Tax(Plans(), "GST99%", 10, 100).Item1)
        Assert.Equal("", Tax(Plans(), "GST99%", 10, 100).Item2)
    End Sub

    <Fact>
    Public Sub Discounts_ComeOffBeforeTax_OnlyWhenAfterBeforeIsSet()
        ' 10% of 1000 plus 50 rupees: taxed on 850.
        Dim t = Tax(Plans(), "IGST18%", 10, 100, discPer:=10, discAmt:=50)
        ' The discounts are 10% of 1000 = 100, plus 50, leaving a base of 850. 18% of 850 = 153.
        Assert.Equal(153.0, t.Item1)
        Assert.StartsWith("850;18;153;", t.Item2)
        Dim before As DataTable = Plans()
        ' Rows(2) is the IGST row. With afterbefore 0 the discounts are ignored and the tax is
        ' taken on the full 1000.
        before.Rows(2)("afterbefore") = 0
        Assert.Equal(180.0, Tax(before, "IGST18%", 10, 100, discPer:=10, discAmt:=50).Item1)
    End Sub

    <Fact>
    Public Sub FreeQuantity_IsTaxedOnlyWithTaxOnFree()
        Assert.Equal(180.0, Tax(Plans(), "IGST18%", 10, 100, free:=2).Item1)
        Dim onFree As DataTable = Plans()
        onFree.Rows(2)("TaxOnFree") = True
        ' With TaxOnFree set, the 2 free units join the base: 12 × 100 = 1200, and 18% of 1200 =
        ' 216.
        Assert.Equal(216.0, Tax(onFree, "IGST18%", 10, 100, free:=2).Item1)
    End Sub

    <Fact>
    Public Sub InclusiveRates_AreBroughtBackToTheValueBeforeTax()
        ' Sale rate 118 including 9% + 9%: taxable 100, tax 18.
        Dim incl As DataTable = Plans()
        ' Both halves of the plan are marked inclusive, so 118 / 1.18 = 100 is the taxable value
        ' and each 9% half gives 9.
        incl.Rows(0)("InclusiveInSaleRate") = True : incl.Rows(1)("InclusiveInSaleRate") = True
        Dim t = Tax(incl, "GST18%", 1, 118)
        Assert.Equal(18.0, t.Item1)
        Assert.Equal("100;9;9;101;SGST;0;0;0|PMS|100;9;9;102;CGST;2;0;0", t.Item2)
        ' TaxOnRate 3: the MRP holds the row's own percent (MRP 118 at 18% gives 100).
        Dim onMrp As DataTable = Plans()
        onMrp.Rows(2)("TaxOnRate") = 3
        Assert.Equal(18.0, Tax(onMrp, "IGST18%", 1, 90, mrp:=118).Item1)
    End Sub

    <Fact>
    Public Sub LessPerOnAmt_ReducesTheBase_AndIsField6OfTheBreakup()
        Dim less As DataTable = Plans()
        ' The base loses 35% first: 1000 − 350 = 650, and 18% of 650 = 117.
        less.Rows(2)("LessPerOnAmt") = 35
        Dim t = Tax(less, "IGST18%", 10, 100)
        Assert.Equal(117.0, t.Item1)
        Assert.Equal("650;18;117;103;IGST;1;35;0", t.Item2)
    End Sub

    <Fact>
    Public Sub Lookups_PartyName_UnitCode_SaleRate()
        Dim party As New DataTable
        party.Columns.Add("pcode", GetType(Integer)) : party.Columns.Add("pname", GetType(String))
        party.Rows.Add(101, "SGST9%")
        Assert.Equal("SGST9%", mdlCommon.asFilterParty(party, 101))
        Assert.Equal("", mdlCommon.asFilterParty(party, 999))

        Assert.Equal("KGS-KILOGRAMS", mdlCommon.findstr("Kg"))
        Assert.Equal("NOS-NUMBERS", mdlCommon.MR_findstr("nos"))
        ' Only the code before the "-" is compared.
        Assert.Equal("PCS", Split(mdlCommon.MR_findstrEWay("Pcs."), "-")(0))
        ' A unit that isn't recognised falls back to OTH-OTHERS.
        Assert.Equal("OTH-OTHERS", mdlCommon.findstr("Barrel-ish"))

        ' The original rate counts only on a scheme-wise plan.
        Dim plan As New DataTable
        plan.Columns.Add("schemewisetaxplan", GetType(Integer))
        plan.Rows.Add(0)
        Assert.Equal(100.0, mdlCommon.RG_GetSaleRate(Nothing, 120, 100, plan))
        plan.Rows.Add(1)
        ' After a second row with 1 is added, the original rate of 120 is returned instead of the
        ' rate of 100.
        Assert.Equal(120.0, mdlCommon.RG_GetSaleRate(Nothing, 120, 100, plan))
    End Sub

    <Fact>
    Public Sub HsnBillWise_ShowsTaxPerLine_ForIntraAndInterStatePlans()
        GstFormsTests.NewGstDatabase()
        GstFormsTests.AddTwoInvoices()
        Using frm As New frmGSTNew, answers As New GstFormsTests.DialogAnswers()
            frm.Show()
            mdlGSTR.GSTR1_HSNBILLWISE(frm)
            ' Skip(1) drops the first column. Appending "" turns empty cells into blank text, so
            ' blank tax columns show up as empty fields between pipes.
            Dim lines = frm.dg.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Skip(1).Select(Function(c) c.Value & ""))).ToList()
            ' INV NO | PARTY | QTY | TAXABLE | IGST | CGST | SGST | CESS
            Assert.Contains("S1|Local Buyer|10|1000||90|90|", lines)
            Assert.Contains("S2|Outside Buyer|20|2000|360|||", lines)
        End Using
    End Sub

End Class
