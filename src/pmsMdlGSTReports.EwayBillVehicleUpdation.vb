' Builds the rows of an e-way bill vehicle updation grid from sales and stock transfers, and also
' drives a separate GSTR-3B grid. The public MR_EWAYBILLVehicleUpdation opens a connection and
' shapes an empty table with MR_CreateColumnVehicleUpdation. The private overload of the same name
' then queries the documents and fills that table by column position, after which the table is
' bound to the grid and the connection is closed. The private overload also rebuilds the temp
' table with tax names and rates before it queries, and can hand a copy of its result back through
' a ByRef table. Every routine runs under On Error Resume Next, so a failing statement is skipped
' and the rest still runs.
Imports System.Collections.Specialized
Imports System.Data.OleDb
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds 45 untyped (Object) columns in a fixed order. Under On Error Resume Next, a column name
    ''' that already exists in dtAdv raises a duplicate-name error that is skipped, so a second call
    ''' on the same table adds nothing new.
    ''' </summary>
    Private Sub MR_CreateColumnEWAYBILLSYSTEM(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("GSTIN/Transporter ID", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Legal Name", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Address", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Place", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("State", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Pincode", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Supply Type", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Sub Type", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Doc Type", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Doc No", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Doc Date", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("From_OtherPartyName", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("From_GSTIN", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("From_Address1", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("From_Address2", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("From_Place", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("From_Pin Code", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("From_State", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("To_OtherPartyName", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("To_GSTIN", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("To_Address1", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("To_Address2", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("To_Place", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("To_Pin Code", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("To_State", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Product", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Description", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("HSN", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Unit", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Qty", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Assessable value", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Tax Rate(S+C+I+Cess)", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("CGST Amount", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("SGST Amount", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("IGST Amount", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("CESS Amount", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Mode", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Distance level(km)", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Name", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Trans ID", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Trans DocNo", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Date", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Vehicle No", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Errors List", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Gross", GetType(System.Object)))
    End Sub

    ''' <summary>
    ''' Fills grid dg with one vehicle-updation row per qualifying document. src only chooses the
    ''' useCusParty flag that is passed on, and qtype chooses which document kinds are queried. When
    ''' flag is True, dtmain2 receives a copy of the result.
    ''' </summary>
    Public Sub MR_EWAYBILLVehicleUpdation(ByVal dg As System.Windows.Forms.DataGridView, ByVal prjname As String, ByVal p_Dt11 As Date, _
                               ByVal p_Dt22 As Date, Optional ByVal src As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False, Optional ByVal qtype As Integer = 1)
        On Error Resume Next
        Dim dtparameter As New DataTable
        Dim dtfdata As New DataTable
        Dim dtdata As New DataTable
        Dim dtcompany As New DataTable
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        dtparameter = New DataTable
        dtfdata = New DataTable
        dtdata = New DataTable
        dtcompany = New DataTable
        dtcompany.Rows.Clear()
        dtcompany.Columns.Clear()
        ' The company table is loaded here, but the company columns written into each row come
        ' from the private overload's own query.
        dtcompany = pmsFillTable("Select * from company", cn)

        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()
        dtAdv = New DataTable
        dtAdv.TableName = "SaleTable"
        ' Called on the same open connection before the table is shaped and filled.
        pmsLoadGrossGSTR1(cn)
        ' The columns must exist before the fill, because the private overload writes every value
        ' by column index, not by name.
        MR_CreateColumnVehicleUpdation(dtAdv)
        ' src = 0 passes useCusParty = True, and any other value passes False.
        If src = 0 Then
            MR_EWAYBILLVehicleUpdation(dtAdv, p_Dt11, p_Dt22, prjname, cn, True, dtmain2, flag, qtype)
        Else
            MR_EWAYBILLVehicleUpdation(dtAdv, p_Dt11, p_Dt22, prjname, cn, False, dtmain2, flag, qtype)
        End If
        ' DataSource is cleared first because a DataGridView that is still data-bound throws on
        ' Rows.Clear. Rebinding afterwards makes the grid rebuild its columns from dtAdv.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv
        cn.Close()
    End Sub
    ''' <summary>
    ''' Appends one row to dtMain for each sale or transfer returned by the query. Rows are
    ''' addressed by a counter that starts at 0, so dtMain must be empty on entry, or existing rows
    ''' would be overwritten while new blank rows are appended.
    ''' </summary>
    Private Sub MR_EWAYBILLVehicleUpdation(ByVal dtMain As DataTable, ByVal FromDate As Date,
                            ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, _
                               Optional ByVal useCusParty As Boolean = True, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flagg As Boolean = False, Optional ByVal qtype As Integer = 1)
        On Error Resume Next
        Dim dtparameter As New DataTable
        Dim dtfdata As New DataTable
        Dim dtdata As New DataTable
        Dim dtcompany As New DataTable
        Dim rowR As DataRow
        Dim ttcgstper As Double, ttsgstper As Double, ttigstper As Double
        Dim dtTaxPlan As New DataTable
        Dim dtTaxplanstructure As New DataTable
        Dim dtParty As New DataTable
        Dim dtCom As New DataTable
        ' dtmain2 is emptied of rows and columns before it is refilled at the end. If dtmain2 is
        ' Nothing, the resulting error is skipped.
        If flagg = True Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If
        ttcgstper = 0
        ttsgstper = 0
        ttigstper = 0

        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxplanstructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        ' Only row 0 of Company is read later. It supplies the GSTIN, name, city and pincode that
        ' are written into every output row.
        dtCom = pmsFillTable("select * from Company", asCon)

        Dim sql As String = ""
        Dim sql1 As String, sql2 As String
        sql2 = ""
        sql1 = ""
        Dim rowcnt As Integer, rowaddr As Integer
        rowaddr = 0
        rowcnt = 0
        Dim strPlace As String = ""
        Dim strFromProvider As String = ""
        Dim strFromGstin As String = ""
        Dim StrFromState As String = ""
        Dim strFromPincode As String = ""

        Dim select1 As String
        Dim select2 As String
        Dim dtsale As New DataTable
        Dim dtdata1 As New DataTable
        Dim dttaxpercent As New DataTable
        Dim intraGross As Integer = 0, interGross As Integer = 0
        ' Val reads the leading number of the stored text, so "12abc" gives 12 and non-numeric
        ' text gives 0. A missing parameter row also leaves 0.
        dtparameter = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTRAGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If dtparameter.Rows.Count > 0 Then
            If dtparameter.Rows(0)("FieldValue1").ToString <> "" Then
                intraGross = Val(dtparameter.Rows(0)("FieldValue1").ToString)
            End If
        Else
            intraGross = 0
        End If
        dtparameter.Dispose()
        ' Read the same way as INTRAGROSS: a missing row or an empty value leaves 0.
        dtparameter = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTERGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If dtparameter.Rows.Count > 0 Then
            If dtparameter.Rows(0)("FieldValue1").ToString <> "" Then
                interGross = Val(dtparameter.Rows(0)("FieldValue1").ToString)
            End If
        Else
            interGross = 0
        End If
        dtparameter.Dispose()

        ' temp is emptied on every run, so rates from an earlier run never mix with this one.
        select1 = "delete * from temp"
        dtdata1 = pmsFillTable(select1, asCon)
        ' Tax plans with no GSTTYPE = 1 structure row keep their full percent, and rows whose
        ' gsttype is 0 are left out.
        select1 = "select distinct taxname,percent as per1,taxplanstructure.gsttype" & _
          " from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo" & _
          " where account not in (select t2.AccountNo from taxplanstructure as t2 where t2.GSTTYPE=1) and gsttype<>0"

        ' Tax plans that have a GSTTYPE = 1 structure row get half the percent per row, so an 18
        ' percent plan is stored as 9.
        select2 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype " & _
             " from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo" & _
             " where account in (select t2.AccountNo from taxplanstructure as t2 where t2.GSTTYPE=1)" & _
            " order by per1,taxname"
        ' The trailing ORDER BY applies to the whole UNION ALL, sorting both halves together by
        ' rate and then by tax name.
        dtdata1 = pmsFillTable(select1 & " union all " & select2, asCon)
        For i = 0 To dtdata1.Rows.Count - 1
            ' Single quotes in the tax name are doubled so the literal stays valid. The rate is
            ' formatted with the invariant culture, so 2.5 is written as 2.5 and not 2,5 under a
            ' comma-decimal locale.
            select1 = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtdata1.Rows(i).Item(0).ToString, "'", "''") & "'," & Convert.ToString(dtdata1.Rows(i).Item(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dtdata1.Rows(i).Item(2) & ")"
            dttaxpercent = pmsFillTable(select1, asCon)
        Next i
        dtdata1.Dispose()
        dttaxpercent.Dispose()
        ' Only the PMS and JMS project names, in any letter case, build a query. For any other
        ' name dtsale stays an empty table and no rows are added.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' Sales are included only when rdpermit is filled. The nested IIf then picks the field
            ' the transport mode needs: Road needs a vehicle number, Rail and Ship need an lrno,
            ' and Air needs both lrno and Remarks.
            sql1 = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,party.city,party.pincode, " & _
            " StateMaster.StateName, sale.gross, " & _
            " sale.lrno,sale.lrdate,sale.VehicleNo,sale.rdpermit, sale.PLACEOFSUPPLY,sale.PLACEOFDELIVERY,sale.transport, sale.invtype as StateType,transmode.transmodename " & _
            " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)left join transmode on sale.transmodeno=transmode.sno) " & _
            " where (sale.rdpermit<>'' AND sale.rdpermit IS NOT NULL) and iif(transmode.transmodename='Road',(vehicleno<>'' AND vehicleno IS NOT NULL),iif(transmode.transmodename='Rail',(lrno<>'' AND lrno IS NOT NULL),iif(transmode.transmodename='Ship',(lrno<>'' AND lrno IS NOT NULL),iif(transmode.transmodename='Air',(lrno<>'' AND lrno IS NOT NULL) and (Remarks <>'' and Remarks IS NOT NULL )))))"

            ' Transfers apply the same filter as sales. The state name here is joined on the
            ' transfer's own STATECODE rather than the party's, and seriesname is fixed to an
            ' empty string so the columns line up with the sales query in a UNION ALL.
            sql2 = " SELECT distinct  'T' as doctype,transferout.invno,'' as seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.city,party.pincode, " & _
            " StateMaster.StateName, transferout.gross, " & _
            " transferout.lrno,transferout.lrdate,transferout.VehicleNo,transferout.rdpermit, transferout.PLACEOFSUPPLY,transferout.PLACEOFDELIVERY,transferout.transport,transferout.invtype as StateType,transmode.transmodename " & _
            " FROM (((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1)  LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON transferout.STATECODE = StateMaster.StateCode)left join transmode on transferout.transmodeno=transmode.sno) " & _
            " where (transferout.rdpermit<>'' AND transferout.rdpermit IS NOT NULL) and  iif(transmode.transmodename='Road',(vehicleno<>'' AND vehicleno IS NOT NULL),iif(transmode.transmodename='Rail',(lrno<>'' AND lrno IS NOT NULL),iif(transmode.transmodename='Ship',(lrno<>'' AND lrno IS NOT NULL),iif(transmode.transmodename='Air',(lrno<>'' AND lrno IS NOT NULL) and (Remarks <>'' and Remarks IS NOT NULL )))))"

            ' qtype 3 combines sales and transfers, 2 selects transfers only and 1 selects sales
            ' only. Any other value leaves sql empty.
            If qtype = 3 Then
                sql = sql1 & " union all " & sql2 & " order by  lrdate,lrno,seriesname,csno"
            ElseIf qtype = 2 Then
                sql = sql2 & " order by  lrdate,lrno,csno"
            ElseIf qtype = 1 Then
                sql = sql1 & " order by  lrdate,lrno,seriesname,csno"
            End If
            dtsale = pmsFillTable(sql, asCon)
        End If
        Dim strToPlace As String = ""
        Dim strDocNo As String = ""
        Dim strDocType As String = ""
        Dim strprovider As String = ""
        Dim strtotal As String = ""
        Dim strState As String = ""
        Dim strStockReceived As String = ""
        Dim strStockAmt As String = ""
        Dim rowCus As Integer = 0
        Dim rowSup As Integer = 0
        Dim rowD As Integer = 0
        Dim rowStock As Integer = 0
        Dim rowGoods As Integer = 0
        Dim rowadv As Integer = 0

        ' Each source row fills columns by index as laid out in MR_CreateColumnVehicleUpdation.
        ' Columns 4 (State), 12 (Reason for Updation*) and 13 (Remarks) are never written and stay
        ' empty.
        For rowD = 0 To dtsale.Rows.Count - 1
            rowR = dtMain.NewRow()
            dtMain.Rows.Add(rowR)
            ' If Company has no rows, these four assignments fail and are skipped, and the row
            ' keeps only the document fields.
            dtMain.Rows(rowadv)(0) = dtCom.Rows(0)("bstno")
            dtMain.Rows(rowadv)(1) = dtCom.Rows(0)("name")
            dtMain.Rows(rowadv)(2) = dtCom.Rows(0)("city")
            dtMain.Rows(rowadv)(3) = dtCom.Rows(0)("pincode")
            ' Column 7 is Vehicle No, and column 10 (From Place*) takes the party city returned by
            ' the query.
            dtMain.Rows(rowadv)(7) = dtsale.Rows(rowD)("VehicleNo")
            dtMain.Rows(rowadv)(10) = dtsale.Rows(rowD).Item("city").ToString
            ' dtsale only has rows when this same project-name test passed earlier, so inside this
            ' loop the transport mode is written for every row.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                dtMain.Rows(rowadv)(6) = dtsale.Rows(rowD).Item("transmodename")
            End If

            dtMain.Rows(rowadv)(11) = dtsale.Rows(rowD).Item("statename")
            ' The rdpermit value goes into column 5 (E-Way Bill No*), and lrno and lrdate go into
            ' the Trans Doc No and Trans Doc Date columns.
            dtMain.Rows(rowadv)(5) = dtsale.Rows(rowD).Item("rdpermit")
            dtMain.Rows(rowadv)(8) = dtsale.Rows(rowD).Item("lrno")
            dtMain.Rows(rowadv)(9) = dtsale.Rows(rowD).Item("lrdate")
            ' rowadv moves in step with the row just added, which keeps the index and the new row
            ' aligned only when dtMain started empty.
            rowadv = rowadv + 1
        Next

        If flagg = True Then
            ' The assignment replaces the caller's dtmain2 reference with a copy holding both the
            ' structure and the data of dtMain.
            dtmain2 = dtMain.Copy
        End If

    End Sub
    ''' <summary>
    ''' Defines the 14 output columns. Their order is the contract the fill loop relies on, since it
    ''' writes by position (0 = GSTIN … 13 = Remarks), so inserting or reordering a column shifts
    ''' every value written by the fill.
    ''' </summary>
    Private Sub MR_CreateColumnVehicleUpdation(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("GSTIN", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Name", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Place", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Pincode", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("State", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("E-Way Bill No*", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Mode*", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Vehicle No", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Doc No", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Doc Date", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("From Place*", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("From State", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Reason for Updation*", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("Remarks", GetType(System.Object)))

    End Sub
    ''' <summary>
    ''' Binds dtAdv to grid dg after MR_PrepairDataTableGSTR3B has been given the table, the
    ''' company's year range and the dtOut dictionary. The same dtOut is then returned to the
    ''' caller.
    ''' </summary>
    Public Function MR_GSTR3BTMS(ByVal dg As System.Windows.Forms.DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0) As ListDictionary
        On Error Resume Next
        Dim dtparameter As New DataTable
        Dim dtfdata As New DataTable
        Dim dtdata As New DataTable
        Dim dtcompany As New DataTable
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        dtparameter = New DataTable
        dtfdata = New DataTable
        dtdata = New DataTable
        dtcompany = New DataTable
        dtcompany.Rows.Clear()
        dtcompany.Columns.Clear()
        dtcompany = pmsFillTable("Select * from company", cn)
        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()
        dtAdv = New DataTable
        dtAdv.TableName = "SaleTable"
        Dim dtOut As New ListDictionary
        Dim dtOutCN As New ListDictionary
        If src = 0 Then
            ' The date range is the company's yearfrom and yearto taken from row 0. src = 0 passes
            ' True as the last argument, and any other value passes False.
            MR_PrepairDataTableGSTR3B(dtAdv, dtcompany.Rows(0)("yearfrom"), dtcompany.Rows(0)("yearto"), prjname, dtOut, cn, True)
        Else
            MR_PrepairDataTableGSTR3B(dtAdv, dtcompany.Rows(0)("yearfrom"), dtcompany.Rows(0)("yearto"), prjname, dtOut, cn, False)
        End If
        ' As in the vehicle grid, DataSource is cleared before Rows.Clear so the call does not
        ' throw on a bound grid, and then the new table is bound.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv
        cn.Close()
        ' Returned after the connection is closed, so the caller receives whatever the prepare
        ' step left in dtOut.
        Return dtOut
    End Function

End Module
