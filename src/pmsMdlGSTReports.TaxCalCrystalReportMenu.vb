' Works out the tax on one invoice line from a named tax plan, and offers a menu that sends a date
' range to one of several GST report routines. TaxCal reads the plan rows over its own OleDb
' connection and closes it before any arithmetic. It then carries running totals from row to row,
' so later rows can be charged on tax already added. MR_GSTREPORT sets the shared P_Dt1 and P_Dt2
' date strings, shows a selection grid and calls the report routine for the ticked code.
' B2B_REPORT opens a fresh connection for MR_B2B_REPORT and closes it once that call returns.
Imports System.Data.OleDb
Imports CrystalDecisions.Shared

Imports CrystalDecisions.CrystalReports.Engine
Imports Newtonsoft.Json
Partial Module pmsMdlGSTReports


    ''' <summary>
    ''' Returns the tax for one invoice line by walking the plan's rows in orderby order, so each
    ''' row can build on the tax of the rows before it. With acname &gt; 0 it returns only that
    ''' account's share. It returns Nothing when the plan has no rows, and also when an error
    ''' occurs, after saying it.
    ''' </summary>
    Public Function TaxCal(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Double, ByVal acname As Integer, ByVal ddd As Double, ByVal RsDis As Double, Optional ByVal Actualrate As Double = 0, Optional ByVal KotAmt As Double = 0, Optional ByVal jkonamt As Double = 0) As Object

        ' Any runtime error jumps to errHandler, which shows the message and leaves the function
        ' without a value, so callers get Nothing.
        On Error GoTo errHandler

        Dim cn As OleDbConnection = New OleDbConnection
        pmsOpenConnection(cn)

        Dim Amt As Double
        Dim amt8 As Double
        Dim AllTaxAmount As Double
        Dim dsTaxPlan As Double
        Dim AfterBefore As Double
        Dim TaxRatio As Double
        Dim LessPer As Double
        Dim TaxOnFree As Double
        Dim DeductTax1 As Double
        Dim Dis2 As Double
        Dim tmpvalue As Double
        Dim taxamt As Double

        Dim PlusOnAmt1 As Double
        Dim PlusOnAmt3 As Double

        Dim IncludeTax As Boolean
        Dim Presentage As Double
        Dim AddTaxAmt1 As Double
        Dim PlusOnAmt As Double
        Dim selectstring As String = ""
        Dim dtTaxPlan As New DataTable
        Dim dtTaxTran As New DataTable
        Dim ZeroTaxAcCheck As Integer
        Dim miscamt As Double
        Dim netamtwithtax As Double
        Dim netamtwithouttax As Double
        Dim chargablekot As Double
        netamtwithouttax = 0
        miscamt = 0
        AllTaxAmount = 0
        AddTaxAmt1 = 0

        ' The orderby sort matters because the totals built by one row feed the bases of the rows
        ' after it.
        selectstring = "select taxplan.* from taxplan where (taxname = ?) order by orderby"
        Dim cmdTaxPlan As New OleDbCommand(selectstring, cn)
        cmdTaxPlan.Parameters.AddWithValue("@taxname", TaxPlan1.Trim())
        Dim adpTaxPlan As New OleDbDataAdapter(cmdTaxPlan)
        adpTaxPlan.Fill(dtTaxPlan)
        ' The connection is only needed for the fill; the rest of the calculation works on the
        ' in-memory table.
        cn.Close()
        If dtTaxPlan.Rows.Count <= 0 Then Exit Function
        ' An account that appears on no row of the plan gives 0 at once, rather than Nothing, so
        ' callers can tell an untaxed account from an empty plan.
        If acname > 0 Then
            ZeroTaxAcCheck = 0
            If dtTaxPlan.Rows.Count > 0 Then
                For i As Integer = 0 To dtTaxPlan.Rows.Count - 1
                    If dtTaxPlan.Rows(i)("account") = acname Then
                        ZeroTaxAcCheck = ZeroTaxAcCheck + 1
                    End If
                Next
            End If
            If ZeroTaxAcCheck = 0 Then Return 0
        End If
        ' The actual rate replaces Rate1 only if at least one row has a positive
        ' schemewisetaxplan; otherwise the passed rate stands.
        If Actualrate > 0 Then
            IncludeTax = False
            For p As Integer = 0 To dtTaxPlan.Rows.Count - 1
                If txcNum(dtTaxPlan.Rows(p)("schemewisetaxplan")) > 0 Then
                    IncludeTax = True
                    Exit For
                End If

            Next
            If IncludeTax = True Then
                Rate1 = Actualrate
            End If
        End If
        Dim Stockincludetaxqty As New ArrayList
        Stockincludetaxqty.Clear()
        Dim Stockincludetaxqty1 As Double = 0
        ' Each row reads its settings with DBNull treated as 0, then sets a base amount, adjusts
        ' it and adds its tax to the running totals.
        For i As Integer = 0 To dtTaxPlan.Rows.Count - 1

            If IsDBNull(dtTaxPlan.Rows(i)("TaxInQty")) = False Then
                Stockincludetaxqty1 = dtTaxPlan.Rows(i)("TaxInQty")
            Else
                Stockincludetaxqty1 = 0
            End If

            If IsDBNull(dtTaxPlan.Rows(i)("taxsur")) = False Then
                dsTaxPlan = dtTaxPlan.Rows(i)("taxsur")
            Else
                dsTaxPlan = 0
            End If
            If IsDBNull(dtTaxPlan.Rows(i)("afterbefore")) = False Then
                AfterBefore = dtTaxPlan.Rows(i)("afterbefore")
            Else
                AfterBefore = 0
            End If
            If IsDBNull(dtTaxPlan.Rows(i)("taxonrate")) = False Then
                TaxRatio = dtTaxPlan.Rows(i)("taxonrate")
            Else
                TaxRatio = 0
            End If
            If IsDBNull(dtTaxPlan.Rows(i)("taxonfree")) = False Then
                TaxOnFree = dtTaxPlan.Rows(i)("taxonfree")
            Else
                TaxOnFree = 0
            End If
            If IsDBNull(dtTaxPlan.Rows(i)("calculateon")) = False Then
                PlusOnAmt = dtTaxPlan.Rows(i)("calculateon")
            Else
                PlusOnAmt = 0
            End If
            If IsDBNull(dtTaxPlan.Rows(i)("LessPerOnAmt")) = False Then
                LessPer = dtTaxPlan.Rows(i)("LessPerOnAmt")
            Else
                LessPer = 0
            End If

            ' Mode 1 taxes on rate times quantity, adding free goods when taxonfree is non-zero. A
            ' positive ddd is taken as the discount outright; otherwise it is a percent of the
            ' amount. For example, rate 50, quantity 10 and Dis1 5 give 500 with a discount of
            ' 25.00, and RsDis is then added on top.
            If TaxRatio = 1 Then
                If TaxOnFree = 0 Then
                    Amt = Rate1 * Qty1
                    amt8 = Rate1 * Qty1
                Else
                    Amt = Rate1 * (Qty1 + Free1)
                    amt8 = Rate1 * (Qty1 + Free1)

                End If

                If ddd > 0 Then
                    Dis2 = ddd

                Else
                    Dis2 = Format((amt8 * Dis1 / 100), "#########0.00")

                End If
                If RsDis > 0 Then
                    Dis2 = Dis2 + RsDis
                End If

            ElseIf TaxRatio = 2 Then
                'force mrp
                If TaxOnFree = 0 Then
                    Amt = Mrp1 * Qty1
                Else
                    Amt = Mrp1 * (Qty1 + Free1)
                End If
                ' Mode 2 taxes on MRP times quantity with no discount.
                Dis2 = 0
            ElseIf TaxRatio = 3 Then
                'include tax
                If TaxOnFree = 0 Then
                    ' Mode 3 takes the tax out of an MRP that includes it: at 12 percent, 100 /
                    ' 112 * 112 * 1 gives a base of 100. When taxonrate matches no mode, Amt and
                    ' Dis2 keep the values from the previous row.
                    Amt = 100 / (100 + Val(dtTaxPlan.Rows(i)("percent"))) * Mrp1 * Qty1
                Else
                    Amt = 100 / (100 + Val(dtTaxPlan.Rows(i)("percent"))) * Mrp1 * (Qty1 + Free1)
                End If
                Dis2 = 0
            End If
            ' calculateon picks how earlier tax enters the base. With 2 it does not. With 3 it
            ' uses AddTaxAmt1, which is added when taxsur is 1 and becomes the whole base when
            ' taxsur is 2. Any other value adds all tax so far, which gives tax on tax.
            If PlusOnAmt = 2 Then
                'on without tax
                Amt = Amt
            ElseIf PlusOnAmt = 3 And dsTaxPlan = 1 Then
                Amt = Amt + AddTaxAmt1
            ElseIf PlusOnAmt = 3 And dsTaxPlan = 2 Then
                Amt = AddTaxAmt1
            Else
                Amt = Amt + AllTaxAmount
            End If
            ''''''''''''''''''Less Per''''''''''''''''''
            If LessPer <> 0 Then
                ' LessPerOnAmt cuts the base by a percent, so 1000 with 10 gives 900.
                Amt = Amt - (Amt * LessPer / 100)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''
            ' addl calculate
            If TaxRatio = 1 Then
                If Not Addl = 0 Then
                    ' The per-unit additional amount is added only in rate mode.
                    Amt = Amt + (Addl * Qty1)
                End If
            End If
            If Presentage > 0 Then
                Dis2 = Dis2 - (Dis2 * Presentage / 100)
            End If
            PlusOnAmt1 = 0
            taxamt = 0
            ' A showkot value of 2 adds KotAmt to the chargeable base for this row only.
            If txcNum(dtTaxPlan.Rows(i)("showkot")) = 2 Then
                chargablekot = Amt + KotAmt
                tmpvalue = chargablekot
            Else
                chargablekot = Amt
                tmpvalue = chargablekot
            End If
            ' A taxsur of 2 replaces the base with a running total picked by calculateon. These
            ' are the first tax total for 2, AddTaxAmt1 for 3, and the net amount with tax for any
            ' other value.
            If dtTaxPlan.Rows(i)("taxsur") = 2 Then
                If PlusOnAmt = 2 Then
                    tmpvalue = netamtwithouttax
                ElseIf PlusOnAmt = 3 Then
                    tmpvalue = AddTaxAmt1
                Else
                    tmpvalue = netamtwithtax
                End If

            End If
            ' An afterbefore of 1 charges the percent on the base less the discount; any other
            ' value charges it on the full base.
            If dtTaxPlan.Rows(i)("afterbefore") = 1 Then
                If dtTaxPlan.Rows(i)("taxsur") = 3 Then
                    ' A taxsur of 3 subtracts this row's charge from chargablekot. It collects the
                    ' charge in PlusOnAmt3 and never adds it to the tax list or to taxamt, so the
                    ' row adds nothing to the returned total.
                    PlusOnAmt1 = (netamtwithtax - PlusOnAmt1) + (((tmpvalue - Dis2) * dtTaxPlan.Rows(i)("percent")) / 100)
                    PlusOnAmt3 = PlusOnAmt3 + (((tmpvalue - Dis2) * dtTaxPlan.Rows(i)("percent")) / 100)
                    chargablekot = chargablekot - (((tmpvalue - Dis2) * dtTaxPlan.Rows(i)("percent")) / 100)
                Else
                    ' A TaxInQty of zero means a percent tax. A non-zero TaxInQty charges a fixed
                    ' amount per unit instead, so quantity 10 at 2 gives 20.
                    If Val(CStr(Stockincludetaxqty1)) = 0 Then
                        netamtwithtax = (netamtwithtax - PlusOnAmt1) + ((((tmpvalue - Dis2)) * dtTaxPlan.Rows(i)("percent")) / 100)
                        AllTaxAmount = AllTaxAmount + ((tmpvalue - Dis2) * dtTaxPlan.Rows(i)("percent")) / 100
                        taxamt = ((tmpvalue - Dis2) * dtTaxPlan.Rows(i)("percent")) / 100
                        Stockincludetaxqty.Add(taxamt)

                        chargablekot = chargablekot + ((((tmpvalue - Dis2)) * dtTaxPlan.Rows(i)("percent")) / 100)
                    Else
                        netamtwithtax = (netamtwithtax - PlusOnAmt1) + ((Qty1 * dtTaxPlan.Rows(i)("TAXINQTY")))
                        AllTaxAmount = AllTaxAmount + (Qty1 * dtTaxPlan.Rows(i)("TAXINQTY"))
                        taxamt = (Qty1 * dtTaxPlan.Rows(i)("TAXINQTY"))
                        Stockincludetaxqty.Add(taxamt)

                        chargablekot = chargablekot + (Qty1 * dtTaxPlan.Rows(i)("TAXINQTY"))
                    End If
                End If

            Else
                If dtTaxPlan.Rows(i)("taxsur") = 3 Then
                    PlusOnAmt1 = (netamtwithtax - PlusOnAmt1) + (((tmpvalue - Dis2) * dtTaxPlan.Rows(i)("percent")) / 100)
                    PlusOnAmt3 = PlusOnAmt3 + (((tmpvalue - Dis2) * dtTaxPlan.Rows(i)("percent")) / 100)
                    chargablekot = chargablekot - (((tmpvalue - Dis2) * dtTaxPlan.Rows(i)("percent")) / 100)
                Else
                    If Val(CStr(Stockincludetaxqty1)) = 0 Then
                        netamtwithtax = (netamtwithtax - PlusOnAmt1) + ((tmpvalue * dtTaxPlan.Rows(i)("percent")) / 100)
                        AllTaxAmount = AllTaxAmount + ((tmpvalue * dtTaxPlan.Rows(i)("percent")) / 100)
                        taxamt = ((tmpvalue * dtTaxPlan.Rows(i)("percent")) / 100)
                        Stockincludetaxqty.Add(taxamt)
                        chargablekot = chargablekot + ((tmpvalue * dtTaxPlan.Rows(i)("percent")) / 100)

                    Else
                        netamtwithtax = (netamtwithtax - PlusOnAmt1) + ((Qty1 * dtTaxPlan.Rows(i)("TAXINQTY")))
                        AllTaxAmount = AllTaxAmount + (Qty1 * dtTaxPlan.Rows(i)("TAXINQTY"))
                        taxamt = (Qty1 * dtTaxPlan.Rows(i)("TAXINQTY"))
                        Stockincludetaxqty.Add(taxamt)
                        chargablekot = chargablekot + (Qty1 * dtTaxPlan.Rows(i)("TAXINQTY"))
                    End If

                End If
            End If
            ' netamtwithouttax is set once, at the first row that leaves a non-zero tax total, and
            ' later rows keep that value.
            If netamtwithouttax = 0 Then
                netamtwithouttax = AllTaxAmount
            End If
            ' AddTaxAmt1 follows the total except on rows calculated on it, so those rows see the
            ' total as it stood before them.
            If PlusOnAmt <> 3 Then
                AddTaxAmt1 = AllTaxAmount
            End If
            If dtTaxPlan.Rows(i)("taxsur") = 1 Then
                tmpvalue = chargablekot
            Else
                If dtTaxPlan.Rows(i)("taxsur") = 3 Then
                    tmpvalue = chargablekot

                End If
            End If


            ' Only rows booked to the requested account add their tax to miscamt.
            If dtTaxPlan.Rows(i)("account") = acname Then
                miscamt = miscamt + taxamt
            End If
            ' The round trip through Format keeps up to six decimals, which stops tiny
            ' floating-point residue from building up across rows.
            AllTaxAmount = Val(Format(AllTaxAmount, "#########0.00####"))
        Next i


        If acname > 0 Then
            ' For one account, the value is set here and the code falls through the resets below
            ' to Exit Function, which returns miscamt.
            TaxCal = Val(miscamt)
        Else
            For i As Integer = 0 To Stockincludetaxqty.Count - 1
                ' Each row's tax is rounded to two decimals before it is summed, so entries of
                ' 12.344 and 6.106 give 12.34 plus 6.11, which is 18.45.
                DeductTax1 = DeductTax1 + Val(Format(Val(Stockincludetaxqty(i)), "########0.00"))
            Next
            Return DeductTax1
        End If


        '''''''''''''''''''''''''''''''''
        netamtwithtax = 0
        tmpvalue = 0
        taxamt = 0
        Dis2 = 0
        amt8 = 0
        Amt = 0
        LessPer = 0
        PlusOnAmt = 0
        PlusOnAmt1 = 0
        TaxOnFree = 0
        IncludeTax = False
        Stockincludetaxqty1 = 0
        TaxRatio = 0
        AfterBefore = 0
        dsTaxPlan = 0
        ZeroTaxAcCheck = 0
        AddTaxAmt1 = 0
        miscamt = 0
        PlusOnAmt3 = 0
        AllTaxAmount = 0
        chargablekot = 0
        netamtwithouttax = 0
        selectstring = Nothing
        dtTaxPlan = Nothing
        Exit Function
errHandler:
        ' The connection is closed again here because the error may have happened before the close
        ' that follows the fill.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        cn.Close()
        Exit Function


    End Function

    Public Sub MR_GSTREPORT(ByVal Fromdate As Date, ByVal todate As Date)

        ' Resume Next lets a failure in any step, including the chosen report, pass without a
        ' message.
        On Error Resume Next
        Dim cn As OleDbConnection = New OleDbConnection
        pmsOpenConnection(cn)


        ' The escaped slashes keep a literal slash in the shared date strings, whatever the
        ' regional date separator is.
        P_Dt1 = Format(Fromdate, "yyyy\/MM\/dd")
        P_Dt2 = Format(todate, "yyyy\/MM\/dd")

        Dim MRglWidth As Double = 570

        Dim MRcaption As String
        Dim MRheader As String
        Dim MRfieldWidth As String
        Dim MRArrData As String
        Dim ssd As String = ""
        Dim K As Integer = 0
        Dim i As Long = 0
        Dim cnt As Integer = 0

        Dim adp As New OleDbDataAdapter


        ' The header and data strings set up a grid with a tick column and one row for each report
        ' code.
        MRheader = "|SL|B2B,B2CL,B2CS,CDNR,AT,TAXP"
        MRcaption = "Select"
        MRfieldWidth = "1000,800"
        MRArrData = "1,1"

        Call JK_LoadCusparty(MRheader, 1, MRcaption, MRfieldWidth, MRArrData, 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
        cn.Close()
        ' If the selection form reports it was closed, no report runs.
        If JK_FrmCusparty.JK_Close Then Exit Sub

        ' When more than one row is ticked, the last ticked row wins. The code is upper-cased
        ' before the comparison below.
        For K = 0 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
            If JK_FrmCusparty.DataGridView1.Rows(K).Cells(0).Value = True Then
                ssd = UCase(JK_FrmCusparty.DataGridView1.Rows(K).Cells(1).Value)
            End If
        Next K
        JK_FrmCusparty.Close()

        ' Each code sends the same date range to its own report routine. An unticked grid or an
        ' unknown code runs nothing.
        If ssd = "B2B" Then
            Call B2B_REPORT(Fromdate, todate)
        ElseIf ssd = "B2CL" Then
            Call B2CL_REPORT(Fromdate, todate)
        ElseIf ssd = "B2CS" Then
            Call B2CS_REPORT(Fromdate, todate)
        ElseIf ssd = "CDNR" Then
            Call CDNR_REPORT(Fromdate, todate)
        ElseIf ssd = "AT" Then
            Call AT_REPORT(Fromdate, todate)
        ElseIf ssd = "TAXP" Then
            Call TAXP_REPORT(Fromdate, todate)

        Else
            MRcaption = Nothing
            MRheader = Nothing
            MRfieldWidth = Nothing
            MRArrData = Nothing
        End If
        Exit Sub
    End Sub
    ''' <summary>
    ''' The parameters have no type, so they arrive as Object and go to MR_B2B_REPORT unchanged.
    ''' </summary>
    Public Sub B2B_REPORT(Fromdate, todate)

        ' With Resume Next in force, the connection is still closed even if the report call fails.
        On Error Resume Next
        Dim cn As OleDbConnection = New OleDbConnection
        pmsOpenConnection(cn)
        MR_B2B_REPORT(Fromdate, todate, cn)
        cn.Close()
        Exit Sub
    End Sub



End Module
