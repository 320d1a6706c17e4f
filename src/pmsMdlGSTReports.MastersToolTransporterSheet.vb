' Builds a transporter master sheet from the sales invoices of a period and shows it in a
' DataGridView. ZENMEVEX_TRANSPORTERTOOL_MAIN opens the connection and gives an empty nine-column
' table its headings through ZENMEVEX_TRANSPORTERTOOLCOLUMN1. It then passes that table to
' ZENMEVEX_TRANSPORTERTOOL, which queries the distinct transporters named on sales in the period
' and stores the result as the "Transporter Detail" table of the shared gsthsn dataset. When the
' layout flag is set, the worker also copies those rows into the sheet from row 3 down, leaving
' rows 0 to 2 above them, and the main routine then styles those rows in the grid. The connection
' opened by the main routine is shared with the worker and closed by the main routine once the
' grid is bound.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.IO.Compression
Imports Newtonsoft.Json.Linq
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Fills dg with the transporter sheet. bill_no is the invoice list used when the query is
    ''' limited to chosen bills. dtMn and the category flags are handed on unchanged. mrflag is
    ''' passed on as pflag, so it both makes the worker lay rows out from row 3 and turns on the
    ''' column and row styling below.
    ''' </summary>
    Sub ZENMEVEX_TRANSPORTERTOOL_MAIN(ByVal dg As System.Windows.Forms.DataGridView, ByVal prjname As String, ByVal bill_no As String, ByVal dtMn As System.Data.DataTable, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' With Resume Next, each failing statement is skipped and the next one runs. A missing
        ' company row, or a grid column or row the sheet does not have, leaves only that line
        ' undone, and the method still binds the grid and closes the connection.
        On Error Resume Next
        '-------------------------------------------------------------------------------------
        Dim asCon As New OleDb.OleDbConnection
        ' asCon serves every query here and in the worker. It stays open until the Close at the
        ' end of this method.
        pmsOpenConnection(asCon)
        '------------------------------------------------------------------------------------
        Dim dtM As New DataTable
        Dim dtC As New DataTable                         ' for company table
        Dim dtaddr As New DataTable                     ' for address
        Dim dthsn As New DataTable                      ' for HSN
        dtM = New DataTable
        dtC = New DataTable                         ' for company table
        dtaddr = New DataTable                     ' for address
        dthsn = New DataTable                      ' for HSN

        dtC.Rows.Clear()
        dtC.Columns.Clear()
        ' Only the first company row is read, for its yearfrom and yearto values.
        dtC = pmsFillTable("Select * from company", asCon)
        '--------------------------------------------------------
        Dim dtMainJ As New DataTable
        dtMainJ.Clear()
        dtMainJ.Columns.Clear()

        dtMainJ = New DataTable
        ' The table gets its columns here but no rows. All rows are added by the worker, and only
        ' when mrflag is set.
        dtMainJ.TableName = "SaleTable"
        ZENMEVEX_TRANSPORTERTOOLCOLUMN1(dtMainJ) ' Create structure only ( Column Names )
        ' src only chooses the useCusParty value: 0 gives True, anything else gives False. Every
        ' other argument is the same in both calls.
        If src = 0 Then
            ' The worker replaces these two dates with JK_ModCommonForAll.P_Dt1 and P_Dt2, so
            ' those values decide which invoice dates are read, not the company year.
            ZENMEVEX_TRANSPORTERTOOL(dtMainJ, dtC.Rows(0)("yearfrom"), dtC.Rows(0)("yearto"), asCon, bill_no, dtMn, True, ExNilAll:=ExNilAll, ExNilHsn:=ExNilHsn, ExAll:=ExAll, ExHsn:=ExHsn, NilAll:=NilAll, NilHsn:=NilHsn, NonGstAll:=NonGstAll, NonGstHsn:=NonGstHsn, NonOpt:=NonOpt, pflag:=mrflag, prjnm:=prjnm)
        Else
            ZENMEVEX_TRANSPORTERTOOL(dtMainJ, dtC.Rows(0)("yearfrom"), dtC.Rows(0)("yearto"), asCon, bill_no, dtMn, False, ExNilAll:=ExNilAll, ExNilHsn:=ExNilHsn, ExAll:=ExAll, ExHsn:=ExHsn, NilAll:=NilAll, NilHsn:=NilHsn, NonGstAll:=NonGstAll, NonGstHsn:=NonGstHsn, NonOpt:=NonOpt, pflag:=mrflag, prjnm:=prjnm)
        End If
        '--------------------------------------------------------

        dg.DataSource = Nothing
        ' The data source is cleared first because Rows.Clear on a bound grid throws. Clearing the
        ' columns lets binding regenerate them from the new table instead of keeping the previous
        ' layout.
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' Binding creates one grid column per dtMainJ column in the same order. The column indexes
        ' used below therefore follow the order set in ZENMEVEX_TRANSPORTERTOOLCOLUMN1, e.g. index
        ' 1 is the transporter name.
        dg.DataSource = dtMainJ
        ' Rows 0 to 2 exist only when this same flag made the worker reserve them, so the row
        ' styling below belongs inside this branch.
        If mrflag = True Then
            ' Headings are blanked from column 1 onward. Column 0 keeps its bound heading.
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(5).HeaderText = ""
            dg.Columns(6).HeaderText = ""
            dg.Columns(7).HeaderText = ""
            dg.Columns(8).HeaderText = ""
            dg.Columns(9).HeaderText = ""
            dg.Columns(10).HeaderText = ""
            dg.Columns(11).HeaderText = ""
            dg.Columns(12).HeaderText = ""

            ' Widths are in pixels and are set per column index.
            dg.Columns(0).Width = 120
            dg.Columns(1).Width = 170
            dg.Columns(2).Width = 105
            dg.Columns(3).Width = 75
            dg.Columns(4).Width = 130
            dg.Columns(5).Width = 120
            dg.Columns(6).Width = 100
            dg.Columns(7).Width = 70
            dg.Columns(8).Width = 70
            dg.Columns(9).Width = 130
            dg.Columns(10).Width = 50
            dg.Columns(11).Width = 125
            dg.Columns(12).Width = 85

            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Row 0 is the first reserved row above the data and is centred across every cell.
            dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' In row 1 only cells 0 and 2 are centred, the two cells where the worker writes its
            ' distinct counts.
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Cell 7 of row 2 wraps, and the row is given a height of 30 pixels so that wrapped
            ' text can show on more than one line.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' Because of Resume Next, this Close also runs after any earlier failure in this method.
        asCon.Close()
        prjname = Nothing

    End Sub

    ''' <summary>
    ''' Queries the transporters used on sales in the period into the shared gsthsn dataset. When
    ''' pflag is set, it also lays them into dtMain from row 3 with a summary in row 1. Any error
    ''' jumps to DataFailed, which shows the message and returns normally to the caller.
    ''' </summary>
    Private Sub ZENMEVEX_TRANSPORTERTOOL(ByVal dtMain As System.Data.DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, ByVal bill_no As String, ByVal dtMn As System.Data.DataTable, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failing step ends the sheet with its message.
        On Error GoTo DataFailed
        '----------------------------------------
        Dim dtHsn As New DataTable '01.11.2019
        Dim dtAdvcn As New DataTable
        Dim dtBatch As New DataTable
        Dim rowAddnew As DataRow ' 30.04.2019
        '----------------------------------------
        Dim i, k, f, RowCount, ReportCount, ReportCount1, ReportCount3 As Integer '30.04.2019
        Dim Invno, VchNo, BillDate, VchDate, Amt, ItemTotal, DueDate, PreInvoice, VchType, VchNoShow As String '01.11.2019
        Dim tgImpVoucherDueDate As String = "" '14.04.2020
        Dim tgImpVoucherInvoiceNo As String = "" '14.04.2020
        Dim tgImpVchType As String = "" '14.04.2020
        Dim tgImpVchGrid As String = "" '14.04.2020
        Dim tgImpVchLoading As String = "" '14.04.2020
        Dim tgImpVchReasonCode As String = "" '29.04.2020
        Dim dtImpVch As New DataTable
        Dim tgDN_Adjust_Igst_Flag As Double = 0 '24.03.2020
        Dim tgDN_Adjust_Sgst_Flag As Double = 0 '24.03.2020
        Dim tgDN_Adjust_Cgst_Flag As Double = 0 '24.03.2020
        Dim tgDN_Adjust_Cess_Flag As Double = 0 '24.03.2020
        Dim tgDN_Adjust_Tcs_Flag As Double = 0 '24.03.2020
        Dim dtImportCS As New DataTable
        Dim tgImpRef_No As String = "" '07.04.2020
        Dim tgImpRe_Date As String = "" '07.04.2020
        Dim tgImpRef_Inv_No As String = "" '07.04.2020
        Dim tgImpRef_Inv_Date As String = "" '07.04.2020
        Dim tgImpCr_DrNo As String = "" '07.04.2020
        Dim tgImpCr_DrDate As String = "" '07.04.2020
        Dim tgImpAdd1 As Object
        Dim tgImpAdd2 As Object
        Dim tgImpAdd3 As Object
        Dim tgImpAdd4 As Object
        Dim tgImpAdd5 As Object
        Dim tgImpAdd6 As Object
        Dim dtImpOrg As New DataTable
        Dim tgImpOrg_InvoiceNumber As String = "" '16.04.2020
        Dim tgImpOrg_Invoice_Date As String = "" '16.04.2020
        Dim tgImpOrg_Invoice_Value As String = "" '16.04.2020
        '''' .....................................
        Dim dtTax As DataTable
        Dim dtTaxStruct As DataTable
        Dim dtParty As DataTable
        Dim dtComp As DataTable
        ' These tables and the company row are loaded on the same connection before the
        ' transporter query runs. Each read that fails sends control to DataFailed before any
        ' sheet rows are made.
        dtTax = pmsFillTable("Select * from taxplan", asCon)
        dtTaxStruct = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtComp = pmsFillTable("select Company.name,Company.bstno,Company.address1,Company.address2,Company.city,Company.pincode,Company.statecode as STCODE,statemaster.statename from Company left join statemaster on company.statecode=statemaster.statecode", asCon)

        Dim stCode, cpname, cpadd1, cpadd2, cpcity, cppincode, cpstname, cpgstno As Object '30.09.2019
        stCode = 0 '30.09.2019
        cpname = "" '30.09.2019
        cpadd1 = "" '30.09.2019
        cpadd2 = "" '30.09.2019
        cpcity = "" '30.09.2019
        cppincode = "" '30.09.2019
        cpstname = "" '30.09.2019
        cpgstno = "" '30.09.2019

        cpgstno = "'" & dtComp.Rows(0)("bstno") & "'"
        stCode = dtComp.Rows(0)("STCODE")
        cpname = "'" & dtComp.Rows(0)("name") & "'"
        cpadd1 = "'" & dtComp.Rows(0)("address1") & "'"
        cpadd2 = "'" & dtComp.Rows(0)("address2") & "'"
        cpcity = "'" & dtComp.Rows(0)("city") & "'"
        cppincode = "'" & dtComp.Rows(0)("pincode") & "'"
        cpstname = "'" & dtComp.Rows(0)("StateName") & "'"
        '''' .....................................
        RowCount = 0
        ReportCount = 0
        ReportCount1 = 0
        ReportCount3 = 0

        Dim mqr1, mqr2, mqr3 As String
        Dim MRVQR1, MRVQR2, MRVQR3 As String
        Dim MRVK_PNO, MRVK_BATCH, MRVK_INVOICE, MRVK_HSNNO As String
        MRVK_PNO = "" : MRVK_BATCH = "" : MRVK_INVOICE = "" : MRVK_HSNNO = ""
        Dim MRVK_BILLTOCODE, MRVK_BILLTONAME As String
        MRVK_BILLTOCODE = "" : MRVK_BILLTONAME = ""
        Dim mqrImp As String
        Dim mqrDbCr As String
        Dim mqr1DbCr As String
        Dim mqr2DbCr As String
        Dim strQrDnCn As String = ""
        Dim tempCrDrData As DataTable

        Dim TEMP_QUERY As String = ""

        Dim TEMP1 As String = ""
        Dim TEMP2 As String = ""

        Dim TEMP3 As String = ""

        Dim TEMP4 As String = ""

        Dim dt1 As DateTime

        '30.04.2019
        Dim StrDocNo As String = ""
        Dim StrDocTyp As String = ""
        Dim StrUdf1 As String = ""
        Dim StrUdf2TransName As String = ""
        Dim StrUdf2TransPlace As String = ""
        Dim StrUdf2TransVehNo As String = ""


        dtAdvcn = New DataTable '03.02.2020
        Dim dtAdvTax As New DataTable
        dtAdvTax = New DataTable

        Dim strInv As String '04.04.2020

        Dim dtEx As New DataTable
        Dim tmpCrDrData As DataTable
        Dim TEMP_GSTNO As String
        Dim TEMP_INVOICENO As String
        Dim strHsnw, mySltp As String
        Dim mySltp1, mySltp2, mySltp3 As String
        Dim strCrDr As String
        Dim Flag As Boolean

        ''''''''''''''''''''''''''''''''''
        Dim tempdt As DataTable
        Dim TotalInv, totalitems, TotalQty, TotalHSN, TotalUnit As Double
        Dim itemcode, invlist, qtylist, hsnlist, unitlist As String
        Dim strHsn, strTemp As String '28.02.2020
        Dim dt9 As New DataTable '28.02.2020
        Dim NewQR1 As String '28.02.2020
        '''' .....................................


        Dim outvalue, outTaxable, outIgst, outCgst, outSgst, outCess As Double '07.02.2022
        Dim STRSQL As String = "" '13.02.2022

        outvalue = 0 : outTaxable = 0 : outIgst = 0 : outCgst = 0 : outSgst = 0 : outCess = 0 '07.02.2022

        ' The dates passed in are replaced here. The period always comes from these two globals,
        ' whatever the caller supplied.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2

        k = 1
        RowCount = 0 '30.04.2020
        PreInvoice = "" '16.05.2020

        VchType = "" '30.04.2019
        VchNo = "" : VchDate = ""
        ReportCount3 = 0 '26.04.2020

        Dim dtD As New DataTable
        Dim dtPo As New DataTable
        Dim Project1 As New DataTable
        Dim dtDuePeriod As New DataTable
        Dim VchVisible As New DataTable
        MRVK_INVOICE = "" '26.02.2020
        VchNoShow = ""

        Dim ZenmevexBillwise, ZenmevexQry As String '11.04.2022

        Dim CurrentDate As Date
        Dim strCi As String = ""

        strTemp = "" : strHsn = "" '28.02.2020

        dtD.Clear()
        dtD.Columns.Clear()

        dtPo.Clear()
        dtPo.Columns.Clear()

        Project1.Clear()
        Project1.Columns.Clear()

        dtDuePeriod.Clear()
        dtDuePeriod.Columns.Clear()

        strCi = "" '05.02.2022

        If ExNilAll = True Then
            strCi = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        ' Each of the four Hsn flags and NonOpt replace gsthsn with a new empty dataset, while the
        ' All flags only change strCi. Without one of these resets, gsthsn keeps its tables, and
        ' the Tables.Add below raises an error if it already holds a "Transporter Detail" table,
        ' which sends control to DataFailed.
        If ExNilHsn = True Then
            strCi = ""
            strHsnw = ""
            gsthsn = New DataSet
            gsthsn.Tables.Clear()
        End If

        If ExAll = True Then
            strCi = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            strCi = ""
            strHsnw = ""
            gsthsn = New DataSet
            gsthsn.Tables.Clear()
        End If

        If NilAll = True Then
            strCi = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            strCi = ""
            strHsnw = ""
            gsthsn = New DataSet
            gsthsn.Tables.Clear()
        End If

        If NonGstAll = True Then
            strCi = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            strCi = ""
            strHsnw = ""
            gsthsn = New DataSet
            gsthsn.Tables.Clear()
        End If

        If NonOpt = True Then 'test on 27.02.2020
            strCi = ""
            strHsnw = ""
            gsthsn = New DataSet
            gsthsn.Tables.Clear()
        End If

        ' The query text is built only when prjnm is "PMS".
        If prjnm = "PMS" Then
            '13.02.2022 added if else for billwise upto invoice single bill
            If MRVJHN_GV > 8000 Then
                ZenmevexQry = ""
                ' The inner query walks from each sale through its tax lines, detail lines,
                ' product, stock and unit. It matches lines on invno, pno1, batchno and position,
                ' counting a null position as 0 on both sides. It then finds the transporter by
                ' the trimmed sale.transport text. Because every detail line repeats the sale,
                ' DISTINCT is what reduces the result to one row per transporter record. The outer
                ' filter drops blank names, and null names too, since Null <> '' is not true.
                ZenmevexQry = "Select distinct [Transporter ID *],[Transporter Name *],[Mobile No *],[Email Id *],[Address1 *],[Address2 *],[Place *],[Pincode *],[State *] from(  Select [Transporter ID *],[Transporter Name *],[Mobile No *],[Email Id *],[Address1 *],[Address2 *],[Place *],[Pincode *],[State *] from( " & _
                         " Select distinct TransportMaster.transId AS [Transporter ID *],sale.transport as [Transporter Name *],TransportMaster.phone1 as [Mobile No *],TransportMaster.email as [Email Id *],TransportMaster.address1 as [Address1 *],TransportMaster.address2 as [Address2 *],TransportMaster.City as [Place *],TransportMaster.pincode as [Pincode *],state1.statename as [State *] from ((((((((( Temp4 left join sale on Temp4.string1=sale.invno) left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on TransportMaster.statecode=state1.statecode " & _
                         " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & _
                         ")) where [Transporter Name *]<>'' order by [Transporter Name *]"
            Else
                ZenmevexQry = ""
                ' bill_no is placed inside IN ( ) exactly as given, so it must already be a list
                ' of SQL values separated by commas. The backslashes keep the slashes literal
                ' whatever the culture's date separator, so a date becomes e.g. #04/01/2021#, and
                ' BETWEEN includes both end dates.
                ZenmevexQry = "Select distinct [Transporter ID *],[Transporter Name *],[Mobile No *],[Email Id *],[Address1 *],[Address2 *],[Place *],[Pincode *],[State *] from(  Select [Transporter ID *],[Transporter Name *],[Mobile No *],[Email Id *],[Address1 *],[Address2 *],[Place *],[Pincode *],[State *] from( " & _
                         " Select distinct TransportMaster.transId AS [Transporter ID *],sale.transport as [Transporter Name *],TransportMaster.phone1 as [Mobile No *],TransportMaster.email as [Email Id *],TransportMaster.address1 as [Address1 *],TransportMaster.address2 as [Address2 *],TransportMaster.City as [Place *],TransportMaster.pincode as [Pincode *],state1.statename as [State *] from (((((((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on TransportMaster.statecode=state1.statecode " & _
                         " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & _
                         " and sale.invno in (" & bill_no & ")" & _
                         ")) where [Transporter Name *]<>'' order by [Transporter Name *]"
            End If
        End If

        dt9.Clear()
        dt9.Columns.Clear()
        dt9.Dispose()
        dt9 = New DataTable

        ' pmsFillTable runs the query on the open connection. The aliases become the column names
        ' of dt9, in select order.
        dt9 = pmsFillTable(ZenmevexQry, asCon)

        ' A transport name with no TransportMaster row still yields a row with only the name
        ' filled. Its null text fields become empty strings here and null Double fields become 0,
        ' so later formatting and copying do not meet DBNull. Columns of other types keep their
        ' nulls.
        For Each dtrmrv As DataRow In dt9.Rows
            For Each column1 As DataColumn In dt9.Columns
                If column1.DataType = GetType(String) Then
                    If IsDBNull(dtrmrv(column1)) Then
                        dtrmrv(column1) = String.Empty
                    End If
                ElseIf column1.DataType = GetType(Double) Then
                    If IsDBNull(dtrmrv(column1)) Then
                        dtrmrv(column1) = 0
                    End If
                ElseIf column1.DataType = GetType(DateTime) Then
                    If IsDBNull(dtrmrv(column1)) Then
                        dtrmrv(column1) = "#01/01/2001#"
                    End If
                End If
            Next
        Next

        ' This name is the key used to fetch the table back from gsthsn below.
        dt9.TableName = "Transporter Detail"
        ' A DataSet refuses a second table with the same name, so this Add relies on gsthsn having
        ' no "Transporter Detail" table yet.
        gsthsn.Tables.Add(dt9)

        If pflag = True Then
            ' This blank row becomes row 0, the first of the three rows kept above the data.
            rowAddnew = dtMain.NewRow
            dtMain.Rows.Add(rowAddnew)

            dt9.Dispose()
            dt9 = New DataTable
            Dim dt10 As New DataTable

            If gsthsn.Tables.Contains("Transporter Detail") = True Then

                ' This is the same table object that was just added, so dt9 still holds the
                ' null-filled query result.
                dt9 = gsthsn.Tables("Transporter Detail")

                ' Data starts at row 3. For the first transporter (count 0), dtMain has 1 row, and
                ' the loop adds rows until there are 4, filling rows 1 to 3 and then writing to
                ' row 3. The second transporter needs 5 rows, so one more row is added and it
                ' lands in row 4.
                For zenmevex_cnt = 0 To dt9.Rows.Count - 1
                    Do While dtMain.Rows.Count <= zenmevex_cnt + 3
                        rowAddnew = dtMain.NewRow
                        dtMain.Rows.Add(rowAddnew)
                    Loop
                    ' The copy is by position, not by name. The query's select order must match
                    ' the column order of ZENMEVEX_TRANSPORTERTOOLCOLUMN1, and differences in the
                    ' letter case of a heading do not matter.
                    For zenmevex_cnt22 = 0 To dt9.Columns.Count - 1
                        dtMain.Rows(zenmevex_cnt + 3).Item(zenmevex_cnt22) = dt9.Rows(zenmevex_cnt).Item(zenmevex_cnt22)
                        If zenmevex_cnt22 = 11 Or zenmevex_cnt22 = 12 Then '24.03.2020
                            dtMain.Rows(zenmevex_cnt + 3).Item(zenmevex_cnt22) = Format(Val(dtMain.Rows(zenmevex_cnt + 3).Item(zenmevex_cnt22).ToString), "########0.00") '24.03.2020
                        End If
                    Next
                Next

            End If

            dt10.Dispose()
            ' ToTable(True, ...) keeps one row per distinct value, so its Rows.Count is a distinct
            ' count. For example, three rows holding two different values give 2.
            dt10 = dt9.DefaultView.ToTable(True, "GSTIN/UIN of Recipient")
            Dim GstinTin_rwApp As Integer
            GstinTin_rwApp = dt10.Rows.Count
            dt10.Dispose()
            dt10 = New DataTable

            dt10 = dt9.DefaultView.ToTable(True, "Invoice Number")
            Dim BillCount_rwApp As Integer
            BillCount_rwApp = dt10.Rows.Count
            dt10.Dispose()
            dt10 = New DataTable

            ' Taking distinct number and value pairs before summing adds each invoice's value
            ' once, however many rows repeat it. For example, invoice 7 worth 100 on three rows
            ' adds 100, not 300. An empty table sums to DBNull, which ToString turns into text
            ' that Val reads as 0.
            dt10 = dt9.DefaultView.ToTable(True, "Invoice Number", "Invoice Value")
            Dim InvTotal_rwApp As Double
            Dim InvTaxabl_rwApp As Double '06.05.2019
            Dim InvCess_rwApp As Double '06.05.2019
            InvTotal_rwApp = Val(dt10.Compute("sum([Invoice Value])", "").ToString)
            InvTaxabl_rwApp = Val(dt9.Compute("sum([Taxable Value])", "").ToString) '06.05.2019
            InvCess_rwApp = Val(dt9.Compute("sum([Cess Amount])", "").ToString) '06.05.2019

            ' The summary goes into row 1, one of the reserved rows above the data. The grid
            ' centres cells 0 and 2 of this row when it styles the sheet.
            dtMain.Rows(1).Item(0) = GstinTin_rwApp
            dtMain.Rows(1).Item(2) = BillCount_rwApp
            ' The format gives two decimals with at least one digit before the point and no
            ' thousands separators. For example, 1234.5 becomes "1234.50" and 0 becomes "0.00".
            dtMain.Rows(1).Item(4) = Format(InvTotal_rwApp, "########0.00") '24.03.2020
            dtMain.Rows(1).Item(11) = Format(InvTaxabl_rwApp, "########0.00") '06.05.2019
            dtMain.Rows(1).Item(12) = Format(InvCess_rwApp, "########0.00") '06.05.2019


        End If
        ' Leaving here keeps a successful run from falling into the error handler below.
        Exit Sub
' Shows the error text and returns normally. The caller then binds whatever rows dtMain received
' before the failure.
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    ''' <summary>
    ''' Adds the nine sheet headings in the order that the positional copy depends on. Each column
    ''' is typed Object, so it accepts raw query values and formatted strings alike. Because of
    ''' Resume Next, an Add that fails, such as a duplicate heading on a second call, is skipped and
    ''' the remaining columns are still added.
    ''' </summary>
    Private Sub ZENMEVEX_TRANSPORTERTOOLCOLUMN1(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Transporter ID *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Transporter Name *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Mobile No *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Email Id *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Address1 *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Address2 *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Place *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("PinCode *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("State *", GetType(Object)))
    End Sub

End Module
