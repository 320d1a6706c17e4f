' Builds supplier master rows for an e-way bill export from purchase and inward-transfer
' documents, and binds a system-level e-way bill table to a grid. MR_CreateColumnEWAYBILLSUPPLIER
' lays out the twelve columns that the supplier routine writes by position, so it must run on the
' target table before MR_EWAYBILLGSTR1SUPPLIER fills it. The supplier routine reads gross
' thresholds and the company state to decide which documents qualify, then writes one row for each
' distinct party combination it finds. MR_EWAYBILLSYSTEM opens its own connection and fills a
' table through MR_CreateColumnEWAYBILLSYSTEM and MR_EWAYBILLGSTR1SYSTEM, then shows that table in
' the grid.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain with supplier rows. qtype 1 reads purchases, 2 reads inward transfers and 3
    ''' reads both. When flagg is True, dtmain2 is reset and then receives a copy of the result.
    ''' </summary>
    Private Sub MR_EWAYBILLGSTR1SUPPLIER(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByRef dtmain2 As System.Data.DataTable = Nothing, Optional ByVal flagg As Boolean = False, Optional qtype As Integer = 1)
        ' Any failing statement is skipped and execution carries on. A failed pmsFillTable
        ' therefore leaves the variable holding whatever table it held before.
        On Error Resume Next


        Dim rsHSNCode As New DataTable
        Dim rsMain As New DataTable
        Dim rsNoOfDays As New DataTable
        Dim rsSale As New DataTable
        Dim smRow As DataRow
        Dim snReturn, snDebit, snAdv As Double
        Dim sca, st, lbs, sta, sct, cscon, scc, nof, nop, nx As Integer
        Dim strs, str1, str, spFirst, strCR1, Cnl, tmp3, tmp4, tmp5, tmp6, tmp8, tmp9, tmp10, tmp12, tmp13, tmp14, tmp15, tmp16 As String
        Dim dtPlan As New DataTable
        Dim dtPlanDetail As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable

        ' Rows and columns are cleared so the copy made at the end fully replaces the caller's
        ' table.
        If flagg = True Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If
        snReturn = 0.0
        snDebit = 0.0
        snAdv = 0.0

        dtPlan = pmsFillTable("Select * from taxplan", asCon)
        dtPlanDetail = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)

        Dim uqr As String = ""
        strCR1 = ""
        spFirst = ""
        st = 0
        sca = 0
        Cnl = ""
        tmp5 = ""
        tmp6 = ""
        tmp3 = ""
        tmp4 = ""

        Dim rsData As New DataTable
        Dim snos As New DataTable
        Dim snoss As New DataTable
        nof = 0
        nop = 0
        ' nof is the intra-state gross threshold. A missing row leaves it at 0, a blank value
        ' keeps the earlier 0, and non-numeric text becomes 0 through Val, so then any positive
        ' gross qualifies.
        rsHSNCode = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTRAGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If rsHSNCode.Rows.Count > 0 Then
            If rsHSNCode.Rows(0)("FieldValue1").ToString <> "" Then
                nof = Val(rsHSNCode.Rows(0)("FieldValue1").ToString)
            Else
            End If
        Else
            nof = 0
        End If
        rsHSNCode.Dispose()
        ' nop is the inter-state threshold and is read the same way.
        rsHSNCode = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTERGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If rsHSNCode.Rows.Count > 0 Then
            If rsHSNCode.Rows(0)("FieldValue1").ToString <> "" Then
                nop = Val(rsHSNCode.Rows(0)("FieldValue1").ToString)
            Else
            End If
        Else
            nop = 0
        End If
        rsHSNCode.Dispose()

        ' The temp table is emptied and then refilled with one row for each tax name, rate and GST
        ' type.
        strs = "delete * from temp"
        snos = pmsFillTable(strs, asCon)

        strs = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        ' Plans that have a GSTTYPE=1 structure row get half the percent for each component, so 18
        ' gives 9. Other plans keep the full rate, and their GST type 0 rows are excluded.
        str1 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"


        snos = pmsFillTable(strs & " union all " & str1, asCon)
        For l As Integer = 0 To snos.Rows.Count - 1
            ' The rate is written with the invariant culture so the SQL always has a dot
            ' separator, giving 2.5 and not 2,5. Single quotes in names are doubled.
            strs = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(snos.Rows(l)(0).ToString, "'", "''") & "'," & Convert.ToString(snos.Rows(l)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & snos.Rows(l)(2) & ")"
            snoss = pmsFillTable(strs, asCon)
        Next
        snos.Dispose()
        snoss.Dispose()

        ' Only PMS and JMS build a query. Any other prjname leaves rsData empty, so dtMain gets no
        ' rows.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            'Purchase
            spFirst = "SELECT distinct Purchase.pcode as PartyCode,purchase.partypincode, party.pname as PartyName, IIF(party.bstno<>'' AND party.bstno IS NOT NULL,party.bstno,'UnReg') as pbstno,   Party.STATECODE,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode,Purchase.PartyDistanceInKM as distanc,party.PartyDistanceInKM as pkm,StateMaster.StateName  FROM ((((Purchase LEFT JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) LEFT JOIN product ON Purchasedetail.pno1 = product.pno1)  LEFT JOIN party ON Purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  where iif(Party.STATECODE <> '" & Replace(dtCompany.Rows(0)("STATECODE").ToString, "'", "''") & "',Purchase.gross > " & nop & " ,Purchase.gross > " & nof & " ) and Purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0  or product.gstProdCategory is null )  "
            ' Only transfers with postinginaccount = -1 are read. The state name here is joined on
            ' the transfer's own STATECODE, not the party's.
            strCR1 = " SELECT distinct  transferin.pcode as PartyCode,transferin.partypincode, party.pname as PartyName, IIF(party.bstno<>'' AND party.bstno IS NOT NULL,party.bstno,'UnReg') as pbstno,   party.STATECODE,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode,transferin.PartyDistanceInKM as distanc,party.PartyDistanceInKM as pkm,StateMaster.StateName  FROM ((((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.Sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1)  LEFT JOIN party ON transferin.pcode = party.pcode) left JOIN StateMaster ON transferIN.STATECODE = StateMaster.StateCode)  where transferin.postinginaccount=-1 and iif(Party.STATECODE <> '" & Replace(dtCompany.Rows(0)("STATECODE").ToString, "'", "''") & "',transferin.gross > " & nop & " ,transferin.gross > " & nof & " ) AND transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0 or product.gstProdCategory is null )  "

            ' Any qtype other than 1, 2 or 3 leaves uqr empty, so the outer query has no source.
            If qtype = 3 Then
                uqr = spFirst & " union all " & strCR1
            ElseIf qtype = 2 Then
                uqr = strCR1
            Else
                If qtype = 1 Then
                    uqr = spFirst
                End If
            End If

            str = ""

            ' The outer DISTINCT collapses duplicates made by the detail join and the union. One
            ' party repeats only when the document pincode or distance differs.
            str = "SELECT distinct  PartyCode,partypincode,  PartyName, pbstno, STATECODE,city,address1,address2,email,phone1,pincode,distanc,pkm,StateName from ( " & uqr & " )"
            rsData = pmsFillTable(str & " order by  pbstno,PartyName", asCon)
        End If

        tmp13 = ""
        tmp14 = ""
        tmp15 = ""
        tmp16 = ""
        tmp8 = ""
        tmp9 = ""
        tmp10 = ""
        tmp12 = ""
        lbs = 0
        sta = 0
        sct = 0
        cscon = 0
        scc = 0
        nx = 0
        ' nx counts from 0 while rows are appended, so dtMain must start empty. Otherwise the
        ' writes would land on existing rows and the new rows would stay blank.
        For sct = 0 To rsData.Rows.Count - 1
            smRow = dtMain.NewRow
            dtMain.Rows.Add(smRow)
            ' Column 0 always holds the company's GSTIN.
            dtMain.Rows(nx).Item(0) = dtCompany.Rows(0)("bstno")
            ' Registered rows get only the status and the party GSTIN. Name, address and contact
            ' columns are filled only for unregistered parties.
            If rsData.Rows(sct)("pbstno").ToString <> "UnReg" Then
                'Reg
                dtMain.Rows(nx).Item(1) = "Reg"
                dtMain.Rows(nx).Item(2) = rsData.Rows(sct)("pbstno")
            Else

                dtMain.Rows(nx).Item(1) = "UnReg"
                dtMain.Rows(nx).Item(2) = ""
                dtMain.Rows(nx).Item(3) = rsData.Rows(sct)("PartyName").ToString
                dtMain.Rows(nx).Item(4) = rsData.Rows(sct)("address1").ToString
                dtMain.Rows(nx).Item(5) = rsData.Rows(sct)("address2").ToString
                dtMain.Rows(nx).Item(6) = rsData.Rows(sct)("city").ToString
                ' The pincode stored on the document is preferred, and the party master pincode is
                ' used when it is blank.
                If Not IsDBNull(rsData.Rows(sct)("partypincode").ToString) Then
                    If rsData.Rows(sct)("partypincode").ToString <> "" Then
                        dtMain.Rows(nx).Item(7) = rsData.Rows(sct)("partypincode").ToString
                    Else
                        dtMain.Rows(nx).Item(7) = rsData.Rows(sct)("pincode").ToString
                    End If
                Else
                    dtMain.Rows(nx).Item(7) = rsData.Rows(sct)("pincode").ToString
                End If
                dtMain.Rows(nx).Item(8) = rsData.Rows(sct)("phone1")
                dtMain.Rows(nx).Item(9) = rsData.Rows(sct)("email")
                dtMain.Rows(nx).Item(10) = rsData.Rows(sct)("statename")

            End If
            ' A positive document distance wins; otherwise the party's default is used. With
            ' distanc 0 and pkm 120, the column gets 120.
            If Not IsDBNull(rsData.Rows(sct)("distanc")) Then
                If Val(rsData.Rows(sct)("distanc")) > 0 Then
                    dtMain.Rows(nx).Item(11) = rsData.Rows(sct)("distanc")
                Else
                    dtMain.Rows(nx).Item(11) = rsData.Rows(sct)("pkm")
                End If
            Else
                dtMain.Rows(nx).Item(11) = rsData.Rows(sct)("pkm")
            End If
            nx += 1
        Next
        ' Copy hands the caller a separate table holding both the structure and the data.
        If flagg = True Then
            dtmain2 = dtMain.Copy
        End If
    End Sub
    ''' <summary>
    ''' The column order matches indexes 0 to 11 written by MR_EWAYBILLGSTR1SUPPLIER, so adding or
    ''' reordering columns shifts every later field.
    ''' </summary>
    Private Sub MR_CreateColumnEWAYBILLSUPPLIER(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("GSTIN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Reg/UnReg", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SGSTIN", GetType(Object)))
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
    ''' The period passed on is the company's yearfrom to yearto; p_Dt11 and p_Dt22 do not take
    ''' part. src 0 passes True as the sixth argument and any other value passes False.
    ''' </summary>
    Public Sub MR_EWAYBILLSYSTEM(ByVal dg As DataGridView, ByVal prjname As String, ByVal p_Dt11 As Date, ByVal p_Dt22 As Date, Optional ByVal src As Integer = 0, Optional ByRef dtmain2 As System.Data.DataTable = Nothing, Optional ByVal flag As Boolean = False, Optional ByVal qtype As Integer = 0, Optional ByVal qtypes As Integer = 0)
        On Error Resume Next

        Dim rsData As New DataTable
        Dim rsSchedule As New DataTable
        Dim rsName As New DataTable
        Dim rsCName As New DataTable
        Dim npCon As New OleDbConnection
        ' This connection belongs to the routine and is closed at the end. Because errors are
        ' resumed, the Close is still reached after a failure.
        pmsOpenConnection(npCon)

        rsData = New DataTable
        rsSchedule = New DataTable
        rsName = New DataTable
        rsCName = New DataTable
        rsCName.Rows.Clear()
        rsCName.Columns.Clear()
        rsCName = pmsFillTable("Select * from company", npCon)
        Dim dt8 As New DataTable
        dt8.Clear()
        dt8.Columns.Clear()

        dt8 = New DataTable()
        dt8.TableName = "SaleTable"

        pmsLoadGrossGSTR1(npCon)
        MR_CreateColumnEWAYBILLSYSTEM(dt8)
        If src = 0 Then
            MR_EWAYBILLGSTR1SYSTEM(dt8, CDate(rsCName.Rows(0)("yearfrom")), CDate(rsCName.Rows(0)("yearto")), prjname, npCon, True, dtmain2, flag, qtype, qtypes)
        Else
            MR_EWAYBILLGSTR1SYSTEM(dt8, CDate(rsCName.Rows(0)("yearfrom")), CDate(rsCName.Rows(0)("yearto")), prjname, npCon, False, dtmain2, flag, qtype, qtypes)
        End If

        ' The grid is detached and cleared first, so columns from an earlier binding do not remain
        ' next to the new table's columns.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        dg.DataSource = dt8

        npCon.Close()
    End Sub


End Module
