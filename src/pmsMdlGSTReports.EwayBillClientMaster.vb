' Builds e-way bill party listings from sales and stock transfers. The client routine reads two
' gross thresholds from parameter2 and refills the temp table with GST tax names and rates. It
' then queries the distinct parties on qualifying documents in a date range and writes one row per
' party into a table laid out like MR_CreateColumnEWAYBILLCLIENT's twelve columns. The supplier
' entry point opens its own connection, prepares a table named SaleTable, passes it to
' MR_EWAYBILLGSTR1SUPPLIER and binds the result to a DataGridView. Every routine runs under On
' Error Resume Next, so a failing statement is skipped and the next one still runs.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain with one row per party found. When useCusParty is False the columns are added
    ''' here; otherwise dtMain must already hold at least twelve columns in the same order, because
    ''' values are written by index 0 to 11. When flagg is True, dtmain2 is emptied first and
    ''' receives a copy of dtMain at the end.
    ''' </summary>
    Private Sub MR_EWAYBILLGSTR1CLIENT(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDb.OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByRef dtmain2 As DataTable = Nothing, Optional flagg As Boolean = False, Optional qtype As Integer = 1)
        ' With errors ignored, a missing Company row or a bad query does not stop the routine;
        ' later steps run with whatever the failed step left behind, often an empty string or
        ' table.
        On Error Resume Next
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dt4 As New DataTable
        Dim dt6 As New DataTable
        Dim rowOn1 As DataRow
        Dim M As Double
        Dim TempDefAccountNo As Double
        Dim x1 As Double
        Dim x2 As Double
        Dim i As Integer
        Dim i1 As Integer
        Dim isValueInt As Integer
        Dim tbl1Du As Integer
        Dim tbl3Du As Integer
        Dim counter As Integer
        Dim k As Integer
        Dim strOpening As String
        Dim strsql9 As String
        Dim strsql10 As String
        Dim DataFound As String
        Dim k1 As String
        Dim k2 As String
        Dim k3 As String
        Dim k4 As String
        Dim k5 As String
        Dim k6 As String
        Dim k7 As String
        Dim k8 As String
        Dim k9 As String
        Dim k10 As String
        Dim k20 As String
        Dim k30 As String
        Dim k40 As String
        Dim k50 As String
        Dim k60 As String
        Dim k70 As String
        Dim k731 As String
        Dim IGSTRate As String
        Dim CESSRate As String
        Dim Temp As Integer
        Dim strQuery As String
        Dim tblplan As New DataTable
        Dim tbltaxplanstructure As New DataTable
        Dim tblParty As New DataTable
        Dim tblCompany As New DataTable
        If flagg = True Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If
        M = 0 : TempDefAccountNo = 0 : x1 = 0 : x2 = 0
        tblplan = pmsFillTable("Select * from taxplan", asCon)
        tbltaxplanstructure = pmsFillTable("select * from taxplanstructure", asCon)
        tblParty = pmsFillTable("select * from Party", asCon)
        ' Only the first Company row is read below: its STATECODE separates inter-state from
        ' intra-state parties, and its bstno fills the GSTIN column of every output row.
        tblCompany = pmsFillTable("select * from Company", asCon)
        Dim strGSTR1B2BSALE, strGSTR1B2BSALERETURN, strGSTRWithoutIGSTSale, strGSTRWithoutIGSTSaleReturn As String
        strGSTR1B2BSALE = "" : strGSTRWithoutIGSTSale = "" : strGSTRWithoutIGSTSaleReturn = "" : strGSTR1B2BSALERETURN = ""
        DataFound = "" : k = 0 : counter = 0
        Dim tblstrsql10 As New DataTable
        Dim tbltemp As New DataTable
        Dim tempsql As String
        Dim i3 As Integer
        Dim k21 As String
        Dim rng As Integer
        i3 = 0 : rng = 0
        Dim dtB2BTotal As New DataTable
        Dim dtB2CTotal As New DataTable
        ' The INTRAGROSS value becomes rng, the threshold for parties in the company's own state;
        ' a missing row or blank value leaves it at 0, so any positive gross passes.
        dtB2BTotal = pmsFillTable("Select FieldValue1 from parameter2 where ucase(FieldName1)='INTRAGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If dtB2BTotal.Rows.Count > 0 Then
            If dtB2BTotal.Rows(0)("FieldValue1").ToString <> "" Then
                rng = Val(dtB2BTotal.Rows(0)("FieldValue1").ToString)
            End If
        Else
            rng = 0
        End If
        dtB2BTotal.Dispose()
        ' The INTERGROSS value becomes i3, the threshold for parties in other states, with the
        ' same fallback to 0.
        dtB2BTotal = pmsFillTable("Select FieldValue1 from parameter2 where ucase(FieldName1)='INTERGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If dtB2BTotal.Rows.Count > 0 Then
            If dtB2BTotal.Rows(0)("FieldValue1").ToString <> "" Then
                i3 = Val(dtB2BTotal.Rows(0)("FieldValue1").ToString)
            End If
        Else
            i3 = 0
        End If
        dtB2BTotal.Dispose()
        ' The temp table is emptied through pmsFillTable before it is refilled, so rates from
        ' earlier runs do not pile up.
        strsql10 = "delete * from temp"
        tblstrsql10 = pmsFillTable(strsql10, asCon)
        ' ro1 becomes a comma list of the GSTTYPE 1 account numbers, such as "101,102", for the IN
        ' and NOT IN filters below.
        tbltemp = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)
        Dim ro1 As String
        ro1 = ""
        For i = 0 To (tbltemp.Rows.Count) - 1
            If (ro1 = "") Then
                ro1 = tbltemp.Rows(i)("AccountNo").ToString
            Else
                ro1 = ro1 & "," & tbltemp.Rows(i)("AccountNo").ToString
            End If
        Next i
        strsql10 = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (" & ro1 & ") and gsttype<>0"
        ' With no GSTTYPE 1 accounts the list is empty, and "not in ()" would be invalid SQL, so
        ' the filter is dropped and only the first query is run.
        If ro1 = "" Then strsql10 = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where gsttype<>0"
        ' GSTTYPE 1 rates are halved, so an 18 percent plan is stored as 9. The trailing order by
        ' sorts the whole union by rate and then by tax name.
        tempsql = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (" & ro1 & ") order by per1,taxname"

        If ro1 = "" Then
            tbltemp = pmsFillTable(strsql10, asCon)
        Else
            tbltemp = pmsFillTable(strsql10 & " union all " & tempsql, asCon)
        End If
        For k = 0 To (tbltemp.Rows.Count) - 1
            ' Quotes in tax names are doubled for the SQL literal. The rate is written with the
            ' invariant culture so that 2.5 stays "2.5"; a comma decimal would split the values
            ' list.
            strsql10 = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(tbltemp.Rows(k)(0).ToString, "'", "''") & "'," & Convert.ToString(tbltemp.Rows(k)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & tbltemp.Rows(k)(2) & ")"
            tblstrsql10 = pmsFillTable(strsql10, asCon)
        Next
        tbltemp.Dispose()
        tblstrsql10.Dispose()
        Dim tblTemp1 As New DataTable
        ' For any other project name tblTemp1 stays empty, so the loop below adds no rows.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then

            If useCusParty = False Then
                MR_CreateColumnEWAYBILLCLIENT(dtMain)
            End If

            '*****sale
            strGSTR1B2BSALE = "SELECT distinct sale.pcode as PartyCode,sale.partypincode, party.pname as PartyName, IIF(party.bstno<>'' AND party.bstno IS NOT NULL,party.bstno,'UnReg') as pbstno,  " & _
                        "  Party.STATECODE,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode,sale.PartyDistanceInKM as distanc,party.PartyDistanceInKM as pkm,StateMaster.StateName  " & _
                        "FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  where iif(Party.STATECODE <> '" & Replace(tblCompany.Rows(0)("STATECODE").ToString, "'", "''") & "',sale.gross > " & i3 & " ,sale.gross > " & rng & " ) and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0  or product.gstProdCategory is null )  "

            ' Only transfers with postinginaccount = -1, Jet's True, are taken. The state name
            ' comes from the party's state, as the state code and the threshold test do.
            ' Dates are written MM/dd/yyyy because Jet reads # literals month-first.
            strGSTR1B2BSALERETURN = " SELECT distinct  transferout.pcode as PartyCode,transferout.partypincode, party.pname as PartyName, IIF(party.bstno<>'' AND party.bstno IS NOT NULL,party.bstno,'UnReg') as pbstno,  " &
                        "  party.STATECODE,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode,transferout.PartyDistanceInKM as distanc,party.PartyDistanceInKM as pkm,StateMaster.StateName  " &
                        "FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1)  LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  where transferout.postinginaccount=-1 and iif(Party.STATECODE <> '" & Replace(tblCompany.Rows(0)("STATECODE").ToString, "'", "''") & "',transferout.gross > " & i3 & " ,transferout.gross > " & rng & " ) AND transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0 or product.gstProdCategory is null ) "

            ' Both queries keep a document only when its gross exceeds i3 for a party outside the
            ' company's state, or rng otherwise. For example, with company state 27, i3 at 50000
            ' and rng at 100000, a 60000 sale to a state 29 party qualifies, but the same sale
            ' within state 27 does not. Only products of gstProdCategory 0, 1 or 3, or with none
            ' set, are counted.
            DataFound = ""
            ' qtype 1 takes sales, 2 takes transfers and 3 takes both; any other value leaves
            ' DataFound empty.
            If qtype = 3 Then
                DataFound = strGSTR1B2BSALE & " union all " & strGSTR1B2BSALERETURN
            ElseIf qtype = 2 Then
                DataFound = strGSTR1B2BSALERETURN
            ElseIf qtype = 1 Then
                DataFound = strGSTR1B2BSALE
            End If

            tempsql = ""

            ' The outer DISTINCT merges a party found in both sales and transfers when all its
            ' selected fields match. Rows are sorted by GSTIN text and then by name, so
            ' unregistered parties group under 'UnReg'.
            tempsql = "SELECT distinct  PartyCode,partypincode,  PartyName, pbstno, STATECODE,city,address1,address2,email,phone1,pincode,distanc,pkm,StateName from ( " & DataFound & " )"
            tblTemp1 = pmsFillTable(tempsql & " order by  pbstno,PartyName", asCon)
        End If

        k1 = "" : k2 = "" : k3 = "" : k4 = "" : k5 = "" : k6 = "" : k7 = "" : k8 = "" : k9 = "" : i1 = 0
        k10 = "" : k20 = "" : k30 = "" : k40 = "" : k50 = "" : k60 = "" : k70 = "" : k731 = "" : tbl1Du = 0
        tbl3Du = 0 : counter = 0 : isValueInt = 0
        ' Rows are addressed by i1 counting from 0, so values land on the newly added rows only
        ' when dtMain starts with no rows.
        For counter = 0 To tblTemp1.Rows.Count - 1
            rowOn1 = dtMain.NewRow()
            dtMain.Rows.Add(rowOn1)
            dtMain.Rows(i1)(0) = tblCompany.Rows(0)("bstno")
            ' Registered parties get only their GSTIN. Name, address, pincode, phone, email and
            ' state (columns 3 to 10) are filled only for unregistered parties.
            If tblTemp1.Rows(counter)("pbstno").ToString <> "UnReg" Then
                dtMain.Rows(i1)(1) = "Reg"
                dtMain.Rows(i1)(2) = tblTemp1.Rows(counter)("pbstno")
            Else
                dtMain.Rows(i1)(1) = "UnReg"
                dtMain.Rows(i1)(2) = ""
                dtMain.Rows(i1)(3) = tblTemp1.Rows(counter)("PartyName").ToString
                dtMain.Rows(i1)(4) = tblTemp1.Rows(counter)("address1").ToString
                dtMain.Rows(i1)(5) = tblTemp1.Rows(counter)("address2").ToString
                dtMain.Rows(i1)(6) = tblTemp1.Rows(counter)("city").ToString

                ' The pincode stored on the document is used when it is not blank; otherwise the
                ' party master's pincode is used.
                If IsDBNull(tblTemp1.Rows(counter)("partypincode").ToString) = False Then
                    If tblTemp1.Rows(counter)("partypincode").ToString <> "" Then
                        dtMain.Rows(i1)(7) = tblTemp1.Rows(counter)("partypincode").ToString
                    Else
                        dtMain.Rows(i1)(7) = tblTemp1.Rows(counter)("pincode").ToString
                    End If
                Else
                    dtMain.Rows(i1)(7) = tblTemp1.Rows(counter)("pincode").ToString
                End If
                dtMain.Rows(i1)(8) = tblTemp1.Rows(counter)("phone1")
                dtMain.Rows(i1)(9) = tblTemp1.Rows(counter)("email")
                dtMain.Rows(i1)(10) = tblTemp1.Rows(counter)("statename")
            End If
            ' The distance on the document wins when it is above 0. For example, a document
            ' distance of 0 with a party distance of 120 gives 120, and a null document distance
            ' also falls back to the party value.
            If IsDBNull(tblTemp1.Rows(counter)("distanc")) = False Then
                If Val(tblTemp1.Rows(counter)("distanc")) > 0 Then
                    dtMain.Rows(i1)(11) = tblTemp1.Rows(counter)("distanc")
                Else
                    dtMain.Rows(i1)(11) = tblTemp1.Rows(counter)("pkm")
                End If
            Else
                dtMain.Rows(i1)(11) = tblTemp1.Rows(counter)("pkm")
            End If
            i1 = i1 + 1
        Next
        ' dtmain2 gets an independent copy, so later changes to dtMain do not reach the caller's
        ' table.
        If flagg = True Then
            dtmain2 = dtMain.Copy()
        End If

    End Sub
    ''' <summary>
    ''' The column order is part of the contract: MR_EWAYBILLGSTR1CLIENT writes by position, so the
    ''' GSTIN column must stay at index 0 and Approximate Distance at index 11.
    ''' </summary>
    Private Sub MR_CreateColumnEWAYBILLCLIENT(ByVal dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("GSTIN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Reg/UnReg", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CGSTIN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Legal Name", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Address1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Address2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Place", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Pincode", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Mobile No", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Email Id", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("State", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Approximate Distance", GetType(Object)))

    End Sub
    ''' <summary>
    ''' Runs the supplier listing on its own connection and shows the result in dg. dtmain2, flag
    ''' and qtype are passed through unchanged to the fill routine.
    ''' </summary>
    Public Sub MR_EWAYBILLSUPPLIER(dg As DataGridView, ByVal prjname As String, ByVal p_Dt11 As Date, ByVal p_Dt22 As Date, Optional ByVal src As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False, Optional qtype As Integer = 1)
        On Error Resume Next
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dt4 As New DataTable
        Dim dt6 As New DataTable
        Dim con As New OleDb.OleDbConnection
        pmsOpenConnection(con)
        dt1 = New DataTable
        dt2 = New DataTable
        dt4 = New DataTable
        dt6 = New DataTable
        dt6.Rows.Clear()
        dt6.Columns.Clear()
        dt6 = pmsFillTable("Select * from company", con)

        Dim tblGSTR1 As New DataTable
        tblGSTR1.Clear()
        tblGSTR1.Columns.Clear()
        tblGSTR1 = New DataTable
        tblGSTR1.TableName = "SaleTable"
        ' pmsLoadGrossGSTR1 runs on the same open connection before the table is laid out and
        ' filled.
        pmsLoadGrossGSTR1(con)
        MR_CreateColumnEWAYBILLSUPPLIER(tblGSTR1)
        ' src 0 passes True as the sixth argument, and any other src passes False.
        If src = 0 Then
            MR_EWAYBILLGSTR1SUPPLIER(tblGSTR1, p_Dt11, p_Dt22, prjname, con, True, dtmain2, flag, qtype)
        Else
            MR_EWAYBILLGSTR1SUPPLIER(tblGSTR1, p_Dt11, p_Dt22, prjname, con, False, dtmain2, flag, qtype)
        End If
        ' The grid is unbound first because a DataGridView with a DataSource rejects Rows.Clear;
        ' clearing rows and columns afterwards also drops leftovers from an unbound layout.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = tblGSTR1
        ' The connection opened above is closed here after the grid is bound.
        con.Close()

    End Sub
End Module
