' Builds the GSTR-3B summary for a tax period and hands it to a preview. It first checks three
' tax-account tables to decide between the old and new style, asking the user when that is not
' settled, and then collects the date range and credit-note options. The form's outward builder
' runs first, and sections 3.1, 3.2 and 4(3)/4(4) are summed with DataTable.Compute from dsGSTR1's
' SaleTable. The inward builder then runs, and section 4(5) and section 5 are read from dsGSTR2's
' PurchaseTable, while 4-B2 and 6.1 are queried straight from the database. Every JSON field is
' written as a pipe-delimited string into one row of dtGSTR3B3_1, and that row goes to
' RG_Gstr3BPreview together with the interstate table.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports brimeRa.JK_ModCommonForAll
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Partial Module mdlGSTR
    ''' <summary>
    ''' frm is late-bound under Option Strict Off. It must expose the labels, buttons and dtp1 used
    ''' here, along with the four builder methods called below. Rptname "All" also turns off the
    ''' export buttons at the end.
    ''' </summary>
    Public Sub GSTR3_GSTR3BReport(ByVal frm As Object, ByVal Rptname As String)
        ' A failing statement, such as a failed query or Compute, ends the report with its message
        ' and closes the connection; no preview is shown.
        On Error GoTo DataFailed
        ' The connection opened by pmsOpenConnection is closed and disposed on every way out of
        ' this sub: a cancelled date dialog, a closed selection form, the jump to settings, the
        ' normal end and the error handler.
        Dim CN As New OleDbConnection
        ' These are filled only in the new-style branch, where they describe the two credit-note
        ' entries passed to JK_LoadCusparty.
        Dim atext, aheading, acolwid, acolalign As Object
        pmsOpenConnection(CN)

        frm.lblProcess.Text = "Prepairing GSTR-3B Report ..."
        ' DoEvents lets the label repaint before the long queries start.
        Application.DoEvents()
        frm.btnCRReport.Enabled = True : frm.btnSync.Enabled = True
        Dim DateFrom, DateTo As Date
        DateFrom = New DateTime : DateTo = New DateTime
        ' rCount decides the style: 1 runs the old-style builders and 2 the new-style ones. Any
        ' other value skips both builder calls.
        Dim rCount As Integer = 1
        Dim lpFlag As Boolean = False
        Dim lpGSTR1 As Integer = 0
        Dim lpPut As Integer = 0
        Dim lpCredit As Integer = 0
        Dim Supplies As Integer = 0
        Dim dt3 As DataTable : Dim TaxI, TaxC, TaxS, TaxCess As Double
        Dim CrbpT As String
        Dim taxni As DataTable

        ' Each of the three checks sets its flag to 1 when MR_PMSCheckTable returns False for the
        ' named table. msg is set back to True before every call.
        Dim MainTbl As String = "Sale_TaxAc"
        Dim dbname As String = CN.ConnectionString.ToString
        Dim msg As Boolean = True
        lpFlag = MR_PMSCheckTable(MainTbl, dbname, msg)
        If lpFlag = False Then
            lpGSTR1 = 1
        End If
        ' The two variable names swap roles here, but the argument order stays the same: table
        ' name first, connection string second.
        dbname = "Tout_TaxAc"
        MainTbl = CN.ConnectionString.ToString
        msg = True
        lpFlag = MR_PMSCheckTable(dbname, MainTbl, msg)
        If lpFlag = False Then
            lpPut = 1
        End If
        MainTbl = "Credit_TaxAc"
        dbname = CN.ConnectionString.ToString
        msg = True
        lpFlag = MR_PMSCheckTable(MainTbl, dbname, msg)
        If lpFlag = False Then
            lpCredit = 1
        End If

        ' The old style is forced without a prompt only when all three checks returned False.
        ' Example: if the Credit_TaxAc check returns True, lpCredit stays 0 and the pop-up's
        ' return value decides rCount.
        If lpGSTR1 = 1 And lpPut = 1 And lpCredit = 1 Then
            Supplies = 1

        End If
        If Supplies <> 1 Then

            Supplies = AS_LoadPopUp_081011(AS_enmPopUpOption.OptionNew, "GST REPORT", "GST REPORT STYLE", "&Old GSTR-3B", "&New GSTR-3B", True, True, 1, True, 0)
        End If
        rCount = Supplies


        If Rptname = "All" Then
            frm.lblSheetName.Text = Rptname
        End If

        ' lpCreditLess is 0 when credit notes are not subtracted. Any of 1, 2 or 3 makes sections
        ' 3.1(a) and 4(5) subtract CREDIT and DEBIT rows. The value is also passed to the
        ' builders.
        Dim lpCreditLess As Integer = 0
        Dim FlgRcmIn As Boolean = False
        If rCount = 2 Then

            Dim tbl3 As DataTable = New DataTable : Dim lps3 As String = "" : Dim lpr3 As Boolean = False : Dim lpru3 As Boolean = False : Dim CrNRgr As Boolean = False
            Dim CrNUnRgr As Boolean = False : Dim CrNUnRgrFlg As Boolean = False : Dim lpclos As Boolean = False
            ' If the dialog is cancelled, lpclos is set and the sub ends. Otherwise cdt1 and cdt2
            ' hold the range. P_Dt1 and P_Dt2 feed the debit-note query in yyyy/MM/dd form, and
            ' DateFrom and DateTo feed the voucher queries.
            Sk_CallDateDialog(lpclos) : If lpclos = True Then CN.Close() : CN.Dispose() : Exit Sub
            P_Dt1 = Format(cdt1, "yyyy\/MM\/dd") : P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
            DateFrom = cdt1 : DateTo = cdt2
            ' These values come from the stored GST parameters, not from the user. Example: if the
            ' registered value is 1 and the unregistered value is 0, then lpr3 is True and
            ' lpCreditLess is 1. If both are above 0, lpCreditLess becomes 3 further down.
            lps3 = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSREGPARTY'"
            tbl3.Dispose() : tbl3 = New DataTable
            tbl3 = pmsFillTable(lps3, CN)
            If tbl3.Rows.Count > 0 Then
                If Val(tbl3.Rows(0).Item("FieldValue1").ToString) > 0 Then
                    lpr3 = True : lpCreditLess = 1
                End If
            End If
            lps3 = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSUNREGPARTY'"
            tbl3.Dispose() : tbl3 = New DataTable
            tbl3 = pmsFillTable(lps3, CN)
            If tbl3.Rows.Count > 0 Then
                If Val(tbl3.Rows(0).Item("FieldValue1").ToString) > 0 Then
                    lpru3 = True : CrNUnRgrFlg = True : lpCreditLess = 2
                End If
            End If

            ' The four branches differ only in which of the two entries carries the "|SL|" prefix,
            ' and this follows lpr3 and lpru3. The last nested test covers the only case left.
            If lpr3 = True And lpru3 = True Then
                atext = "|SL|Registered Party Report (Less Credit),|SL|UnRegistered Party Report (Less Credit)"
                aheading = "Select All"
                acolwid = "2000,2000"
                acolalign = "1,1" : lpCreditLess = 3
            Else
                If lpr3 = True And lpru3 = False Then
                    atext = "|SL|Registered Party Report (Less Credit),UnRegistered Party Report (Less Credit)"
                    aheading = "Select All"
                    acolwid = "2000,2000"
                    acolalign = "1,1"
                Else
                    If lpr3 = False And lpru3 = True Then
                        atext = "Registered Party Report (Less Credit),|SL|UnRegistered Party Report (Less Credit)"
                        aheading = "Select All"
                        acolwid = "2000,2000"
                        acolalign = "1,1"
                    Else
                        If lpr3 = False And lpru3 = False Then
                            atext = "Registered Party Report (Less Credit),UnRegistered Party Report (Less Credit)"
                            aheading = "Select All"
                            acolwid = "2000,2000"
                            acolalign = "1,1"

                        End If
                    End If
                End If
            End If

            ' After this call the choices are read from JK_FrmCusparty's grids. Rows 0 and 1 of
            ' DataGridView1 are the registered and unregistered credit checkboxes, in the order of
            ' atext.
            JK_LoadCusparty(atext, 1, aheading, acolwid, acolalign, 1, CN, 1, "", "", "", 0, "", "", "", 0, Nothing, "|SL|By Rec Date,By Invdate", 1, "Select:", "1500", "1", 2, CN, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            If JK_FrmCusparty.JK_Close Then CN.Close() : CN.Dispose() : Exit Sub
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                CrNRgr = True
            End If
            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                CrNUnRgr = True
            End If

            ' The grid ticks are only compared with the stored settings and never change
            ' lpCreditLess. If the user changed either tick, a message offers two buttons. Answer
            ' 1 opens the GST parameter form as an MDI child and abandons the report; any other
            ' answer goes on with the stored settings.
            If lpr3 <> CrNRgr Or lpru3 <> CrNUnRgr Then
                Dim rgrqmsg As String = Space(2) + "Changes In Credit Note Selection For Register Or" + Chr(13) + Chr(10) +
                                                Space(2) + " UnRegister Party To Prepare GSTR-3B Is Not Allowed Here. " + Chr(13) + Chr(10) +
                                               Space(5) + "To Change The Setting Go To->Settings->Gst Parameters"
                Dim rrsp As Integer

                rrsp = ShowCustomeMsgBoxJK(rgrqmsg, "&Open Gst Setting,&Ok! Prepare GSTR-3B", "Credit Note Setting Not Allowed Here!", "",
                                        "1", enmMsgBoxStyle.MsgInfo, 25, Nothing, Nothing, Nothing)
                If rrsp = 1 Then
                    Dim GSTfrm As New pmsFrmGSTParameter
                    GSTfrm.MdiParent = MdiForm
                    MRV_CreditSetting4regunregparty(GSTfrm, CN.ConnectionString)
                    GSTfrm.Show()
                    frm.lblProcess.Text = ""
                    CN.Close() : CN.Dispose()
                    Exit Sub
                End If

            End If
            ' FlgRcmIn is taken from the second row of a further grid. It is used only by the
            ' inward builder call further down.
            If JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
                FlgRcmIn = True
            End If
        Else
            ' In this old-style branch, no date dialog is shown and the stored credit parameters
            ' are not read. lpCreditLess comes straight from the grid: row 1 ticked gives 2
            ' (overriding row 0), row 0 alone gives 1, and neither leaves 0.
            JK_LoadCusparty("Less Credit/Debit(On GST Criteria),Less Credit/Debit(All)", 1, "SELECT TYPE", "2000", "1", 2, CN, 0, "", "", "|SL|By Rec Date,By Invdate", 1, "Select:", "1500", "1", 2, CN, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                lpCreditLess = 1
            End If
            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                lpCreditLess = 2
            End If

            If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                FlgRcmIn = True
            End If

        End If

        ' The sections below read dsGSTR1's SaleTable and company table, so this builder call has
        ' to come before them.
        If rCount = 1 Then
            frm.dorlelioGSTR3Out("ALL", 1, Nothing, lpCreditLess)

        ElseIf rCount = 2 Then
            frm.MR_GSTR3BOut("ALL", 1, Nothing, lpCreditLess)
        End If


        ' dt3 starts as an empty table. It is replaced by SaleTable only when that table exists.
        dt3 = New DataTable
        'json dec
        Dim GSTR3Btab As DataTable : GSTR3Btab = New DataTable("dtGstr3B")
        Dim GSTR3Bdset As DataSet : GSTR3Bdset = New DataSet
        ' Each dtinetrstate row has a type letter a, b or c, the place text "statename statecode",
        ' the taxable value and the IGST amount.
        Dim dtinetrstate As DataTable : dtinetrstate = New DataTable
        dtinetrstate.Columns.Add("_TYPE") : dtinetrstate.Columns.Add("3-2A") : dtinetrstate.Columns.Add("3-2B") : dtinetrstate.Columns.Add("3-2C")
        Dim dtGSTR3B3_1 As DataTable : dtGSTR3B3_1 = New DataTable
        dtGSTR3B3_1.Columns.Add("3-1A") : dtGSTR3B3_1.Columns.Add("3-1B") : dtGSTR3B3_1.Columns.Add("3-1C") : dtGSTR3B3_1.Columns.Add("3-1D") : dtGSTR3B3_1.Columns.Add("3-1E")
        dtGSTR3B3_1.Columns.Add("4-A1") : dtGSTR3B3_1.Columns.Add("4-A2") : dtGSTR3B3_1.Columns.Add("4-A3") : dtGSTR3B3_1.Columns.Add("4-A4")
        dtGSTR3B3_1.Columns.Add("4-A5") : dtGSTR3B3_1.Columns.Add("4-B1") : dtGSTR3B3_1.Columns.Add("4-B2") : dtGSTR3B3_1.Columns.Add("4-C")
        dtGSTR3B3_1.Columns.Add("4-D1") : dtGSTR3B3_1.Columns.Add("4-D2") : dtGSTR3B3_1.Columns.Add("5-A") : dtGSTR3B3_1.Columns.Add("5-B")
        dtGSTR3B3_1.Columns.Add("6-1-A") : dtGSTR3B3_1.Columns.Add("6-1-B") : dtGSTR3B3_1.Columns.Add("6-1-C") : dtGSTR3B3_1.Columns.Add("6-1-D")
        dtGSTR3B3_1.Columns.Add("6-2A") : dtGSTR3B3_1.Columns.Add("6-2B")
        Dim drGSTR3B3_1 As DataRow = dtGSTR3B3_1.NewRow
        GSTR3Btab.Columns.Add("NatureofSupplies", Type.GetType("System.String")) : GSTR3Btab.Columns.Add("TotalTaxableValue", Type.GetType("System.Double"))
        GSTR3Btab.Columns.Add("IntegratedTax", Type.GetType("System.Double")) : GSTR3Btab.Columns.Add("CentralTax", Type.GetType("System.Double"))
        GSTR3Btab.Columns.Add("StateUTtax", Type.GetType("System.Double")) : GSTR3Btab.Columns.Add("Cess", Type.GetType("System.Double"))


        'Gstr-3-1-a
        Dim SctotI31 As Double = 0 : Dim SctotC31 As Double = 0 : Dim SctotS31 As Double = 0 : Dim SctotCess31 As Double = 0
        Dim ScTItax31 As Double = 0 : Dim ScTCtax31 As Double = 0 : Dim ScTStax31 As Double = 0 : Dim ScTCess31 As Double = 0
        Dim totTtax31 As Double = 0 : Dim gst31 As String
        Dim oi3 As Double = 0 : Dim oc3 As Double = 0
        Dim ti31 As Double = 0 : Dim tc31 As Double = 0 : Dim ts31 As Double = 0 : Dim tcess31 As Double = 0
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dt3 = dsGSTR1.Tables("SaleTable")
            ' Product categories 1 and 0 count as taxable here. Val(...ToString) turns the DBNull
            ' that Compute returns for no matching rows into 0.
            SctotI31 = Val(dt3.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            SctotC31 = Val(dt3.Compute("sum(centralTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            ScTItax31 = Val(dt3.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            ScTCtax31 = Val(dt3.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            ScTStax31 = Val(dt3.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            ScTCess31 = Val(dt3.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and DocumentType='SALE'").ToString)
            ' Credit notes are subtracted from the tax amounts, and their IGST and CGST bases from
            ' the taxable total. Example: sales IGST 1000 and credit IGST 150 give 850. Sales
            ' bases 10000 + 5000 minus credit bases 1000 + 0 give 14000.
            If lpCreditLess = 1 Or lpCreditLess = 2 Or lpCreditLess = 3 Then


                oi3 = Val(dt3.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                oc3 = Val(dt3.Compute("sum(centralTaxOnAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)

                ti31 = Val(dt3.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                tc31 = Val(dt3.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                ts31 = Val(dt3.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)
                tcess31 = Val(dt3.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and DocumentType='CREDIT'").ToString)

                ScTItax31 = ScTItax31 - ti31 : ScTCtax31 = ScTCtax31 - tc31 : ScTStax31 = ScTStax31 - ts31 : ScTCess31 = ScTCess31 - tcess31
            End If
            ' SctotS31 and SctotCess31 stay 0 in this section, so the taxable value is the IGST
            ' base plus the CGST base only.
            totTtax31 = SctotI31 + SctotC31 + SctotS31 + SctotCess31
            totTtax31 = totTtax31 - (oi3 + oc3)
            ' The net 3.1(a) taxes carry over to the TaxPayable column of 6.1, and 3.1(d) adds to
            ' them. When SaleTable is missing they keep their default of 0.
            TaxI = ScTItax31 : TaxC = ScTCtax31 : TaxS = ScTStax31 : TaxCess = ScTCess31

        End If


        ' Math.Round(x, 2) uses .NET's default round-half-to-even at exact midpoints.
        GSTR3Btab.Rows.Add("(a)Outward taxable supplies (other than zero rated, nil rated and exempted)", Math.Round(totTtax31, 2), Math.Round(ScTItax31, 2), Math.Round(ScTCtax31, 2), Math.Round(ScTStax31, 2), Math.Round(ScTCess31, 2))
        'JSON GSTR3b 3-1-a
        gst31 = Math.Round(totTtax31, 2) & "|" & Math.Round(ScTItax31, 2) & "|" & Math.Round(ScTCtax31, 2) & "|" & Math.Round(ScTStax31, 2) & "|" & Math.Round(ScTCess31, 2)
        drGSTR3B3_1.Item("3-1A") = gst31

        'Gstr-3-1-b
        SctotI31 = 0 : SctotC31 = 0 : SctotS31 = 0 : SctotCess31 = 0
        ScTItax31 = 0 : ScTCtax31 = 0 : ScTStax31 = 0 : ScTCess31 = 0
        totTtax31 = 0
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dt3 = dsGSTR1.Tables("SaleTable")
            ' The taxable value needs all three rates at zero. Each tax column, however, is
            ' filtered only by its own rate being zero, so the five figures come from different
            ' row sets.
            SctotI31 = Val(dt3.Compute("sum(NetAmount)", "productcategory in(1,0) and IntegratedTaxPercent =0 and CentralTaxPercent =0 and stateTaxPercent =0 and DocumentType='SALE'").ToString)

            ScTItax31 = Val(dt3.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and IntegratedTaxPercent =0 and DocumentType='SALE'").ToString)
            ScTCtax31 = Val(dt3.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and CentralTaxPercent =0 and DocumentType='SALE'").ToString)
            ScTStax31 = Val(dt3.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and stateTaxPercent =0 and DocumentType='SALE'").ToString)
            ScTCess31 = Val(dt3.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and cessTaxPercent =0 and DocumentType='SALE'").ToString)

            totTtax31 = SctotI31 + SctotC31 + SctotS31 + SctotCess31
        End If

        GSTR3Btab.Rows.Add("(b)Outward taxable supplies (zero rated)", Math.Round(totTtax31, 2), Math.Round(ScTItax31, 2), Math.Round(ScTCtax31, 2), Math.Round(ScTStax31, 2), Math.Round(ScTCess31, 2))
        'JSON GSTR3b 3-1-b
        gst31 = "0|0|0|0|0"
        drGSTR3B3_1.Item("3-1B") = gst31


        'Gstr-3-1-c
        SctotI31 = 0 : SctotC31 = 0 : SctotS31 = 0 : SctotCess31 = 0
        ScTItax31 = 0 : ScTCtax31 = 0 : ScTStax31 = 0 : ScTCess31 = 0
        totTtax31 = 0
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dt3 = dsGSTR1.Tables("SaleTable")
            ' Categories 2 and 3 give only a NetAmount total. The tax columns stay at the zeros
            ' set just before.
            SctotI31 = Val(dt3.Compute("sum(NetAmount)", "productcategory in(2,3) and DocumentType='SALE'").ToString)

            totTtax31 = SctotI31 + SctotC31 + SctotS31 + SctotCess31
        End If

        GSTR3Btab.Rows.Add("(c)Other Outward supplies (Nil rated,exempted)", Math.Round(totTtax31, 2), Math.Round(ScTItax31, 2), Math.Round(ScTCtax31, 2), Math.Round(ScTStax31, 2), Math.Round(ScTCess31, 2))
        'JSON GSTR3b 3-1-c
        gst31 = Math.Round(totTtax31, 2) & "|" & Math.Round(ScTItax31, 2) & "|" & Math.Round(ScTCtax31, 2) & "|" & Math.Round(ScTStax31, 2) & "|" & Math.Round(ScTCess31, 2)
        drGSTR3B3_1.Item("3-1C") = gst31


        'Gstr-3-1-d
        SctotI31 = 0 : SctotC31 = 0 : SctotS31 = 0 : SctotCess31 = 0
        ScTItax31 = 0 : ScTCtax31 = 0 : ScTStax31 = 0 : ScTCess31 = 0
        totTtax31 = 0
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dt3 = dsGSTR1.Tables("SaleTable")
            ' Reverse-charge inward rows (PURREVERCE) sit in SaleTable and are not filtered by
            ' product category. Their taxes are added to TaxI and the other totals, so the payable
            ' figures in 6.1 include reverse charge.
            SctotI31 = Val(dt3.Compute("sum(IntegratedTaxOnAmount)", "DocumentType='PURREVERCE'").ToString)
            SctotC31 = Val(dt3.Compute("sum(centralTaxOnAmount)", "DocumentType='PURREVERCE'").ToString)

            ScTItax31 = Val(dt3.Compute("sum(IntegratedTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            ScTCtax31 = Val(dt3.Compute("sum(centralTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            ScTStax31 = Val(dt3.Compute("sum(stateTaxAmount)", "DocumentType='PURREVERCE'").ToString)
            ScTCess31 = Val(dt3.Compute("sum(cessTaxAmount)", "DocumentType='PURREVERCE'").ToString)


            totTtax31 = SctotI31 + SctotC31 + SctotS31 + SctotCess31
            TaxI += ScTItax31
            TaxC += ScTCtax31
            TaxS += ScTStax31
            TaxCess += ScTCess31
        End If

        GSTR3Btab.Rows.Add("(d)Inward supplies (liable to reverse charge)", Math.Round(totTtax31, 2), Math.Round(ScTItax31, 2), Math.Round(ScTCtax31, 2), Math.Round(ScTStax31, 2), Math.Round(ScTCess31, 2))

        'JSON GSTR3b 3-1-d
        gst31 = Math.Round(totTtax31, 2) & "|" & Math.Round(ScTItax31, 2) & "|" & Math.Round(ScTCtax31, 2) & "|" & Math.Round(ScTStax31, 2) & "|" & Math.Round(ScTCess31, 2)
        drGSTR3B3_1.Item("3-1D") = gst31

        'Gstr-3-1-e
        SctotI31 = 0 : SctotC31 = 0 : SctotS31 = 0 : SctotCess31 = 0
        ScTItax31 = 0 : ScTCtax31 = 0 : ScTStax31 = 0 : ScTCess31 = 0
        totTtax31 = 0
        If dsGSTR1.Tables.Contains("SaleTable") Then
            dt3 = dsGSTR1.Tables("SaleTable")
            ' Category 4 is summed with no DocumentType filter, so every document type in that
            ' category counts.
            SctotI31 = Val(dt3.Compute("sum(NetAmount)", "productcategory=4").ToString)

            totTtax31 = SctotI31 + SctotC31 + SctotS31 + SctotCess31
        End If


        GSTR3Btab.Rows.Add("(e)Non-GST outward supplies", Math.Round(totTtax31, 2), Math.Round(ScTItax31, 2), Math.Round(ScTCtax31, 2), Math.Round(ScTStax31, 2), Math.Round(ScTCess31, 2))

        'JSON GSTR3b 3-1-e
        gst31 = Math.Round(totTtax31, 2) & "|" & Math.Round(ScTItax31, 2) & "|" & Math.Round(ScTCtax31, 2) & "|" & Math.Round(ScTStax31, 2) & "|" & Math.Round(ScTCess31, 2)
        drGSTR3B3_1.Item("3-1E") = gst31

        GSTR3Bdset.Tables.Add(GSTR3Btab)

        Dim GSTR3Btab_3_2 As DataTable : GSTR3Btab_3_2 = New DataTable("dtGSTR3B3_2")
        ' The column name includes the square brackets literally.
        GSTR3Btab_3_2.Columns.Add("[3.2]", GetType(String)) : GSTR3Btab_3_2.Columns.Add("placeofsupply", GetType(String))
        GSTR3Btab_3_2.Columns.Add("TotalTaxableValue", GetType(Double)) : GSTR3Btab_3_2.Columns.Add("AmountOfIntegratedTax", GetType(Double))
        Dim ptx As String = "" : Dim dtxs As DataTable : dtxs = New DataTable
        ' dt3 is the SaleTable when it exists. Otherwise it is the empty table from 183, which has
        ' no statecode column, so the report ends at ToTable below with its message.
        Dim dvxs As DataView = New DataView(dt3) : Dim sltxr As String = ""
        ' ptx is the company's state code. It is also the split point between inter-state and
        ' intra-state supplies in section 5. ToTable(True, ...) returns one row for each distinct
        ' statecode/StateName pair.
        ptx = dsGSTR1.Tables("company").Rows(0).Item("statecode")
        dtxs = dvxs.ToTable(True, "statecode", "StateName")
        Dim Gstrow3 As DataRow
        Dim unregartrow As Boolean = False
        Dim composstate As Boolean
        Dim unregstate As Boolean
        For Each r As DataRow In dtxs.Rows
            SctotI31 = 0 : SctotC31 = 0 : SctotS31 = 0 : SctotCess31 = 0
            ScTItax31 = 0 : ScTCtax31 = 0 : ScTStax31 = 0 : ScTCess31 = 0
            totTtax31 = 0
            ' States that are Null, empty, zero or non-numeric (Val gives 0), or equal to the home
            ' state, are skipped. Comparing a Double with the string ptx is numeric under Option
            ' Strict Off, so "07" matches a company code of "7".
            If IsDBNull(r.Item("statecode")) = True Then Continue For
            If Val(r.Item("statecode").ToString) = 0 Then Continue For
            If Val(r.Item("statecode").ToString) = ptx Or r.Item("statecode").ToString = "" Then Continue For

            ' Unregistered means an empty or Null GSTIN. Composition needs partytaxnature 1 with a
            ' GSTIN. UIN holders need partytaxnature 4, whatever the GSTIN.
            SctotI31 = Val(dt3.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & r.Item("statecode") & "' and ISNULL(GSTIN,'')=''").ToString)
            ScTItax31 = Val(dt3.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & r.Item("statecode") & "' and ISNULL(GSTIN,'')=''").ToString)
            Dim bt32i As Double = Val(dt3.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & r.Item("statecode") & "' and partytaxnature ='1' and GSTIN <> ''").ToString)
            Dim bt32It As Double = Val(dt3.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE' and statecode='" & r.Item("statecode") & "' and  partytaxnature ='1' and GSTIN <> ''").ToString)
            Dim bt32ci As Double = Val(dt3.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='SALE' and partytaxnature ='4' and  statecode='" & r.Item("statecode") & "'").ToString)
            Dim bt32Ct As Double = Val(dt3.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='SALE' and partytaxnature ='4' and statecode='" & r.Item("statecode") & "'").ToString)
            ' A row is added only when the IGST amount for that state and category is above 0. The
            ' three flags record whether any state produced a row of types a, b and c.
            If ScTItax31 > 0 Then

                GSTR3Btab_3_2.Rows.Add("Supplies made to unregistered Persons", r.Item("statecode"), SctotI31, ScTItax31)
                Gstrow3 = dtinetrstate.NewRow
                Gstrow3.Item("_TYPE") = "a"
                Gstrow3.Item("3-2A") = r.Item("statename") & " " & r.Item("statecode")
                Gstrow3.Item("3-2B") = SctotI31
                Gstrow3.Item("3-2C") = ScTItax31

                dtinetrstate.Rows.Add(Gstrow3)
                unregartrow = True
            Else

            End If
            If bt32It > 0 Then
                GSTR3Btab_3_2.Rows.Add("Supplies made to Composition Taxable Persons", r.Item("statecode"), bt32i, bt32It)
                Gstrow3 = dtinetrstate.NewRow
                Gstrow3.Item("_TYPE") = "b"
                Gstrow3.Item("3-2A") = r.Item("statename") & " " & r.Item("statecode")
                Gstrow3.Item("3-2B") = bt32i
                Gstrow3.Item("3-2C") = bt32It

                dtinetrstate.Rows.Add(Gstrow3)
                composstate = True
            Else

            End If
            If bt32Ct > 0 Then
                GSTR3Btab_3_2.Rows.Add("Supplies made to UIN holder", r.Item("statecode"), bt32ci, bt32Ct)
                Gstrow3 = dtinetrstate.NewRow
                Gstrow3.Item("_TYPE") = "c"
                Gstrow3.Item("3-2A") = r.Item("statename") & " " & r.Item("statecode")
                Gstrow3.Item("3-2B") = bt32ci
                Gstrow3.Item("3-2C") = bt32Ct

                dtinetrstate.Rows.Add(Gstrow3)
                unregstate = True
            Else

            End If

        Next
        ' A placeholder row with an empty place and zeros is added for each type that got no row,
        ' so the preview always sees at least one row each for a, b and c.
        If unregartrow = False Then
            Gstrow3 = dtinetrstate.NewRow
            Gstrow3.Item("_TYPE") = "a"
            Gstrow3.Item("3-2A") = "" : Gstrow3.Item("3-2B") = 0 : Gstrow3.Item("3-2C") = 0
            dtinetrstate.Rows.Add(Gstrow3)
        End If
        If composstate = False Then
            Gstrow3 = dtinetrstate.NewRow
            Gstrow3.Item("_TYPE") = "b"
            Gstrow3.Item("3-2A") = "" : Gstrow3.Item("3-2B") = 0 : Gstrow3.Item("3-2C") = 0
            dtinetrstate.Rows.Add(Gstrow3)
        End If
        If unregstate = False Then
            Gstrow3 = dtinetrstate.NewRow
            Gstrow3.Item("_TYPE") = "c"
            Gstrow3.Item("3-2A") = "" : Gstrow3.Item("3-2B") = 0 : Gstrow3.Item("3-2C") = 0
            dtinetrstate.Rows.Add(Gstrow3)
        End If


        GSTR3Bdset.Tables.Add(GSTR3Btab_3_2)
        ' Section 4 rows carry tax amounts only. The taxable totals computed for 4(3) and 4(4) do
        ' not go into them.
        Dim GSTR3Btab_4 As DataTable : GSTR3Btab_4 = New DataTable("dtGSTR3B_4")
        GSTR3Btab_4.Columns.Add("Details", GetType(String)) : GSTR3Btab_4.Columns.Add("IntegratedTax", GetType(Double))
        GSTR3Btab_4.Columns.Add("CentralTax", GetType(Double)) : GSTR3Btab_4.Columns.Add("StateTax", GetType(Double)) : GSTR3Btab_4.Columns.Add("Cess", GetType(Double))

        'Gstr4
        '4A(1)
        gst31 = "0|0|0|0"
        drGSTR3B3_1.Item("4-A1") = gst31
        '4A(2)
        gst31 = "0|0|0|0"
        drGSTR3B3_1.Item("4-A2") = gst31
        '4A(3)
        SctotI31 = 0 : SctotC31 = 0 : SctotS31 = 0 : SctotCess31 = 0
        ScTItax31 = 0 : ScTCtax31 = 0 : ScTStax31 = 0 : ScTCess31 = 0
        totTtax31 = 0

        ' These sums still read dt3, the outward SaleTable, and leave out rows whose ITC is 2. If
        ' SaleTable was missing, dt3 has no such columns and the error handler ends the report.
        SctotI31 = Val(dt3.Compute("sum(IntegratedTaxOnAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        SctotC31 = Val(dt3.Compute("sum(centralTaxOnAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        ScTItax31 = Val(dt3.Compute("sum(IntegratedTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        ScTCtax31 = Val(dt3.Compute("sum(centralTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        ScTStax31 = Val(dt3.Compute("sum(stateTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)
        ScTCess31 = Val(dt3.Compute("sum(cessTaxAmount)", "DocumentType='PURREVERCE' AND ITC<>2 ").ToString)

        totTtax31 = SctotI31 + SctotC31 + SctotS31 + SctotCess31

        GSTR3Btab_4.Rows.Add("(3)Inward supplies liable to reverse charge (Other than 1 & 2 above)", Math.Round(ScTItax31, 2), Math.Round(ScTCtax31, 2), Math.Round(ScTStax31, 2), Math.Round(ScTCess31, 2))
        gst31 = Math.Round(ScTItax31, 2) & "|" & Math.Round(ScTCtax31, 2) & "|" & Math.Round(ScTStax31, 2) & "|" & Math.Round(ScTCess31, 2)
        drGSTR3B3_1.Item("4-A3") = gst31

        '4A(4)
        SctotI31 = 0 : SctotC31 = 0 : SctotS31 = 0 : SctotCess31 = 0
        ScTItax31 = 0 : ScTCtax31 = 0 : ScTStax31 = 0 : ScTCess31 = 0
        totTtax31 = 0
        ' 4(4) is the ProductType 'S' subset of the same reverse-charge rows. Its JSON field 4-A4
        ' is written as zeros.
        SctotI31 = Val(dt3.Compute("sum(IntegratedTaxOnAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        SctotC31 = Val(dt3.Compute("sum(centralTaxOnAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)

        ScTItax31 = Val(dt3.Compute("sum(IntegratedTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        ScTCtax31 = Val(dt3.Compute("sum(centralTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        ScTStax31 = Val(dt3.Compute("sum(stateTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)
        ScTCess31 = Val(dt3.Compute("sum(cessTaxAmount)", "DocumentType='PURREVERCE' and ProductType='S' and ITC<>2").ToString)

        totTtax31 = SctotI31 + SctotC31 + SctotS31 + SctotCess31

        GSTR3Btab_4.Rows.Add("(4)Inward supplies from ISD", Math.Round(ScTItax31, 2), Math.Round(ScTCtax31, 2), Math.Round(ScTStax31, 2), Math.Round(ScTCess31, 2))

        gst31 = "0|0|0|0"
        drGSTR3B3_1.Item("4-A4") = gst31
        ' 4-A5 is zeroed here and overwritten once section 4(5) is summed from the purchase data.
        gst31 = "0|0|0|0"
        drGSTR3B3_1.Item("4-A5") = gst31
        gst31 = "0|0|0|0"
        drGSTR3B3_1.Item("4-B1") = gst31
        '4-B2
        Dim Q2 As String = ""
        ' For each debit-note detail dated in the range, taxamount is split over the tax plan's
        ' lines in proportion to percent / ptot. ptot is printname with its last character
        ' removed. Where the split is Null, prodtax is used instead. Results are grouped by the
        ' first two letters of the tax account's party name. Example: taxamount 180, percent 9 and
        ' ptot 18 give 90 for that line.
        Q2 = "Select Sum(taxamt1) as taxAmt,taxtyp from(" +
        "Select ((dd.taxamount * t.percent)/ptot) as taxAmt,iif(len(taxAmt)>0,taxAmt,prodtax) as taxamt1 ,d.prodtax,d.creditdate,dd.taxtype,t.account,t.percent,iif(len(t.printname) >0,Left(t.printname,Len(t.printname)-1)) AS ptot,t.printname,t.applicablefor,t.taxname,party.pname,iif(len(party.pname) > 0,left(party.pname,2),party.pname) as taxtyp  from ((debit as d left join debitdetail as dd on d.creditno = dd.creditno ) left join taxplan as t on t.taxname =dd.taxtype) left join party on party.pcode = t.account WHERE t.percent > 0 and d.creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# ) group by taxtyp"
        taxni = pmsFillTable(Q2, CN)
        Dim CrNibp1 As Double = 0 : Dim CrNcbp1 As Double = 0 : Dim CrNsbp1 As Double = 0 : Dim CrNTbp1 As Double = 0
        If taxni.Rows.Count > 0 Then
            ' Only the IG, CG and SG groups are read. A missing group or a Null sum leaves the
            ' matching value at 0.
            Dim rowTax As DataRow() = taxni.Select("taxtyp='IG'")
            If rowTax.Length > 0 Then
                CrNibp1 = IIf(IsDBNull(rowTax(0).Item("taxAmt")), 0, Val(rowTax(0).Item("taxAmt").ToString))
            End If

            Dim rowTax1 As DataRow() = taxni.Select("taxtyp='CG'")
            If rowTax1.Length > 0 Then
                CrNcbp1 = IIf(IsDBNull(rowTax1(0).Item("taxAmt")), 0, Val(rowTax1(0).Item("taxAmt").ToString))
            End If

            Dim rowTax2 As DataRow() = taxni.Select("taxtyp='SG'")
            If rowTax2.Length > 0 Then
                CrNsbp1 = IIf(IsDBNull(rowTax2(0).Item("taxAmt")), 0, Val(rowTax2(0).Item("taxAmt").ToString))
            End If


        End If
        ' The fourth part is always 0, and these parts are not rounded.
        CrbpT = CrNibp1 & "|" & CrNcbp1 & "|" & CrNsbp1 & "|" & CrNTbp1
        drGSTR3B3_1.Item("4-B2") = CrbpT

        '4-C
        gst31 = "0|0|0|0"
        drGSTR3B3_1.Item("4-C") = gst31

        '4-D1
        gst31 = "0|0|0|0"
        drGSTR3B3_1.Item("4-D1") = gst31

        '4-D2
        gst31 = "0|0|0|0"
        drGSTR3B3_1.Item("4-D2") = gst31

        ' The inward builder has to run before PurchaseTable is read below. FlgRcmIn reaches only
        ' this call, and only the new-style builder also receives lpCreditLess.
        If rCount = 1 Then
            frm.dorlelioGSTR3In("INVOICES+DEBIT", 1, Nothing, FlgRcmIn)

        ElseIf rCount = 2 Then
            frm.MR_GSTR3BIn("INVOICES+DEBIT", 1, Nothing, FlgRcmIn, lpCreditLess)
        End If

        Dim GSTR3Btab_5 As DataTable : GSTR3Btab_5 = New DataTable("dtGSTR3B_5")


        ' If dsGSTR2 has no PurchaseTable, dpos3 is Nothing and the first Compute jumps to
        ' DataFailed.
        Dim dpos3 As DataTable : dpos3 = New DataTable : dpos3 = dsGSTR2.Tables("PurchaseTable")
        SctotI31 = 0 : SctotC31 = 0 : SctotS31 = 0 : SctotCess31 = 0
        ScTItax31 = 0 : ScTCtax31 = 0 : ScTStax31 = 0 : ScTCess31 = 0 : totTtax31 = 0

        ' All other ITC covers purchase (PUR) and voucher-invoice (vchinv) rows in categories 1
        ' and 0 whose ITC is not 2.
        SctotI31 = Val(dpos3.Compute("sum(IntegratedTaxOnAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        SctotC31 = Val(dpos3.Compute("sum(centralTaxOnAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)


        ScTItax31 = Val(dpos3.Compute("sum(IntegratedTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        ScTCtax31 = Val(dpos3.Compute("sum(centralTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        ScTStax31 = Val(dpos3.Compute("sum(stateTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)
        ScTCess31 = Val(dpos3.Compute("sum(cessTaxAmount)", "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 ").ToString)

        Dim Ramti31 As Double = 0 : Dim Ramtc31 As Double = 0 : Dim DbtC31 As Double = 0 : Dim DbtS31 As Double = 0 : Dim DbtI31 As Double = 0 : Dim DbtCess31 As Double = 0

        ' When credit-less is on, DEBIT rows are subtracted from each tax the same way credit
        ' notes were in 3.1(a). Example: purchase CGST 400 minus debit CGST 50 gives 350.
        If lpCreditLess = 1 Or lpCreditLess = 2 Or lpCreditLess = 3 Then

            Ramti31 = Val(dpos3.Compute("sum(IntegratedTaxOnAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            Ramtc31 = Val(dpos3.Compute("sum(centralTaxOnAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)


            DbtI31 = Val(dpos3.Compute("sum(IntegratedTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            DbtC31 = Val(dpos3.Compute("sum(centralTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            DbtS31 = Val(dpos3.Compute("sum(stateTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            DbtCess31 = Val(dpos3.Compute("sum(cessTaxAmount)", "productcategory in(1,0) and DocumentType='DEBIT'").ToString)
            ScTItax31 = ScTItax31 - DbtI31
            ScTCtax31 = ScTCtax31 - DbtC31
            ScTStax31 = ScTStax31 - DbtS31
            ScTCess31 = ScTCess31 - DbtCess31
        End If

        totTtax31 = SctotI31 + SctotC31 + SctotS31 + SctotCess31
        totTtax31 = totTtax31 - (Ramti31 + Ramtc31)

        ' GSTR3Btab_4 is added to the dataset only now, after its last row, 4(5), is in place.
        GSTR3Btab_4.Rows.Add("(5)All other ITC", Math.Round(ScTItax31, 2), Math.Round(ScTCtax31, 2), Math.Round(ScTStax31, 2), Math.Round(ScTCess31, 2))
        GSTR3Bdset.Tables.Add(GSTR3Btab_4)

        'JSON GSTR3b 4-A5
        gst31 = Math.Round(ScTItax31, 2) & "|" & Math.Round(ScTCtax31, 2) & "|" & Math.Round(ScTStax31, 2) & "|" & Math.Round(ScTCess31, 2)
        drGSTR3B3_1.Item("4-A5") = gst31

        SctotI31 = 0 : SctotC31 = 0 : SctotS31 = 0 : SctotCess31 = 0
        ScTItax31 = 0 : ScTCtax31 = 0 : ScTStax31 = 0 : ScTCess31 = 0 : totTtax31 = 0
        GSTR3Btab_5.Columns.Add("NatureOfSupplies", GetType(String)) : GSTR3Btab_5.Columns.Add("InterStateSupplies", GetType(Double))
        GSTR3Btab_5.Columns.Add("IntraStateSupplies", GetType(Double))
        Dim Tsup As Double = 0 : Dim Tsupl As Double = 0
        Dim Rsupp As Double = 0 : Dim Rsupl As Double = 0

        ' When PurchaseTable has no rows, no section 5 rows are added and the 5-A and 5-B fields
        ' are never set in the JSON row.
        If dpos3.Rows.Count > 0 Then

            ' Composition-party purchases (partytaxnature 1) count in any category. Purchases in
            ' categories 2 and 3 from other parties are added to them, and IsNull makes a Null
            ' nature count as not 1, so no row is counted twice. Example: with home code 24, a
            ' code-27 composition bill goes to the inter-state side and a code-24 exempt bill to
            ' the intra-state side.
            Tsup = Val(dpos3.Compute("sum(NetAmount)", "DocumentType='PUR' and statecode <> '" & ptx & "' and partytaxnature ='1' ").ToString)
            Tsupl = Val(dpos3.Compute("sum(NetAmount)", "DocumentType='PUR' and statecode = '" & ptx & "' and partytaxnature ='1'").ToString)
            Tsup = Tsup + Val(dpos3.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory in(3,2) and statecode <> '" & ptx & "' and IsNull(partytaxnature,'') <> '1' ").ToString)
            Tsupl = Tsupl + Val(dpos3.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory in(3,2) and statecode = '" & ptx & "' and IsNull(partytaxnature,'') <> '1' ").ToString)


            ScTStax31 = 0 : ScTCtax31 = 0
            ' Non-GST purchases (category 4) are split by the same home-state test.
            Rsupp = Val(dpos3.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory=4 and statecode <> '" & ptx & "'").ToString)
            Rsupl = Val(dpos3.Compute("sum(NetAmount)", "DocumentType='PUR' and productcategory=4 and statecode = '" & ptx & "'").ToString)


            GSTR3Btab_5.Rows.Add("From a supplier under composition scheme,Exempt, and Nil rated supply", Math.Round(Tsup, 2), Math.Round(Tsupl, 2))
            GSTR3Btab_5.Rows.Add("Non GST supply", Math.Round(Rsupp, 2), Math.Round(Rsupl, 2))

            gst31 = Math.Round(Tsup, 2) & "|" & Math.Round(Tsupl, 2)
            Dim gst1 As String = Math.Round(Rsupp, 2) & "|" & Math.Round(Rsupl, 2)
            drGSTR3B3_1.Item("5-A") = gst31
            drGSTR3B3_1.Item("5-B") = gst1

        End If
        GSTR3Bdset.Tables.Add(GSTR3Btab_5)
        Dim GSTR2B5_1 As DataTable : GSTR2B5_1 = New DataTable
        Dim GSTR2Bt51 As DataTable : GSTR2Bt51 = New DataTable
        GSTR2B5_1.Columns.Add("Description", GetType(String)) : GSTR2B5_1.Columns.Add("TaxPayable", GetType(Double))
        GSTR2B5_1.Columns.Add("IntegratedTax", GetType(Double)) : GSTR2B5_1.Columns.Add("CentralTax", GetType(Double))
        GSTR2B5_1.Columns.Add("StateTax", GetType(Double)) : GSTR2B5_1.Columns.Add("Cess", GetType(Double))

        Dim Distr4b5c3, Distr4b5c4, Distr4b5c5, Distr4b5c6 As String
        Dim drGr51 As DataRow = GSTR2B5_1.NewRow
        ' Each 6.1 figure sums the Dr side of voucherdetail for accounts whose taxplanstructure
        ' gsttype is 1, 2, 0 or 4, used here as IGST, CGST, SGST and cess. The dates are formatted
        ' MM/dd/yyyy for the Access date literal. A SUM with no GROUP BY returns one row, holding
        ' Null when nothing matches, and Val turns that into 0.
        GSTR2Bt51 = pmsFillTable("select sum(dramount) as IGSTAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=1) and acctype='Dr' and voucherdetail.mdate between #" & Format(DateFrom, "MM\/dd\/yyyy") & "# and #" & Format(DateTo, "MM\/dd\/yyyy") & "#", CN)
        If GSTR2Bt51.Rows.Count > 0 Then
            drGr51.Item("Description") = "Integrated Tax"
            ' TaxPayable is the IGST from 3.1(a), net of credits when they are subtracted, plus
            ' the IGST from 3.1(d). Example: TaxI 850.5 and a debit sum of 600 give
            ' "850.5|600|0|0|0", with no rounding.
            drGr51.Item("TaxPayable") = TaxI
            drGr51.Item("IntegratedTax") = Val(GSTR2Bt51.Rows(0).Item("IGSTAMT").ToString)
            drGr51.Item("CentralTax") = 0
            drGr51.Item("StateTax") = 0
            drGr51.Item("Cess") = 0
            Distr4b5c3 = TaxI & "|" & Val(GSTR2Bt51.Rows(0).Item("IGSTAMT").ToString) & "|" & 0 & "|" & 0 & "|" & 0
        Else
            drGr51.Item("Description") = "Integrated Tax"
            drGr51.Item("TaxPayable") = TaxI
            drGr51.Item("IntegratedTax") = 0
            drGr51.Item("CentralTax") = 0
            drGr51.Item("StateTax") = 0
            drGr51.Item("Cess") = 0
            Distr4b5c3 = TaxI & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
        End If
        drGSTR3B3_1.Item("6-1-A") = Distr4b5c3
        ' This is the same pattern for central tax. The paid amount goes into the third part of
        ' the string.
        GSTR2Bt51 = pmsFillTable("select sum(dramount) as CGSTAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=2) and acctype='Dr' and voucherdetail.mdate between #" & Format(DateFrom, "MM\/dd\/yyyy") & "# and #" & Format(DateTo, "MM\/dd\/yyyy") & "#", CN)
        If GSTR2Bt51.Rows.Count > 0 Then
            drGr51.Item("Description") = "Central Tax"
            drGr51.Item("TaxPayable") = TaxC
            drGr51.Item("IntegratedTax") = 0
            drGr51.Item("CentralTax") = Val(GSTR2Bt51.Rows(0).Item("CGSTAMT").ToString)
            drGr51.Item("StateTax") = 0
            drGr51.Item("Cess") = 0
            Distr4b5c4 = TaxC & "|" & 0 & "|" & Val(GSTR2Bt51.Rows(0).Item("CGSTAMT").ToString) & "|" & 0 & "|" & 0
        Else
            drGr51.Item("Description") = "Central Tax"
            drGr51.Item("TaxPayable") = TaxC
            drGr51.Item("IntegratedTax") = 0
            drGr51.Item("CentralTax") = 0
            drGr51.Item("StateTax") = 0
            drGr51.Item("Cess") = 0
            Distr4b5c4 = TaxC & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
        End If

        drGSTR3B3_1.Item("6-1-B") = Distr4b5c4
        ' This is the same pattern for state tax. The paid amount goes into the fourth part of the
        ' string.
        GSTR2Bt51 = pmsFillTable("select sum(dramount) as SGSTAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=0) and acctype='Dr' and voucherdetail.mdate between #" & Format(DateFrom, "MM\/dd\/yyyy") & "# and #" & Format(DateTo, "MM\/dd\/yyyy") & "#", CN)
        If GSTR2Bt51.Rows.Count > 0 Then
            drGr51.Item("Description") = "State/UT Tax"
            drGr51.Item("TaxPayable") = TaxS
            drGr51.Item("IntegratedTax") = 0
            drGr51.Item("CentralTax") = 0
            drGr51.Item("StateTax") = Val(GSTR2Bt51.Rows(0).Item("SGSTAMT").ToString)
            drGr51.Item("Cess") = 0
            Distr4b5c5 = TaxS & "|" & 0 & "|" & 0 & "|" & Val(GSTR2Bt51.Rows(0).Item("SGSTAMT").ToString) & "|" & 0
        Else
            drGr51.Item("Description") = "State/UT Tax"
            drGr51.Item("TaxPayable") = TaxS
            drGr51.Item("IntegratedTax") = 0
            drGr51.Item("CentralTax") = 0
            drGr51.Item("StateTax") = 0
            drGr51.Item("Cess") = 0
            Distr4b5c5 = TaxS & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
        End If
        drGSTR3B3_1.Item("6-1-C") = Distr4b5c5

        ' This is the same pattern for cess. The paid amount goes into the fifth part of the
        ' string.
        GSTR2Bt51 = pmsFillTable("select sum(dramount) as CESSAMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=4) and acctype='Dr' and voucherdetail.mdate between #" & Format(DateFrom, "MM\/dd\/yyyy") & "# and #" & Format(DateTo, "MM\/dd\/yyyy") & "#", CN)
        If GSTR2Bt51.Rows.Count > 0 Then

            drGr51.Item("Description") = "Cess"
            drGr51.Item("TaxPayable") = TaxCess
            drGr51.Item("IntegratedTax") = 0
            drGr51.Item("CentralTax") = 0
            drGr51.Item("StateTax") = 0
            drGr51.Item("Cess") = Val(GSTR2Bt51.Rows(0).Item("CESSAMT").ToString)
            Distr4b5c6 = TaxCess & "|" & 0 & "|" & 0 & "|" & 0 & "|" & Val(GSTR2Bt51.Rows(0).Item("CESSAMT").ToString)
        Else
            drGr51.Item("Description") = "Cess"
            drGr51.Item("TaxPayable") = TaxCess
            drGr51.Item("IntegratedTax") = 0
            drGr51.Item("CentralTax") = 0
            drGr51.Item("StateTax") = 0
            drGr51.Item("Cess") = 0
            Distr4b5c6 = TaxCess & "|" & 0 & "|" & 0 & "|" & 0 & "|" & 0
        End If
        drGSTR3B3_1.Item("6-1-D") = Distr4b5c6
        ' The JSON row is added only after every field it is going to get has been set. The
        ' preview receives this row and the interstate rows.
        dtGSTR3B3_1.Rows.Add(drGSTR3B3_1)
        Call RG_Gstr3BPreview(dtGSTR3B3_1, dtinetrstate)

        ' The month in the heading comes from frm.dtp1, not from the dates chosen in the dialog.
        frm.lblGSTR.Text = "GSTR-3 (" & Rptname & ") [" & Format(frm.dtp1.Value.Date, "MMM yyyy") & "]"
        frm.lblProcess.Text = ""
        frm.lblSheetName.Text = Rptname
        ' For "All" the export and sync buttons are turned off and their tags cleared. Otherwise
        ' the "GSTR3" tag marks them for this report.
        If Rptname = "All" Then
            frm.btnCRReport.Enabled = False : frm.btnSync.Enabled = False
            frm.btnCRReport.Tag = "" : frm.btnSync.Tag = ""
        Else
            frm.btnCRReport.Enabled = True : frm.btnSync.Enabled = True
            frm.btnCRReport.Tag = "GSTR3" : frm.btnSync.Tag = "GSTR3"
        End If
        CN.Close() : CN.Dispose()

        Exit Sub
' The message from any failing statement is shown, the status label is cleared and the connection
' is closed. The buttons stay as the start of the sub left them, enabled.
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        frm.lblProcess.Text = ""
        CN.Close() : CN.Dispose()
    End Sub

End Module
