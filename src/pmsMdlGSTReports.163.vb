Partial Module pmsMdlGSTReports

    Public Sub RG_PrepareInputTax(ByVal P_Dt1 As String, ByVal P_Dt2 As String)

        On Error Resume Next

        Dim cnPMS2 As New OleDb.OleDbConnection

        pmsOpenConnection(cnPMS2)

        Dim strSQL As String, Tdp4 As DataTable = New DataTable()

        Dim rsDailySalesTax As New ADODB.Recordset, rsTaxPlan As New ADODB.Recordset, RsTaxStructure As New ADODB.Recordset
        Dim saccounts As String = ""
        Dim rsPartyDetail As New ADODB.Recordset
        Dim RsTransfer As New ADODB.Recordset
        Dim dgSTAT As New DataGridView

        strSQL = "delete from temp4"
        Tdp4 = pmsFillTable(strSQL, cnPMS2)

        dgSTAT.Rows.Add()
        strSQL = "select count(structurename) as mr from taxplanstructure"
        Tdp4 = pmsFillTable(strSQL, cnPMS2)

        dgSTAT.Rows.Add()
        strSQL = "SELECT  distinct taxplan.account FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN taxplan ON purchasedetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Tdp4 = pmsFillTable(strSQL, cnPMS2)
        dgSTAT.Rows.Add()


        Dim IsScheme As Double
        Dim tax, sur As Double, addmode, TaxAddMode As Double
        Dim gstbasic As Double
        Dim OrgMrp As Double, NetMrp As Double
        For Z As Integer = 0 To Tdp4.Rows.Count - 1
            If saccounts = "" Then
                saccounts = Tdp4.Rows(Z).Item("account").ToString
            Else
                saccounts = saccounts & "," & Tdp4.Rows(Z).Item("account").ToString
            End If
            rsDailySalesTax.MoveNext()
        Next

        If saccounts = "" Then Exit Sub


        Dim vtotalrecord As Integer
        strSQL = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & saccounts & ")"
        Tdp4 = pmsFillTable(strSQL, cnPMS2)
        dgSTAT.Rows.Add()
        vtotalrecord = Tdp4.Rows("qq").ToString
        strSQL = "select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & saccounts & ") order by pcode"
        Tdp4 = pmsFillTable(strSQL, cnPMS2)
        dgSTAT.Rows.Add()

        Dim StrSelect_Summary As String, StrSelect_TransferIn As String, StrSelect_TransferOut As String
        Dim actrt As Double
        Dim qbilled As Double, qtyfree As Double
        Dim FInalAmount As Double, DisForNet As Double
        Dim TaxableAmount As Double
        Dim taxsur1 As Double, sur1 As Double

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
        RevPurcahse = "SELECT purchase.sdate,0 AS actualrate, purrevchargedetail.freequantity AS qtyfree, 0 AS OrgMrp, purrevchargedetail.quantity AS qtybilled, purrevchargedetail.purchaserate, purrevchargedetail.mrp, 0 AS Excise, 0 AS CstSuffered, purrevchargedetail.discountper, purrevchargedetail.taxplan AS taxper, 0 AS discountrs, 0 AS DisForNet FROM (purchase INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) INNER JOIN product ON purrevchargedetail.pno1 = product.pno1 Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# And ITC = 1 and purrevchargedetail.invtype='PUR'"

        strSQL = StrSelect_Summary & " union all " & StrSelect_TransferIn & " union all " & StrSelect_TransferOut & " union all " & RevPurcahse
        Tdp4 = pmsFillTable(strSQL, cnPMS2)
        dgSTAT.Rows.Add()

        Dim p_Row As Integer
        Dim Tax1 As Double, Rate1 As Double, PercentCess As Double, Discount1 As Double
        For i As Integer = 0 To Tdp4.Rows.Count - 1
            Tax1 = Tdp4.Rows(i).Item("taxper").ToString
            qbilled = Tdp4.Rows(i).Item("qtybilled").ToString
            qtyfree = Tdp4.Rows(i).Item("qtyfree").ToString
            Rate1 = Tdp4.Rows(i).Item("purchaserate").ToString
            Discount1 = Tdp4.Rows(i).Item("discountper").ToString

            OrgMrp = 0
            OrgMrp = Tdp4.Rows(i).Item("orgmrp").Value
            If OrgMrp <> 0 Then
                NetMrp = OrgMrp
            Else
                NetMrp = Tdp4.Rows(i).Item("mrp").Value
            End If
            PercentCess = Tdp4.Rows(i).Item("Excise").Value + Tdp4.Rows(i).Item("CstSuffered").Value


            strSQL = "select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & LTrim(RTrim(Tax1)) & "' order by orderby"

            Tdp4 = pmsFillTable(strSQL, cnPMS2)
            dgSTAT.Rows.Add()

            actrt = 0

            If Not IsDBNull(Tdp4.Rows("actualrate").ToString) Then
                actrt = Val(Tdp4.Rows("actualrate").ToString)
            End If
            Rate1 = RG_GetSaleRate(cnPMS2, actrt, Tdp4.Rows("purchaserate").ToString, Tdp4)


            Dim purchaseTotal As Double
            Dim taxincrement As Double = 0
            Dim runningTotalMrp As Double = 0
            sur = 0
            Dim runningTotal As Double = 0
            Dim totalCes As Double = 0
            Dim rowTaxCalc As Double = 0
            Dim CesMrp As Double = 0
            Dim taxtotal As Double = 0 'running total of all taxes
            Dim improperCes As Double
            Dim rowTax As Double
            Dim mrpDisPer As Double
            Dim rowId As Integer
            Dim totalCurrentTax As Integer

            For j As Integer = 0 To Tdp4.Rows.Count - 1

                taxtotal = taxtotal + runningTotal

                taxsur1 = Tdp4.Rows("taxsur").ToString
                addmode = Tdp4.Rows("afterbefore").ToString
                sur1 = Tdp4.Rows("taxonrate").ToString
                IsScheme = Tdp4.Rows("taxonfree").ToString
                TaxAddMode = Tdp4.Rows("calculateon").ToString
                mrpDisPer = Tdp4.Rows("lessperonamt").ToString

                If sur1 = 1 Then

                    If IsScheme = 0 Then
                        purchaseTotal = Rate1 * qbilled
                        gstbasic = Rate1 * qbilled
                    Else
                        purchaseTotal = Rate1 * (qbilled + qtyfree)
                        gstbasic = Rate1 * (qbilled + qtyfree)
                    End If

                    If DisForNet > 0 Then
                        FInalAmount = DisForNet
                    Else
                        FInalAmount = gstbasic * Discount1 / 100
                    End If

                ElseIf sur1 = 2 Then
                    If IsScheme = 0 Then
                        purchaseTotal = NetMrp * qbilled
                    Else
                        purchaseTotal = NetMrp * (qbilled + qtyfree)
                    End If
                    FInalAmount = 0

                ElseIf sur1 = 3 Then
                    If IsScheme = 0 Then
                        purchaseTotal = ((100 / (100 + Val(Tdp4.Rows("percent").ToString))) * NetMrp * qbilled)
                    Else
                        purchaseTotal = ((100 / (100 + Val(Tdp4.Rows("percent").ToString))) * NetMrp * (qbilled + qtyfree))
                    End If
                    FInalAmount = 0
                End If

                If TaxAddMode = 2 Then
                    purchaseTotal = purchaseTotal
                Else
                    purchaseTotal = purchaseTotal + runningTotal
                End If

                ' FOR MRP LESS

                If mrpDisPer = 0 Then
                Else
                    purchaseTotal = purchaseTotal - (purchaseTotal * mrpDisPer / 100)
                End If

                If sur1 = 1 Then
                    If PercentCess = 0 Then
                    Else
                        purchaseTotal = purchaseTotal + (PercentCess * qbilled)
                    End If
                End If

                If DisForNet > 0 Then
                    FInalAmount = FInalAmount - (FInalAmount * DisForNet / 100)
                End If


                taxincrement = 0
                rowTax = purchaseTotal
                rowTaxCalc = rowTax
                If Val(Tdp4.Rows("percent").ToString) >= 0 Then

                    If Tdp4.Rows("taxsur").ToString = 2 Then
                        If TaxAddMode = 2 Then
                            rowTaxCalc = totalCes
                        Else
                            rowTaxCalc = CesMrp
                        End If
                    End If

                    If Tdp4.Rows("afterbefore").ToString = 1 Then
                        TaxableAmount = rowTaxCalc - FInalAmount
                    Else
                        TaxableAmount = rowTaxCalc
                    End If

                    If Tdp4.Rows("afterbefore").ToString = 1 Then
                        If Tdp4.Rows("taxsur").ToString = 3 Then
                            improperCes = CesMrp - improperCes + (rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100
                            tax = tax + (rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100
                            rowTax = rowTax - ((rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100)
                        Else
                            CesMrp = CesMrp - improperCes + (rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100
                            runningTotal = runningTotal + ((rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100)
                            taxincrement = (rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100
                            rowTax = rowTax + ((rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100)
                            runningTotalMrp = rowTaxCalc - FInalAmount

                        End If
                    Else
                        If rsTaxPlan("taxsur").Value = 3 Then
                            improperCes = CesMrp - improperCes + (rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100
                            tax = tax + (rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100
                            rowTax = rowTax - ((rowTaxCalc - FInalAmount) * Tdp4.Rows("percent").ToString / 100)
                        Else
                            CesMrp = CesMrp - improperCes + rowTaxCalc * Tdp4.Rows("percent").ToString / 100
                            runningTotal = runningTotal + (rowTaxCalc * Tdp4.Rows("percent").ToString / 100)
                            taxincrement = (rowTaxCalc * Tdp4.Rows("percent").ToString / 100)
                            rowTax = rowTax + (rowTaxCalc * Tdp4.Rows("percent").ToString / 100)
                            runningTotalMrp = rowTaxCalc

                        End If
                    End If

                    If totalCes = 0 Then
                        totalCes = runningTotal
                    End If

                    If Tdp4.Rows("taxsur").ToString = 1 Then
                        rowTaxCalc = rowTax
                    Else
                        If Tdp4.Rows("taxsur").ToString = 3 Then
                            rowTaxCalc = rowTax
                        End If
                    End If

                    totalCurrentTax = 0
                    rowId = 1

                    For k As Integer = 0 To Tdp4.Rows.Count - 1
                        If Tdp4.Rows("tx").ToString = Tdp4.Rows("pname").ToString Then
                            strSQL = "INSERT INTO temp4(string2,string3,string1,double1,double2,double3,double4)values('P','" & Tdp4.Rows("sdate").ToString & "','" & Tdp4.Rows("tx").ToString & "'," & Tdp4.Rows("pcode").ToString & "," & Format(Val(runningTotalMrp), "########0.00") & "," & Format(Val(taxincrement), "########0.00") & "," & Tdp4.Rows("gsttype").ToString & ")"
                            Tdp4 = pmsFillTable(strSQL, cnPMS2)
                            dgSTAT.Rows.Add()
                        End If
                        rowId = rowId + 1
                    Next
                End If

            Next
            p_Row = 0

        Next

    End Sub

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
