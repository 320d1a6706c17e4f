' Builds the consolidated e-way bill listing shown in a DataGridView, and also has a helper that
' seeds a three-row header block in an advance-adjustment table. A public entry point opens an OLE
' DB connection, loads gross settings, defines the output columns, and then hands the table to a
' filler. The filler selects qualifying sale and/or transfer-out documents and writes one row per
' document. The result is bound to the grid and, when requested, copied back through a ByRef
' table. The column builder must run first, because the filler writes by column index; the PROD
' entry point follows the same sequence with its own builder and filler.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Appends three rows and labels them as a fixed header block: row 0 holds the "Total ..."
    ''' captions, row 1 is blank, and row 2 holds the detail column captions. The table must already
    ''' have at least nine columns, and any assignment that fails is skipped silently.
    ''' </summary>
    Friend Sub MR_CreateColumnForATADJGSTR4(ByVal dtAdv As DataTable)

        On Error Resume Next

        Dim ds As DataRow
        Dim i As Integer = 0
        For i = 0 To 2
            ds = dtAdv.NewRow

            dtAdv.Rows.Add(ds)
        Next


        ' Rows are addressed as 0 to 2 rather than as the rows just added, so the labels land
        ' correctly only when the table had no rows on entry; otherwise existing rows are
        ' overwritten.
        For i = 0 To 2

            If i = 2 Then

                dtAdv.Rows(i)(0) = "Place Of Supply"
                dtAdv.Rows(i)(1) = "Supply Type"
                dtAdv.Rows(i)(2) = "Rate"
                dtAdv.Rows(i)(3) = "Gross Advance Paid"
                dtAdv.Rows(i)(4) = "Integrated Tax"
                dtAdv.Rows(i)(5) = "Central Tax"
                dtAdv.Rows(i)(6) = "State/UT Tax"
                dtAdv.Rows(i)(7) = "Cess"
                dtAdv.Rows(i)(8) = "Action"
            ElseIf i = 0 Then
                dtAdv.Rows(i)(0) = ""
                dtAdv.Rows(i)(1) = ""
                dtAdv.Rows(i)(2) = ""
                dtAdv.Rows(i)(3) = "Total Advance Paid"
                dtAdv.Rows(i)(4) = "Total Integrated Tax Paid"
                dtAdv.Rows(i)(5) = "Total Central Tax Paid"
                dtAdv.Rows(i)(6) = "Total State/UT Tax Paid"
                dtAdv.Rows(i)(7) = "Total Cess"
                dtAdv.Rows(i)(8) = ""
            Else

                dtAdv.Rows(i)(0) = ""
                dtAdv.Rows(i)(1) = ""
                dtAdv.Rows(i)(2) = ""
                dtAdv.Rows(i)(3) = ""
                dtAdv.Rows(i)(4) = ""
                dtAdv.Rows(i)(5) = ""
                dtAdv.Rows(i)(6) = ""
                dtAdv.Rows(i)(7) = ""
                dtAdv.Rows(i)(8) = ""
            End If
        Next
        ds = Nothing

    End Sub
    ''' <summary>
    ''' Entry point for the e-way bill grid. It opens its own connection, builds an empty
    ''' "SaleTable" with the e-way bill columns, lets MR_EWAYBILLGSTR1 fill it, then rebinds the
    ''' grid and closes the connection. When flag is set, the filled table is also copied into
    ''' dtmain2, which reaches the caller ByRef.
    ''' </summary>
    Public Sub MR_EWAYBILL(ByVal dg As DataGridView, ByVal prjname As String, ByVal p_Dt11 As Date, ByVal p_Dt22 As Date, Optional ByVal src As Integer = 0 _
                                       , Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False, Optional ByVal qtype As Integer = 1)
        On Error Resume Next
        Dim dtGen As New DataTable
        Dim dtB2C As New DataTable
        Dim dtB2B As New DataTable
        Dim dtcredit As New DataTable

        Dim asCON As New OleDbConnection

        Call pmsOpenConnection(asCon)

        dtGen = New DataTable
        dtB2B = New DataTable
        dtB2C = New DataTable
        dtcredit = New DataTable
        dtcredit.Rows.Clear()
        dtcredit.Columns.Clear()
        dtcredit = pmsFillTable("Select * from company", asCon)
        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        Call pmsLoadGrossGSTR1(asCon)

        ' Columns must exist before the filler runs, because it assigns cells by position 0 to 10.
        Call MR_CreateColumnEWAYBILL(dtMain)

        ' src = 0 is passed on as useCusParty = True, and any other value as False; the other
        ' arguments go through unchanged.
        If src = 0 Then
            Call MR_EWAYBILLGSTR1(dtMain, p_Dt11, p_Dt22, prjname, asCon, True, dtmain2, flag, qtype)
        Else
            Call MR_EWAYBILLGSTR1(dtMain, p_Dt11, p_Dt22, prjname, asCon, False, dtmain2, flag, qtype)
        End If

        ' The grid is detached from its old source first, because a DataGridView refuses
        ' Rows.Clear while it is data-bound; the columns are then cleared so the new table
        ' regenerates them.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain
        asCon.Close()
    End Sub
    ''' <summary>
    ''' Fills dtMain with one row per qualifying document, using thresholds from parameter2, the
    ''' company row, and the tax plan tables. On Error Resume Next makes a failing statement fall
    ''' through to the next one, so a missing table or value leaves cells empty instead of stopping
    ''' the report.
    ''' </summary>
    Private Sub MR_EWAYBILLGSTR1(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date _
                            , ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByRef dtmain2 As DataTable = Nothing _
                            , Optional ByVal flagg As Boolean = False, Optional ByVal qtype As Integer = 1)
        On Error Resume Next
        Dim dtGen As New DataTable
        Dim dtB2C As New DataTable
        Dim dtB2B As New DataTable
        Dim dtcredit As New DataTable
        Dim ws_data As DataRow

        ' dtmain2 is emptied of rows and columns up front so that the copy assigned at the end
        ' replaces any earlier contents.
        If flagg Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If

        Dim dbl_Ad_Tot_Amt As Double = 0
        Dim dbl_Ad_Tot_Tax As Double = 0
        Dim dbl_Ad_Tot_Total As Double = 0
        Dim x As Integer = 0
        Dim strsearch As String = ""


        Dim dttxplan1 As New DataTable
        Dim dttxplanstructure1 As New DataTable
        Dim dta1 As New DataTable
        Dim dtcomp As New DataTable

        dttxplan1 = pmsFillTable("Select * from taxplan", asCon)
        dttxplanstructure1 = pmsFillTable("select * from taxplanstructure", asCon)
        dta1 = pmsFillTable("select * from Party", asCon)
        dtcomp = pmsFillTable("select * from Company", asCon)

        Dim strsearch1 As String = ""
        Dim strsearch2 As String = ""
        Dim strsearch3 As String = ""
        Dim strgst As String
        Dim perper As Integer = 0
        Dim perper1 As Integer = 0
        Dim paccno As String = ""
        Dim dtable As New DataTable
        Dim dtmate As New DataTable
        Dim dtempr As New DataTable
        Dim dtcess As New DataTable
        Dim intragross As Integer = 0
        Dim intergross As Integer = 0

        ' INTRAGROSS and INTERGROSS are the minimum gross values for same-state and other-state
        ' documents; both default to 0 when the parameter is absent.
        dtGen = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTRAGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If dtGen.Rows.Count > 0 Then
            If dtGen.Rows(0)("FieldValue1").ToString <> "" Then
                ' Val followed by CInt rounds a fractional setting, so "25000.6" becomes 25001 and
                ' text with no leading number becomes 0.
                intragross = CInt(Val(dtGen.Rows(0)("FieldValue1").ToString))
            End If
        Else
            intragross = 0
        End If
        dtGen.Dispose()

        dtGen = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTERGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If dtGen.Rows.Count > 0 Then
            If dtGen.Rows(0)("FieldValue1").ToString <> "" Then
                intergross = CInt(Val(dtGen.Rows(0)("FieldValue1").ToString))
            End If
        Else
            intergross = 0
        End If
        dtGen.Dispose()

        ' The temp table is emptied before the tax names are written into it, so repeated runs do
        ' not accumulate rows.
        strgst = "delete * from temp"
        dtmate = pmsFillTable(strgst, asCon)


        dtempr = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)

        ' Joins the accounts of every GSTTYPE=1 structure into a comma list, e.g. accounts 12 and
        ' 15 give "12,15". Here the list is only checked for being empty.
        paccno = ""
        For j As Integer = 0 To dtempr.Rows.Count - 1
            If paccno = "" Then
                paccno = dtempr.Rows(j)("AccountNo").ToString
            Else
                paccno = paccno + "," + dtempr.Rows(j)("AccountNo").ToString
            End If

        Next j
        strgst = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"

        ' Tax names on GSTTYPE=1 accounts are listed at half their percent, so an 18 percent plan
        ' yields 9. The first query keeps full percents for the other non-zero GST types.
        Dim strgst1 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"

        ' With no GSTTYPE=1 accounts, a single query lists every non-zero GST type at its full
        ' percent.
        If paccno = "" Then
            dtmate = pmsFillTable("select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where gsttype<>0 order by per1,taxname", asCon)
        Else
            dtmate = pmsFillTable(strgst + " union all " + strgst1, asCon)
        End If

        For i As Integer = 0 To dtmate.Rows.Count - 1
            ' The percent is written with InvariantCulture so the decimal separator is always a
            ' dot, whatever the machine's locale; quotes in tax names are doubled to keep the SQL
            ' literal intact.
            strgst = "insert into temp(dstring,ddouble,dinteger) values ('" + dtmate.Rows(i)(0).ToString.Replace("'", "''") + "'," & Convert.ToString(dtmate.Rows(i)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dtmate.Rows(i)(2) & ")"
            dtcess = pmsFillTable(strgst, asCon)
        Next i
        dtmate.Dispose()
        dtcess.Dispose()

        Dim strmain1 As String
        Dim strmain2 As String

        ' Only PMS and JMS build a query. For any other project name dtB2C stays an empty table,
        ' so no rows are produced.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then

            ' Sales qualify when the party has a GSTIN and a vehicle number and the date is in
            ' range. Gross must exceed INTERGROSS when the party's state differs from the
            ' company's, and INTRAGROSS otherwise: with thresholds 50000 and 100000, an
            ' other-state sale of 60000 is kept but a same-state one is not. Dates use the Access
            ' #MM/dd/yyyy# literal form. No detail column is selected, so DISTINCT folds the
            ' repeated rows from invoice lines into one per invoice.
            strmain1 = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,party.city,party.pincode, " & _
              " StateMaster.StateName, sale.gross, " & _
              " sale.lrno,sale.lrdate,sale.VehicleNo,sale.rdpermit, sale.PLACEOFSUPPLY,sale.PLACEOFDELIVERY,sale.transport, sale.invtype as StateType,transmode.transmodename " & _
              " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " & _
              " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)left join transmode on sale.transmodeno=transmode.sno) " & _
              " where party.bstno <>'' and (vehicleno<>'' AND vehicleno IS NOT NULL) " & _
              " and iif(Party.STATECODE <> '" & dtcomp.Rows(0)("STATECODE").ToString.Replace("'", "''") & "',sale.gross > " & intergross & " ,sale.gross > " & intragross & " ) and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#    "


            ' Transfer-outs use the same filters, plus postinginaccount = -1 (the Access True
            ' value). They have no series, so an empty seriesname keeps the column list compatible
            ' with UNION ALL.
            strmain2 = " SELECT distinct  'T' as doctype,transferout.invno,'' as seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.city,party.pincode, " & _
            " StateMaster.StateName, transferout.gross, " & _
            " transferout.lrno,transferout.lrdate,transferout.VehicleNo,transferout.rdpermit, transferout.PLACEOFSUPPLY,transferout.PLACEOFDELIVERY,transferout.transport,transferout.invtype as StateType,transmode.transmodename " & _
            " FROM (((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
            " LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)left join transmode on transferout.transmodeno=transmode.sno) " & _
            " where party.bstno <>'' and (VehicleNo<>'' AND VehicleNo IS NOT NULL) and transferout.postinginaccount=-1 " & _
            " and iif(Party.STATECODE <> '" & dtcomp.Rows(0)("STATECODE").ToString.Replace("'", "''") & "',transferout.gross > " & intergross & " ,transferout.gross > " & intragross & " ) AND transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "
            ' qtype 3 combines sales and transfers, 2 gives transfers only, and 1 gives sales
            ' only; no query text is built for any other value.
            If qtype = 3 Then

                strsearch = strmain1 + " union all " + strmain2 + " order by  VehicleNo,seriesname,csno"

            ElseIf qtype = 2 Then
                strsearch = strmain2 + " order by  VehicleNo,csno"

            ElseIf qtype = 1 Then
                strsearch = strmain1 + " order by  VehicleNo,seriesname,csno"
            End If

            dtB2C = pmsFillTable(strsearch, asCon)

        End If
        Dim kprtcde As String = ""
        Dim kprtname As String = ""
        Dim kplace As String = ""
        Dim kstate As String = ""
        Dim TPName As String = ""
        Dim TState As String = ""
        Dim TPlace As String = ""
        Dim block1 As Double = 0
        Dim block2 As Double = 0
        Dim k As Integer = 0
        Dim rowNo As Integer = 0
        Dim tgross As Double = 0
        Dim Block3 As Integer = 0

        ' One output row is added per source row. x tracks the row just added, which matches k
        ' because dtMain starts empty.
        For k = 0 To dtB2C.Rows.Count - 1
            ws_data = dtMain.NewRow

            dtMain.Rows.Add(ws_data)

            ' Columns 0 to 3 repeat the first company row on every line, as the sending party.
            dtMain.Rows(x)(0) = dtcomp.Rows(0)("bstno")
            dtMain.Rows(x)(1) = dtcomp.Rows(0)("name")
            dtMain.Rows(x)(2) = dtcomp.Rows(0)("city")
            dtMain.Rows(x)(3) = dtcomp.Rows(0)("pincode")
            dtMain.Rows(x)(4) = dtB2C.Rows(k)("VehicleNo")
            dtMain.Rows(x)(5) = dtB2C.Rows(k)("city").ToString
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                dtMain.Rows(x)(6) = dtB2C.Rows(k)("transmodename")
            End If
            dtMain.Rows(x)(7) = dtB2C.Rows(k)("statename")
            ' The rdpermit value is placed in the "E-Way Bill No" column.
            dtMain.Rows(x)(8) = dtB2C.Rows(k)("rdpermit")
            dtMain.Rows(x)(9) = dtB2C.Rows(k)("lrno")
            dtMain.Rows(x)(10) = dtB2C.Rows(k)("lrdate")


            x = x + 1
        Next
        ' A copy is returned instead of dtMain itself, so the caller's table and the grid's data
        ' source stay independent.
        If flagg Then
            dtmain2 = dtMain.Copy
        End If


    End Sub

    ''' <summary>
    ''' Defines the eleven untyped output columns. The filler writes to them by index 0 to 10 in
    ''' exactly this order, so reordering or inserting a column shifts every value.
    ''' </summary>
    Private Sub MR_CreateColumnEWAYBILL(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("GSTIN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Name", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Place", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Pincode", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Vehicle No", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Places", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Mode", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("State", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("E-Way Bill No", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("LrNo", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("LrDate", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Same sequence as MR_EWAYBILL, but the columns come from MR_CreateColumnEWAYBILLPROD and the
    ''' filling from MR_EWAYBILLGSTR1PROD. src, flag, dtmain2 and qtype are passed through the same
    ''' way.
    ''' </summary>
    Public Sub MR_EWAYBILLPROD(ByVal dg As DataGridView, ByVal prjname As String, ByVal p_Dt11 As Date, ByVal p_Dt22 As Date, Optional ByVal src As Integer = 0 _
                               , Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False, Optional ByVal qtype As Integer = 1)
        On Error Resume Next
        Dim dtGen As New DataTable
        Dim dtB2C As New DataTable
        Dim dtB2B As New DataTable
        Dim dtcredit As New DataTable

        Dim asCON As New OleDbConnection

        Call pmsOpenConnection(asCon)

        dtGen = New DataTable
        dtB2B = New DataTable
        dtB2C = New DataTable
        dtcredit = New DataTable
        dtcredit.Rows.Clear()
        dtcredit.Columns.Clear()
        dtcredit = pmsFillTable("Select * from company", asCon)
        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        Call pmsLoadGrossGSTR1(asCon)

        Call MR_CreateColumnEWAYBILLPROD(dtMain)

        If src = 0 Then
            Call MR_EWAYBILLGSTR1PROD(dtMain, p_Dt11, p_Dt22, prjname, asCon, True, dtmain2, flag, qtype)
        Else
            Call MR_EWAYBILLGSTR1PROD(dtMain, p_Dt11, p_Dt22, prjname, asCon, False, dtmain2, flag, qtype)
        End If

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain
        asCon.Close()
    End Sub
End Module
