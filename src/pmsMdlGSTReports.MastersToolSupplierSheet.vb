' Builds the GST supplier master sheet: one row per supplier with purchases in the report period,
' filtered by the GST category of the purchased products. MRV_SUPPLIERTOOL_MAIN opens the
' connection, gives a fresh table its eleven columns through MRV_SUPPLIERTOOLCOLUMN1, and calls
' MRV_SUPPLIERTOOL. That method runs one Access query, blanks nulls, and registers the result in
' the shared gsthsn DataSet. When asked, it also copies the rows into the caller's table below
' three blank rows, which MRV_SUPPLIERTOOL_MAIN then binds and lays out in the grid. The period
' comes from the module-level P_Dt1 and P_Dt2, so these must be set before the call.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Gives a table the same eleven Object columns, with the same names and order, as
    ''' MRV_SUPPLIERTOOLCOLUMN1. Under On Error Resume Next, a name the table already holds is
    ''' skipped and the remaining columns are still added.
    ''' </summary>
    Private Sub MRV_CLIENTTOOLCOLUMN1(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Reg/UnReg", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("GSTIN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Legal Name", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Address1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Address2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Place", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("PinCode", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Mobile No", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Email Id", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("State", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Approximate Distance", GetType(Object)))

    End Sub
    ''' <summary>
    ''' Entry point for the sheet. It fills dg from a new table named SaleTable, and mrflag is
    ''' passed down as pflag. Only when mrflag is set does that table receive rows and the grid get
    ''' its fixed widths and alignments.
    ''' </summary>
    Public Sub MRV_SUPPLIERTOOL_MAIN(ByVal dg As DataGridView, ByVal prjname As String, ByVal bill_no As String, ByVal dtMn As DataTable,
                                Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' Any failing statement is skipped and the next one runs, so a grid index the table does
        ' not provide does not stop the layout steps that follow.
        On Error Resume Next
        Dim con As New OleDbConnection
        pmsOpenConnection(con)
        Dim dtHsn As New DataTable
        Dim dtb2cdetail As New DataTable
        Dim dtnature As New DataTable
        Dim dtcomp As New DataTable
        dtHsn = New DataTable
        dtb2cdetail = New DataTable
        dtnature = New DataTable
        dtcomp = New DataTable
        dtcomp.Rows.Clear()
        dtcomp.Columns.Clear()
        ' The first company row supplies yearfrom and yearto as the dates passed down, but
        ' MRV_SUPPLIERTOOL replaces them with P_Dt1 and P_Dt2 before querying.
        dtcomp = pmsFillTable("Select * from company", con)
        Dim dtaSale As New DataTable
        dtaSale.Clear()
        dtaSale.Columns.Clear()
        dtaSale = New DataTable
        dtaSale.TableName = "SaleTable"
        ' The columns must exist before the fill, because MRV_SUPPLIERTOOL copies query values
        ' into this table by column position.
        MRV_SUPPLIERTOOLCOLUMN1(dtaSale)
        ' src = 0 passes True as useCusParty, and any other value passes False. All other
        ' arguments go through unchanged, and the shared connection is used for every query.
        If src = 0 Then
            MRV_SUPPLIERTOOL(dtaSale, dtcomp.Rows(0)("yearfrom"), dtcomp.Rows(0)("yearto"), con, bill_no, dtMn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            MRV_SUPPLIERTOOL(dtaSale, dtcomp.Rows(0)("yearfrom"), dtcomp.Rows(0)("yearto"), con, bill_no, dtMn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If
        ' The grid is unbound first because a bound DataGridView refuses Rows.Clear. Clearing the
        ' columns drops any earlier layout, so the rebinding creates columns fresh from dtaSale.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtaSale

        ' Rows 0 to 2 are the blank rows MRV_SUPPLIERTOOL adds when pflag is set. Their cells and
        ' all headers are centred, and the header texts are blanked. Supplier data starts at row
        ' 3.
        If mrflag Then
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
            ' Row 2 is made 30 pixels tall and cell 7 wraps, so text longer than that 70-pixel
            ' column shows on two lines.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' The connection is closed only after MRV_SUPPLIERTOOL has finished all its queries on it.
        con.Close()
        prjname = Nothing
    End Sub
    ''' <summary>
    ''' Produces the supplier list into the gsthsn table "Supplier Detail". It optionally copies the
    ''' list into dtMain when pflag is set. The flag arguments decide which extra product GST
    ''' categories count, on top of 0, 1 and null.
    ''' </summary>
    Private Sub MRV_SUPPLIERTOOL(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, ByVal bill_no As String,
                                ByVal dtMn As DataTable, Optional ByVal useCusParty As Boolean = True,
                                Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failing step ends the sheet with its message.
        On Error GoTo DataFailed

        Dim dtComp As New DataTable
        Dim dtParty As New DataTable
        Dim dt As New DataTable
        Dim dr As DataRow

        Dim i, j, cnt, invcnt, gstrcnt As Integer
        Dim strForTaxSlab, strRateOrPer As String
        Dim party_gstno As String = ""
        Dim party_name As String = ""
        Dim party_state As String = ""
        Dim party_city As String = ""
        Dim participent_type As String = ""

        Dim getinvcnt As New DataTable
        Dim dblb2binvalue As Double = 0
        Dim invoiceamt As Double = 0
        Dim fitaxableamt As Double = 0
        Dim dblb2bctax As Double = 0
        Dim dblb2bstax As Double = 0
        Dim dblb2bigst As Double = 0
        Dim dblb2bcessamt As Double = 0

        Dim dtexemptdetail As New DataTable
        Dim invdate As String = ""
        Dim bstno As String = ""

        Dim dtbstno As New DataTable
        Dim dtComp1 As New DataTable
        Dim dtParty1 As New DataTable
        Dim dtTaxPlan As New DataTable
        Dim dtTaxPlanStr As New DataTable
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxPlanStr = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty1 = pmsFillTable("select * from Party", asCon)
        dtComp1 = pmsFillTable("select Company.name,Company.bstno,Company.address1,Company.address2,Company.city,Company.pincode,Company.statecode as STCODE,statemaster.statename from Company left join statemaster on company.statecode=statemaster.statecode", asCon)
        Dim dtlompany_stcode As Object = 0
        Dim dtlompany_name As Object = ""
        Dim dtlompany_add1 As Object = ""
        Dim dtlompany_add2 As Object = ""
        Dim dtlompany_city As Object = ""
        Dim dtlompany_pin As Object = ""
        Dim dtlompany_stname As Object = ""
        Dim dtlompany_gstno As Object = ""

        ' The first Company row is read. An empty Company table makes Rows(0) fail, and the jump
        ' to DataFailed ends the sheet. Each text value is wrapped in single quotes, so a name ABC
        ' becomes 'ABC'.
        dtlompany_gstno = "'" & dtComp1.Rows(0)("bstno") & "'"
        dtlompany_stcode = dtComp1.Rows(0)("STCODE")
        dtlompany_name = "'" & dtComp1.Rows(0)("name") & "'"
        dtlompany_add1 = "'" & dtComp1.Rows(0)("address1") & "'"
        dtlompany_add2 = "'" & dtComp1.Rows(0)("address2") & "'"
        dtlompany_city = "'" & dtComp1.Rows(0)("city") & "'"
        dtlompany_pin = "'" & dtComp1.Rows(0)("pincode") & "'"
        dtlompany_stname = "'" & dtComp1.Rows(0)("StateName") & "'"

        Dim igsttaxper_Str As String = ""


        ' The FromDate and ToDate arguments are overwritten here, so the query period always comes
        ' from P_Dt1 and P_Dt2.
        FromDate = P_Dt1
        ToDate = P_Dt2

        cnt = 1
        strForTaxSlab = ""
        strRateOrPer = ""
        i = 0
        j = 0
        participent_type = ""
        party_gstno = ""
        party_name = ""
        party_state = ""
        party_city = ""

        Dim dtHsn As New DataTable
        Dim dtb2bdetail As New DataTable
        Dim dta As New DataTable
        Dim dtnature As New DataTable
        Dim dtpos As New DataTable
        Dim filterstr As String

        Dim gstprecatfilterstr As String
        gstprecatfilterstr = ""

        Dim gstprecatfilterstr2 As String
        gstprecatfilterstr2 = ""

        Dim gstprecatfilterstr3 As String
        gstprecatfilterstr3 = ""

        Dim gstprecatfilterstr4 As String
        gstprecatfilterstr4 = ""

        Dim gstprecatfilterstr5 As String
        gstprecatfilterstr5 = ""

        Dim gstprecatfilterstr6 As String
        gstprecatfilterstr6 = ""

        Dim gstprecatfilterstr7 As String
        gstprecatfilterstr7 = ""

        Dim gstprecatfilterstr8 As String
        gstprecatfilterstr8 = ""


        ' The flags are checked in a fixed order and each later match overwrites the earlier
        ' filter text. For example, ExNilAll and NilAll together leave only " or
        ' product.gstProdCategory=2 ", so category 3 is dropped.
        If ExNilAll Then
            gstprecatfilterstr = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If

        ' Each Hsn flag, and NonOpt, empties every filter string. Any of them set removes the
        ' extra categories chosen by an earlier All flag, leaving only categories 0, 1 and null.
        If ExNilHsn Then
            gstprecatfilterstr = ""
            gstprecatfilterstr2 = ""
            gstprecatfilterstr3 = ""
            gstprecatfilterstr4 = ""
            gstprecatfilterstr5 = ""
            gstprecatfilterstr6 = ""
            gstprecatfilterstr7 = ""
            gstprecatfilterstr8 = ""
        End If

        If ExAll Then
            gstprecatfilterstr = " or product.gstProdCategory=3 "
        End If

        If ExHsn Then
            gstprecatfilterstr = ""
            gstprecatfilterstr2 = ""
            gstprecatfilterstr3 = ""
            gstprecatfilterstr4 = ""
            gstprecatfilterstr5 = ""
            gstprecatfilterstr6 = ""
            gstprecatfilterstr7 = ""
            gstprecatfilterstr8 = ""
        End If

        If NilAll Then
            gstprecatfilterstr = " or product.gstProdCategory=2 "
        End If

        If NilHsn Then
            gstprecatfilterstr = ""
            gstprecatfilterstr2 = ""
            gstprecatfilterstr3 = ""
            gstprecatfilterstr4 = ""
            gstprecatfilterstr5 = ""
            gstprecatfilterstr6 = ""
            gstprecatfilterstr7 = ""
            gstprecatfilterstr8 = ""
        End If

        If NonGstAll Then
            gstprecatfilterstr = " or product.gstProdCategory=4 "
        End If

        If NonGstHsn Then
            gstprecatfilterstr = ""
            gstprecatfilterstr2 = ""
            gstprecatfilterstr3 = ""
            gstprecatfilterstr4 = ""
            gstprecatfilterstr5 = ""
            gstprecatfilterstr6 = ""
            gstprecatfilterstr7 = ""
            gstprecatfilterstr8 = ""
        End If

        If NonOpt Then
            gstprecatfilterstr = ""
            gstprecatfilterstr2 = ""
            gstprecatfilterstr3 = ""
            gstprecatfilterstr4 = ""
            gstprecatfilterstr5 = ""
            gstprecatfilterstr6 = ""
            gstprecatfilterstr7 = ""
            gstprecatfilterstr8 = ""
        End If

        ' Query text is built only when prjnm is "PMS". The default value of prjnm is "PMS", so
        ' callers that omit it get this query.
        If prjnm = "PMS" Then
            filterstr = ""

            ' The inner query gathers party details for each purchase by a party with Supplier =
            ' -1, dated within the period. Dates are written as Access #MM/dd/yyyy# literals, so 5
            ' March is #03/05/yyyy# whatever the locale. DISTINCT collapses a supplier's many
            ' purchase lines into one row. The outer query adds Reg when GSTIN is non-empty, and
            ' UnReg for an empty or null GSTIN. Purchase lines with no matching product keep their
            ' supplier through the "is null" test.
            filterstr = "Select distinct iif([GSTIN]<>'','Reg','UnReg') as [Reg/UnReg],[GSTIN],[Legal Name],[Address1],[Address2],[Place],[PinCode],[Mobile No],[Email Id],[State],[Approximate Distance] from(  " & _
              "Select distinct party.pname as [Legal Name], party.bstno as [GSTIN],party.address1 as [Address1],party.address2 as [Address2],party.City as [Place],party.pincode as [PinCode],Party.phone1 as [Mobile No],Party.email as [Email Id],StateMaster.StateName as [State],Party.PartyDistanceInKM as [Approximate Distance] from " & _
              "(((((( purchase left join Pur_TaxAc on purchase.sno=Pur_TaxAc.invno )left join party on purchase.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL ON (Pur_TAXaC.INVNO=purchaseDETAIL.SNO AND Pur_TAXaC.PNO1=purchaseDETAIL.PNO1 AND Pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO and iif(Pur_taxac.prodpos is null,0,Pur_taxac.prodpos)=iif(purchasedetail.productpos is null,0,purchasedetail.productpos)))  left join product on purchasedetail.pno1=product.pno1)left join stock on (purchasedetail.pno1=stock.pno1 and purchasedetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno  " & _
              "where Party.Supplier=-1 and purchase.Sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gstprecatfilterstr & " " & gstprecatfilterstr2 & _
              " " & gstprecatfilterstr3 & "  or product.gstProdCategory is null )) order by [Legal Name]"
        End If

        dta.Clear()
        dta.Columns.Clear()
        dta.Dispose()
        dta = New DataTable

        dta = pmsFillTable(filterstr, asCon)

        Dim row As DataRow
        Dim column As DataColumn
        ' String columns turn DBNull into an empty string and Double columns into 0. This keeps
        ' the later copy and Val-based formatting from seeing nulls.
        For Each row In dta.Rows
            For Each column In dta.Columns
                If column.DataType = GetType(String) AndAlso IsDBNull(row(column)) Then
                    row(column) = String.Empty
                ElseIf column.DataType = GetType(Double) AndAlso IsDBNull(row(column)) Then
                    row(column) = 0
                ElseIf column.DataType = GetType(Date) AndAlso IsDBNull(row(column)) Then
                    row(column) = "#" & "01/01/2001" & "#"
                End If
            Next
        Next

        dta.TableName = "Supplier Detail"
        ' A second table named "Supplier Detail" in gsthsn raises a duplicate-name error, which
        ' ends the sheet with its message. gsthsn must exist and must not already hold that table
        ' before each run.
        gsthsn.Tables.Add(dta)

        ' Three blank rows are added first, so dtMain rows 0 to 2 form the heading block that the
        ' caller formats. This assumes dtMain starts empty, because the copy below writes to row i
        ' + 3.
        If pflag Then
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)

            dta.Dispose()
            dta = New DataTable
            If gsthsn.Tables.Contains("Supplier Detail") Then
                dta = gsthsn.Tables("Supplier Detail")
                ' Values are copied by column index, which works because the query's eleven
                ' columns match the order set by MRV_SUPPLIERTOOLCOLUMN1. The first supplier (i =
                ' 0) lands on dtMain row 3, the second on row 4, and so on.
                For i = 0 To dta.Rows.Count - 1
                    dr = dtMain.NewRow
                    dtMain.Rows.Add(dr)
                    For j = 0 To dta.Columns.Count - 1
                        dtMain.Rows(i + 3)(j) = dta.Rows(i)(j)
                        If j = 11 Or j = 12 Then
                            dtMain.Rows(i + 3)(j) = Format(Val(dtMain.Rows(i + 3)(j).ToString), "########0.00")
                        End If
                    Next
                Next
            End If

            ' This counts the distinct GSTIN values in the list. All suppliers with an empty GSTIN
            ' count as one value, so three unregistered suppliers add 1, not 3.
            getinvcnt = dta.DefaultView.ToTable(True, "GSTIN")
            gstrcnt = getinvcnt.Rows.Count
            getinvcnt.Dispose()
            getinvcnt = New DataTable

            getinvcnt = dta.DefaultView.ToTable(True, "Invoice Number")
            invcnt = getinvcnt.Rows.Count
            getinvcnt.Dispose()
            getinvcnt = New DataTable

            getinvcnt = dta.DefaultView.ToTable(True, "Invoice Number", "Invoice Value")


            invoiceamt = Val(getinvcnt.Compute("sum([Invoice Value])", "").ToString)
            fitaxableamt = Val(dta.Compute("sum([Taxable Value])", "").ToString)

            dblb2bcessamt = Val(dta.Compute("sum([Cess Amount])", "").ToString)

            dtMain.Rows(1)(0) = gstrcnt
            dtMain.Rows(1)(2) = invcnt

            dtMain.Rows(1)(4) = Format(invoiceamt, "########0.00")
            dtMain.Rows(1)(11) = Format(fitaxableamt, "########0.00")

            dtMain.Rows(1)(12) = Format(dblb2bcessamt, "########0.00")

        End If

        Exit Sub
' Any error raised after On Error GoTo lands here. Its description is shown, and whatever rows
' dtMain already received are kept.
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
    ''' <summary>
    ''' Defines the sheet's eleven columns. Their order must match the query's select list, because
    ''' MRV_SUPPLIERTOOL copies rows by position. A column whose name already exists is skipped
    ''' under On Error Resume Next, and the rest are still added.
    ''' </summary>
    Private Sub MRV_SUPPLIERTOOLCOLUMN1(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Reg/UnReg", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("GSTIN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Legal Name", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Address1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Address2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Place", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("PinCode", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Mobile No", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Email Id", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("State", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Approximate Distance", GetType(Object)))


    End Sub


End Module
