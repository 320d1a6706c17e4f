' Rebuilds the GST working table temp4 with input-tax rows for the dates P_Dt1 to P_Dt2. It
' empties temp4 and collects the tax-plan accounts used by purchase lines in the range, stopping
' if there are none. It then reads purchase, transfer-in, credit and reverse-charge purchase lines
' as one union and hands each line to RG_TaxLineToTemp4 marked "P". The dates are pasted between #
' marks, so they must already be in a form Jet reads as a date literal. A separate helper gives
' month lengths.
Partial Module pmsMdlGSTReports

    Public Sub RG_PrepareInputTax(ByVal P_Dt1 As String, ByVal P_Dt2 As String)

        ' A failing step, such as a missing column, ends the preparation with its message; the
        ' temp4 rows written before it stay.
        On Error GoTo DataFailed

        Dim cnPMS2 As New OleDb.OleDbConnection

        pmsOpenConnection(cnPMS2)

        Dim strSQL As String, Tdp4 As DataTable = New DataTable()

        Dim rsDailySalesTax As New ADODB.Recordset, rsTaxPlan As New ADODB.Recordset, RsTaxStructure As New ADODB.Recordset
        Dim saccounts As String = ""
        Dim rsPartyDetail As New ADODB.Recordset
        Dim RsTransfer As New ADODB.Recordset
        Dim dgSTAT As New DataGridView
        ' Each step below adds a row here, and a grid without a column refuses a row.
        dgSTAT.Columns.Add("0", "")

        ' Only this sub empties temp4, and RG_PrepareOutputTax only appends to it, so the input
        ' side has to be prepared before the output side or the output rows are deleted here.
        strSQL = "delete from temp4"
        Tdp4 = pmsFillTable(strSQL, cnPMS2)

        dgSTAT.Rows.Add()
        strSQL = "select count(structurename) as mr from taxplanstructure"
        Tdp4 = pmsFillTable(strSQL, cnPMS2)

        dgSTAT.Rows.Add()
        ' Left joins run from purchase through its lines to taxplan by tax name, and the isnull
        ' test then keeps only lines whose plan names an account, so DISTINCT yields each account
        ' code once.
        strSQL = "SELECT  distinct taxplan.account FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN taxplan ON purchasedetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Tdp4 = pmsFillTable(strSQL, cnPMS2)
        dgSTAT.Rows.Add()


        Dim IsScheme As Double
        Dim tax, sur As Double, addmode, TaxAddMode As Double
        Dim gstbasic As Double
        Dim OrgMrp As Double, NetMrp As Double
        ' Joins the codes with commas for the IN lists below, e.g. accounts 101 and 205 give
        ' "101,205"; the codes go into the SQL without quotes.
        For Z As Integer = 0 To Tdp4.Rows.Count - 1
            If saccounts = "" Then
                saccounts = Tdp4.Rows(Z).Item("account").ToString
            Else
                saccounts = saccounts & "," & Tdp4.Rows(Z).Item("account").ToString
            End If
        Next

        ' With no such account the sub ends here, leaving temp4 already emptied and no rows
        ' written.
        If saccounts = "" Then Exit Sub


        Dim vtotalrecord As Integer
        strSQL = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & saccounts & ")"
        Tdp4 = pmsFillTable(strSQL, cnPMS2)
        dgSTAT.Rows.Add()
        vtotalrecord = Tdp4.Rows(0)("qq").ToString
        strSQL = "select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & saccounts & ") order by pcode"
        Tdp4 = pmsFillTable(strSQL, cnPMS2)
        dgSTAT.Rows.Add()

        Dim StrSelect_Summary As String, StrSelect_TransferIn As String, StrSelect_TransferOut As String
        Dim actrt As Double
        Dim qbilled As Double, qtyfree As Double
        Dim FInalAmount As Double, DisForNet As Double
        Dim TaxableAmount As Double
        Dim taxsur1 As Double, sur1 As Double

        ' The four selects line up by position under UNION ALL, so each must keep the same
        ' thirteen columns in the same order; credit lines fill the columns they lack with 0 and
        ' alias creditdate as sdate.
        StrSelect_Summary = "SELECT sdate, actualrate,qtyfree,orgmrp, purchasedetail.qtybilled, purchasedetail.purchaserate, purchasedetail.mrp, Excise,CstSuffered,purchasedetail.discountper, purchasedetail.taxper,0 as discountrs,0 as DisForNet " & _
                       "FROM purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno " & _
                       "Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        StrSelect_TransferIn = "SELECT sdate,actualrate,qtyfree,orgmrp, transferindetail.qtybilled, transferindetail.purchaserate, transferindetail.mrp, Excise,CstSuffered,transferindetail.discountper, transferindetail.taxper,0 as discountrs,0 as DisForNet " & _
                               "FROM transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno " & _
                               "Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        StrSelect_TransferOut = "SELECT creditdate as sdate,0 AS actualrate,quantityfree AS qtyfree,orgmrp, creditdetail.quantity AS qtybilled, creditdetail.rate1 AS purchaserate, creditdetail.mrp, 0 AS Excise,0 AS CstSuffered,creditdetail.discountper, creditdetail.taxtype as taxper,0 as discountrs,0 as DisForNet " & _
                                "FROM credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno " & _
                                "Where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Dim RevPurcahse As String
        ' Only reverse-charge lines of purchase bills ('PUR') with ITC = 1 count as input, and
        ' OrgMrp is 0 here, so the loop falls back to mrp.
        RevPurcahse = "SELECT purchase.sdate,0 AS actualrate, purrevchargedetail.freequantity AS qtyfree, 0 AS OrgMrp, purrevchargedetail.quantity AS qtybilled, purrevchargedetail.purchaserate, purrevchargedetail.mrp, 0 AS Excise, 0 AS CstSuffered, purrevchargedetail.discountper, purrevchargedetail.taxplan AS taxper, 0 AS discountrs, 0 AS DisForNet FROM (purchase INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) INNER JOIN product ON purrevchargedetail.pno1 = product.pno1 Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# And ITC = 1 and purrevchargedetail.invtype='PUR'"

        ' UNION ALL keeps identical lines from different bills, where a plain UNION would merge
        ' them into one.
        strSQL = StrSelect_Summary & " union all " & StrSelect_TransferIn & " union all " & StrSelect_TransferOut & " union all " & RevPurcahse
        Tdp4 = pmsFillTable(strSQL, cnPMS2)
        dgSTAT.Rows.Add()

        ' Each line's tax comes from pmsCalTaxAmt on the plans loaded once; its breakup gives one
        ' temp4 row per GST tax account (the accounttype 20 parties). Excise and CstSuffered are the
        ' loading per quantity, and the scheme rate (actualrate) replaces the purchase rate as
        ' RG_GetSaleRate decides.
        Dim dtPlanIn As DataTable = pmsFillTable("Select * from taxplan", cnPMS2)
        Dim dtStrIn As DataTable = pmsFillTable("select * from taxplanstructure", cnPMS2)
        Dim dtTaxAcIn As DataTable = pmsFillTable("select party.pname,party.pcode from party where accounttype=20", cnPMS2)
        For i As Integer = 0 To Tdp4.Rows.Count - 1
            Dim ln As DataRow = Tdp4.Rows(i)
            OrgMrp = Val(ln.Item("orgmrp").ToString)
            ' A nonzero orgmrp wins over mrp, e.g. orgmrp 0 and mrp 50 give 50, while orgmrp 45
            ' gives 45.
            NetMrp = IIf(OrgMrp <> 0, OrgMrp, Val(ln.Item("mrp").ToString))
            actrt = Val(ln.Item("actualrate").ToString)
            Dim Rate1 As Double = RG_GetSaleRate(cnPMS2, actrt, Val(ln.Item("purchaserate").ToString), ln.Item("taxper").ToString)
            ' For example Excise 2 and CstSuffered 1.5 give 3.5; credit and reverse-charge lines
            ' select both as 0.
            Dim PercentCess As Double = Val(ln.Item("Excise").ToString) + Val(ln.Item("CstSuffered").ToString)
            ' The discount amount passed is discountrs plus DisForNet, which every arm of the
            ' union selects as 0, so this argument is always 0 here.
            RG_TaxLineToTemp4(cnPMS2, "P", ln.Item("sdate"), ln.Item("taxper").ToString, Val(ln.Item("qtybilled").ToString), Val(ln.Item("qtyfree").ToString), Rate1, NetMrp, Val(ln.Item("discountper").ToString), PercentCess, Val(ln.Item("discountrs").ToString) + Val(ln.Item("DisForNet").ToString), dtPlanIn, dtStrIn, dtTaxAcIn)
        Next

        ' Keeps the normal path from falling into the error handler.
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    ''' <summary>
    ''' Decides from the month number alone, plus a divisible-by-4 test on the year for February,
    ''' e.g. month 2 of 2024 gives 29 and of 2023 gives 28; any month other than 2, 4, 6, 9 or 11,
    ''' including out-of-range values, gives 31.
    ''' </summary>
    Private Function RG_DaysInMonth(ByVal pMonth As Long, ByVal pYear As Long) As Long

        On Error Resume Next
        Dim pdays As Integer

        pdays = 0
        Select Case pMonth
            Case 2
                If pYear Mod 4 = 0 Then pdays = 29 Else pdays = 28
            Case 4, 6, 9, 11
                pdays = 30
            Case Else
                pdays = 31
        End Select
        RG_DaysInMonth = pdays

    End Function

End Module
