' Builds the GST return datasets for a chosen period: the inward (purchase) side goes into dsGSTR2
' and the outward (sale) side into dsGSTR1. Each dataset also gets the tax plan, tax structure,
' party, company and header tables, and the inward builders put a copy of the detail table into
' dsGstr3. Every builder reads the period from the form-level cdt1 and cdt2, opens its own OleDb
' connection and reloads the lookup tables. It then rebuilds dtMain and, for the "ALL" and "AT"
' types, dtAdvancePayment, and sets the split container panels to match. The ByRef dsexcel
' argument is pointed at the finished dataset, so the caller sees every table added after that
' swap; the exception-report handler asks for its own period and passes the grid to a separate
' report routine.
Imports System.Data.OleDb
Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form

	''' <summary>
	''' Builds the inward dataset using MR_PrepairqueryForGSTR3BIn, which receives oninvdt and
	''' lesscrdr. Unlike the other builders, it adds copies of the shared tables to dsGSTR2 and
	''' checks dsexcel for Nothing before clearing it.
	''' </summary>
	Sub MR_GSTR3BIn(TP As String, Optional Tag As Integer = 1, Optional ByRef dsexcel As DataSet = Nothing, Optional oninvdt As Boolean = False, Optional lesscrdr As Integer = 0)
		' Any statement that fails is skipped and the next one runs, so the method still reaches
		' the dataset assembly and cn.Close. A fill that fails leaves its table as the empty one
		' created just below.
		On Error Resume Next
		Dim tdt1 As Date, tdt2 As Date, C_PAN As String, RSale As String, cancelit As Boolean
		Dim blnCallDate As Boolean
		blnCallDate = False
		' The escaped slashes make Format write a literal "/" between a four-digit year, two-digit
		' month and two-digit day, whatever separator the current culture uses. P_Dt1 and P_Dt2
		' are not declared here, so this text form of the period stays set after the method
		' returns.
		P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
		P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
		' These local copies of the period are what the query builders below receive.
		tdt1 = cdt1 : tdt2 = cdt2
		Dim cn As OleDbConnection : cn = New OleDbConnection
		' The connection opened here is shared by every fill and query builder that follows, and
		' it is closed only at the end of the method.
		mdlCommon.dorlelioOpenConnection(cn)

        dtTaxPlan = New DataTable
        dtTaxStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()

        dtCompany = mdlCommon.dorlelioFillTable("Select * from company", cn)
        dtTaxPlan = mdlCommon.dorlelioFillTable("Select * from taxplan", cn)
        dtTaxStructure = mdlCommon.dorlelioFillTable("select * from taxplanstructure", cn)
        dtParty = mdlCommon.dorlelioFillTable("select * from Party", cn)
        dtCompany = mdlCommon.dorlelioFillTable("select * from Company", cn)
    ' dtMain is a form-level field reused by every run. The old instance's rows and columns are
    ' cleared before a new instance replaces it, so anything still holding the old instance sees
    ' it empty.
    dtMain.Clear()
    dtMain.Columns.Clear()
    dtMain.Dispose()
    dtMain = New DataTable
    dtMain.TableName = "PurchaseTable"


    ' The GSTR2 columns are created before the query runs, so the query fills a table whose schema
    ' already exists. An "AT" run keeps this empty table with the right columns.
    asCreateColumnForDetailsGSTR2(dtMain)
    ' TP decides the content: "AT" loads only advances, "ALL" loads details and advances, and any
    ' other value loads details only and collapses Panel2.
    If TP <> "AT" Then MR_PrepairqueryForGSTR3BIn(dtMain, TP, tdt1, tdt2, cn, oninvdt, lesscrdr)
    If TP = "ALL" Or TP = "AT" Then
      dtAdvancePayment.Clear()
      dtAdvancePayment.Columns.Clear()
      dtAdvancePayment.Dispose()
      dtAdvancePayment = New DataTable
      dtAdvancePayment.TableName = "AdvancePaymentTable"

      asCreateColumnForAdvanceDetailsGSTR2(dtAdvancePayment)
      asPrepairDataTableWithqueryAdvanceGSTR2(dtAdvancePayment, tdt1, tdt2, cn)
      'GSTR3 ADV-----------------
            If SplitContainer1.Panel1Collapsed = True Then SplitContainer1.Panel1Collapsed = False
            'GSTR3 ADV-----------------
        If TP = "AT" Then
        ' A SplitContainer cannot have both panels collapsed, so collapsing Panel1 here leaves
        ' Panel2 showing. The reopening of Panel1 just above undoes this collapse on the next run
        ' that is not "AT".
        SplitContainer1.Panel1Collapsed = True

      Else
        ' For "ALL", both panels end up visible.
        SplitContainer1.Panel2Collapsed = False
      End If


    Else
      ' Detail-only runs hide Panel2 and leave dtAdvancePayment as the last advance run left it.
      SplitContainer1.Panel2Collapsed = True
    End If


    ' Tables are named here so each one can be found by name in the dataset; a DataSet also
    ' refuses two tables with the same name.
    dtTaxPlan.TableName = "TaxPlan"
        dtTaxStructure.TableName = "TaxStructure"
        dtParty.TableName = "Party"
        dtCompany.TableName = "Company"
        ' Clearing first releases the previous run's tables. A DataTable can belong to only one
        ' DataSet, and dtMain is added itself rather than as a copy.
        dsGSTR2.Tables.Clear()
        dsGSTR2.Tables.Add(dtMain)
        If dsexcel IsNot Nothing Then dsexcel.Tables.Clear()
        ' The ByRef swap happens before the remaining tables are added, so the caller's reference
        ' sees those tables as well.
        dsexcel = dsGSTR2
        ' Copies are added, so the form-level originals stay out of dsGSTR2.
        dsGSTR2.Tables.Add(dtAdvancePayment.Copy)
        dsGSTR2.Tables.Add(dtTaxPlan.Copy)
        dsGSTR2.Tables.Add(dtTaxStructure.Copy)
        dsGSTR2.Tables.Add(dtParty.Copy)
        dsGSTR2.Tables.Add(dtCompany.Copy)
        dsGSTR2.Tables.Add(dtHeader.Copy)

        Dim dtin As New DataTable("INWARD")

        ' Clone gives only the schema and is immediately replaced by Copy, which carries both
        ' schema and rows. The copy keeps dtMain's name "PurchaseTable", not "INWARD", and a copy
        ' is needed because dtMain already belongs to dsGSTR2.
        dtin = dtMain.Clone()
        dtin = dtMain.Copy
        ' Nothing in this method clears dsGstr3, so its existing tables stay alongside the one
        ' added here.
        dsGstr3.Tables.Add(dtin.Copy)


        cn.Close()
    End Sub
    ''' <summary>
    ''' Outward counterpart: it asks for the period first, fills a "SaleTable" through the GSTR1
    ''' builders with lesscrdr, and binds dg1 to the advance table when advances are loaded.
    ''' </summary>
    Sub dorlelioGSTR3Out(TP As String, Optional ByVal Tag As Integer = 1, Optional ByRef dsexcel As DataSet = Nothing, Optional lesscrdr As Integer = 0)
		On Error Resume Next
		Dim tdt1 As Date, tdt2 As Date, C_PAN As String, RSale As String, cancelit As Boolean
		Dim blnCallDate As Boolean = False
		' The dialog reports back through its ByRef flag. A True result ends the method before any
		' table or the grid is touched, and cdt1 and cdt2 are read only after the dialog returns.
		Sk_CallDateDialog(blnCallDate)
		If blnCallDate = True Then Exit Sub
		P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
		P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
		tdt1 = cdt1 : tdt2 = cdt2
		Dim cn As OleDbConnection : cn = New OleDbConnection
		mdlCommon.dorlelioOpenConnection(cn)
        dtTaxPlan = New DataTable
        ' dsexcel gets a new DataSet, so the Clear call further down always has an object even
        ' when the caller passed Nothing.
        dsexcel = New DataSet
        dtTaxStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = mdlCommon.dorlelioFillTable("Select * from company", cn)
        dtTaxPlan = mdlCommon.dorlelioFillTable("Select * from taxplan", cn)
        dtTaxStructure = mdlCommon.dorlelioFillTable("select * from taxplanstructure", cn)
        dtParty = mdlCommon.dorlelioFillTable("select * from Party", cn)
        dtCompany = mdlCommon.dorlelioFillTable("select * from Company", cn)
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        asCreateColumnForDetailsGSTR1(dtMain)
        If TP <> "AT" Then
            ' lesscrdr goes only to the detail query; the advance query below receives TP instead.
            asPrepairDataTableWithqueryGSTR1(dtMain, TP, tdt1, tdt2, cn, lesscrdr)
        End If

		If TP = "ALL" Or TP = "AT" Then
			dtAdvancePayment.Clear()
			dtAdvancePayment.Columns.Clear()
			dtAdvancePayment.Dispose()
            dtAdvancePayment = New DataTable
            dtAdvancePayment.TableName = "AdvancePaymentTable"
            asCreateColumnForAdvanceDetailsGSTR1(dtAdvancePayment)
            asPrepairDataTableWithqueryAdvanceGSTR1(dtAdvancePayment, TP, tdt1, tdt2, cn)

			' DataSource is set to Nothing first because a DataGridView throws if its rows are
			' cleared while it is bound. Clearing the columns then lets the new binding build them
			' from dtAdvancePayment.
			dg1.DataSource = Nothing
			dg1.Rows.Clear()
			dg1.Columns.Clear()
			dg1.DataSource = dtAdvancePayment
            'GSTR3 ADV-----------------
            If SplitContainer1.Panel1Collapsed = True Then SplitContainer1.Panel1Collapsed = False
            'GSTR3 ADV-----------------
            If TP = "AT" Then
                SplitContainer1.Panel1Collapsed = True

            Else
                SplitContainer1.Panel2Collapsed = False
			End If


		Else
			' Runs without advances leave dg1 unbound and empty.
			dg1.DataSource = Nothing
			dg1.Rows.Clear()
			dg1.Columns.Clear()
			SplitContainer1.Panel2Collapsed = True
		End If
        dtTaxPlan.TableName = "TaxPlan"
        dtTaxStructure.TableName = "TaxStructure"
        dtParty.TableName = "Party"
        dtCompany.TableName = "Company"
        ' Tables are added themselves rather than copied, so dsGSTR1 and the form-level fields
        ' share the same instances. This Clear is what allows the next run to add them again.
        dsGSTR1.Tables.Clear()
        dsGSTR1.Tables.Add(dtMain)
        dsexcel.Tables.Clear()
        ' The DataSet created earlier is dropped here, and the caller's dsexcel ends up as
        ' dsGSTR1.
        dsexcel = dsGSTR1
        dsGSTR1.Tables.Add(dtAdvancePayment)
        dsGSTR1.Tables.Add(dtTaxPlan)
        dsGSTR1.Tables.Add(dtTaxStructure)
        dsGSTR1.Tables.Add(dtParty)
        dsGSTR1.Tables.Add(dtCompany)
        dsGSTR1.Tables.Add(dtHeader)
        cn.Close()
	End Sub

	''' <summary>
	''' Follows the same steps as MR_GSTR3BIn, but the details come from
	''' asPrepairDataTableWithqueryGSTR2 with oninvdt and no lesscrdr. The shared tables go into
	''' dsGSTR2 without being copied.
	''' </summary>
	Sub dorlelioGSTR3In(TP As String, Optional ByVal Tag As Integer = 1, Optional ByRef dsexcel As DataSet = Nothing, Optional oninvdt As Boolean = False)
		On Error Resume Next
		Dim tdt1 As Date, tdt2 As Date, C_PAN As String, RSale As String, cancelit As Boolean
		Dim blnCallDate As Boolean
		blnCallDate = False
		P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
		P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
		tdt1 = cdt1 : tdt2 = cdt2
		Dim cn As OleDbConnection : cn = New OleDbConnection
		mdlCommon.dorlelioOpenConnection(cn)
        dtTaxPlan = New DataTable
        dtTaxStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()

        dtCompany = mdlCommon.dorlelioFillTable("Select * from company", cn)
        dtTaxPlan = mdlCommon.dorlelioFillTable("Select * from taxplan", cn)
        dtTaxStructure = mdlCommon.dorlelioFillTable("select * from taxplanstructure", cn)
        dtParty = mdlCommon.dorlelioFillTable("select * from Party", cn)
        dtCompany = mdlCommon.dorlelioFillTable("select * from Company", cn)
		dtMain.Clear()
		dtMain.Columns.Clear()
		dtMain.Dispose()
        dtMain = New DataTable
        dtMain.TableName = "PurchaseTable"


        asCreateColumnForDetailsGSTR2(dtMain)
		If TP <> "AT" Then asPrepairDataTableWithqueryGSTR2(dtMain, TP, tdt1, tdt2, cn, oninvdt)
		If TP = "ALL" Or TP = "AT" Then
			dtAdvancePayment.Clear()
			dtAdvancePayment.Columns.Clear()
			dtAdvancePayment.Dispose()
            dtAdvancePayment = New DataTable
            dtAdvancePayment.TableName = "AdvancePaymentTable"
            asCreateColumnForAdvanceDetailsGSTR2(dtAdvancePayment)
            asPrepairDataTableWithqueryAdvanceGSTR2(dtAdvancePayment, tdt1, tdt2, cn)
            'GSTR3 ADV-----------------
            If SplitContainer1.Panel1Collapsed = True Then SplitContainer1.Panel1Collapsed = False
            'GSTR3 ADV-----------------
            If TP = "AT" Then
                SplitContainer1.Panel1Collapsed = True

            Else
                SplitContainer1.Panel2Collapsed = False
            End If


        Else
            SplitContainer1.Panel2Collapsed = True
        End If

        dtTaxPlan.TableName = "TaxPlan"
        dtTaxStructure.TableName = "TaxStructure"
        dtParty.TableName = "Party"
        dtCompany.TableName = "Company"
        dsGSTR2.Tables.Clear()
        dsGSTR2.Tables.Add(dtMain)
        dsexcel.Tables.Clear()
        ' From here on, the caller's reference and dsGSTR2 are the same object, so the tables
        ' added below reach the caller.
        dsexcel = dsGSTR2
        dsGSTR2.Tables.Add(dtAdvancePayment)
		dsGSTR2.Tables.Add(dtTaxPlan)
		dsGSTR2.Tables.Add(dtTaxStructure)
		dsGSTR2.Tables.Add(dtParty)
		dsGSTR2.Tables.Add(dtCompany)
		dsGSTR2.Tables.Add(dtHeader)

		Dim dtin As New DataTable("INWARD")

		dtin = dtMain.Clone()
		dtin = dtMain.Copy
		' The copy is added rather than dtMain because dtMain already belongs to dsGSTR2.
		dsGstr3.Tables.Add(dtin)

		cn.Close()
	End Sub

	''' <summary>
	''' Same steps as dorlelioGSTR3Out, except there is no date dialog, so cdt1 and cdt2 must
	''' already hold the period.
	''' </summary>
	Sub dorlelioGSTR3Out_g25112019(TP As String, Optional ByVal Tag As Integer = 1, Optional ByRef dsexcel As DataSet = Nothing, Optional lesscrdr As Integer = 0)
		On Error Resume Next
		Dim tdt1 As Date, tdt2 As Date, C_PAN As String, RSale As String, cancelit As Boolean
		P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
		P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
		tdt1 = cdt1 : tdt2 = cdt2
		Dim cn As OleDbConnection : cn = New OleDbConnection
		mdlCommon.dorlelioOpenConnection(cn)
        dtTaxPlan = New DataTable
        dsexcel = New DataSet
        dtTaxStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = mdlCommon.dorlelioFillTable("Select * from company", cn)
        dtTaxPlan = mdlCommon.dorlelioFillTable("Select * from taxplan", cn)
        dtTaxStructure = mdlCommon.dorlelioFillTable("select * from taxplanstructure", cn)
        dtParty = mdlCommon.dorlelioFillTable("select * from Party", cn)
        dtCompany = mdlCommon.dorlelioFillTable("select * from Company", cn)

        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        asCreateColumnForDetailsGSTR1(dtMain)
        If TP <> "AT" Then
            asPrepairDataTableWithqueryGSTR1(dtMain, TP, tdt1, tdt2, cn, lesscrdr)
        End If

        If TP = "ALL" Or TP = "AT" Then
            dtAdvancePayment.Clear()
            dtAdvancePayment.Columns.Clear()
            dtAdvancePayment.Dispose()
            dtAdvancePayment = New DataTable
            dtAdvancePayment.TableName = "AdvancePaymentTable"
            asCreateColumnForAdvanceDetailsGSTR1(dtAdvancePayment)
            asPrepairDataTableWithqueryAdvanceGSTR1(dtAdvancePayment, TP, tdt1, tdt2, cn)

            dg1.DataSource = Nothing
            dg1.Rows.Clear()
            dg1.Columns.Clear()
            ' dg1 is bound to the same dtAdvancePayment instance that is added to dsGSTR1 below,
            ' so an edit in the grid shows up in the dataset.
            dg1.DataSource = dtAdvancePayment
            'GSTR3 ADV-----------------
            If SplitContainer1.Panel1Collapsed = True Then SplitContainer1.Panel1Collapsed = False
            'GSTR3 ADV-----------------
            If TP = "AT" Then
                SplitContainer1.Panel1Collapsed = True

            Else
                SplitContainer1.Panel2Collapsed = False
            End If


        Else
            dg1.DataSource = Nothing
            dg1.Rows.Clear()
            dg1.Columns.Clear()
            SplitContainer1.Panel2Collapsed = True
        End If

        dtTaxPlan.TableName = "TaxPlan"
        dtTaxStructure.TableName = "TaxStructure"
        dtParty.TableName = "Party"
        dtCompany.TableName = "Company"
        dsGSTR1.Tables.Clear()
        dsGSTR1.Tables.Add(dtMain)
        dsexcel.Tables.Clear()
        dsexcel = dsGSTR1
        dsGSTR1.Tables.Add(dtAdvancePayment)
        dsGSTR1.Tables.Add(dtTaxPlan)
		dsGSTR1.Tables.Add(dtTaxStructure)
		dsGSTR1.Tables.Add(dtParty)
		dsGSTR1.Tables.Add(dtCompany)
		dsGSTR1.Tables.Add(dtHeader)
		cn.Close()
	End Sub

	''' <summary>
	''' Same steps as dorlelioGSTR3In.
	''' </summary>
	Sub dorlelioGSTR3In_g25112019(TP As String, Optional ByVal Tag As Integer = 1, Optional ByRef dsexcel As DataSet = Nothing, Optional oninvdt As Boolean = False)
		On Error Resume Next
		Dim tdt1 As Date, tdt2 As Date, C_PAN As String, RSale As String, cancelit As Boolean
		Dim blnCallDate As Boolean
		blnCallDate = False
		P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
		P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
		tdt1 = cdt1 : tdt2 = cdt2
		Dim cn As OleDbConnection : cn = New OleDbConnection
		mdlCommon.dorlelioOpenConnection(cn)
        dtTaxPlan = New DataTable
        dtTaxStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = mdlCommon.dorlelioFillTable("Select * from company", cn)
        dtTaxPlan = mdlCommon.dorlelioFillTable("Select * from taxplan", cn)
        dtTaxStructure = mdlCommon.dorlelioFillTable("select * from taxplanstructure", cn)
        dtParty = mdlCommon.dorlelioFillTable("select * from Party", cn)
        dtCompany = mdlCommon.dorlelioFillTable("select * from Company", cn)

        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        dtMain.TableName = "PurchaseTable"

        asCreateColumnForDetailsGSTR2(dtMain)
        ' oninvdt reaches only the detail query; the advance query takes just the period and the
        ' connection.
        If TP <> "AT" Then asPrepairDataTableWithqueryGSTR2(dtMain, TP, tdt1, tdt2, cn, oninvdt)
        If TP = "ALL" Or TP = "AT" Then
            dtAdvancePayment.Clear()
            dtAdvancePayment.Columns.Clear()
            dtAdvancePayment.Dispose()
            dtAdvancePayment = New DataTable
            dtAdvancePayment.TableName = "AdvancePaymentTable"

            asCreateColumnForAdvanceDetailsGSTR2(dtAdvancePayment)
            asPrepairDataTableWithqueryAdvanceGSTR2(dtAdvancePayment, tdt1, tdt2, cn)
            'GSTR3 ADV-----------------
            If SplitContainer1.Panel1Collapsed = True Then SplitContainer1.Panel1Collapsed = False
            'GSTR3 ADV-----------------
            If TP = "AT" Then
                SplitContainer1.Panel1Collapsed = True

            Else
                SplitContainer1.Panel2Collapsed = False
            End If


        Else
            SplitContainer1.Panel2Collapsed = True
        End If


        dtTaxPlan.TableName = "TaxPlan"
        dtTaxStructure.TableName = "TaxStructure"
        dtParty.TableName = "Party"
        dtCompany.TableName = "Company"
        dsGSTR2.Tables.Clear()
        dsGSTR2.Tables.Add(dtMain)
        dsexcel.Tables.Clear()
        dsexcel = dsGSTR2
        dsGSTR2.Tables.Add(dtAdvancePayment)
		dsGSTR2.Tables.Add(dtTaxPlan)
		dsGSTR2.Tables.Add(dtTaxStructure)
		dsGSTR2.Tables.Add(dtParty)
		dsGSTR2.Tables.Add(dtCompany)
		dsGSTR2.Tables.Add(dtHeader)

		Dim dtin As New DataTable("INWARD")

		dtin = dtMain.Clone()
		dtin = dtMain.Copy
		dsGstr3.Tables.Add(dtin)

		cn.Close()
	End Sub

	Private Sub GSTR1InformationToolStripMenuItem_Click(sender As Object, e As EventArgs)

	End Sub
	''' <summary>
	''' Shows a progress message and resets the grid, buttons and Panel2. It then asks for the
	''' period and lets RG_GstException_Main fill dg, showing the returned report name in
	''' lblSheetName.
	''' </summary>
	Private Sub ExceptionReportToolStripMenuItem_Click(sender As Object, e As EventArgs)
		On Error Resume Next
		lblProcess.Text = "Prepairing Report...."
		' DoEvents lets the label repaint before the report work occupies the UI thread.
		Application.DoEvents()
		dg1.DataSource = Nothing
		dg1.Rows.Clear()
		dg1.Columns.Clear()
		' Both buttons are disabled and their Tag values emptied, so state from the previous
		' report does not carry over.
		btnCRReport.Enabled = False
		btnSync.Enabled = False
		btnCRReport.Tag = ""
		btnSync.Tag = ""
            SplitContainer1.Panel2Collapsed = True
            Dim rptname As String = ""

		Dim tdt1 As Date, tdt2 As Date, C_PAN As String, RSale As String, cancelit As Boolean
		Dim blnCallDate As Boolean : Sk_CallDateDialog(blnCallDate)
		' Leaving here keeps the buttons disabled and lblProcess still showing the progress
		' message.
		If blnCallDate = True Then Exit Sub
		P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
		P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
		tdt1 = cdt1 : tdt2 = cdt2
		' The report receives cdt1 and cdt2 directly; the locals and P_Dt values set above are not
		' passed to it.
		rptname = RG_GstException_Main(dg, lblGSTR, cdt1, cdt2)
		dg.Focus()
        lblProcess.Text = ""
        lblSheetName.Text = rptname
	End Sub
	Private Sub InvoiceTypeWiseReportToolStripMenuItem_Click(sender As Object, e As EventArgs)
	End Sub


	Private Sub GSTR3ToolStripMenuItem_Click(sender As Object, e As EventArgs)

	End Sub

End Class
