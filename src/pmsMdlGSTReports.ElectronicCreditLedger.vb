' Builds the electronic credit ledger report for the period held in JK_ModCommonForAll.cdt1 and
' cdt2, running the GST preparation routine first and then previewing ECL2.rpt from the company
' and temp4 tables.
Option Strict Off
Option Explicit On
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module pmsMdlGSTReports
	
	Public Sub RG_Electronic_Credit_Ledger(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)
		
		' Any runtime error skips to the next statement, so cn.Dispose is still reached.
		On Error Resume Next
		
		Dim cn As New OleDb.OleDbConnection
		pmsOpenConnection(cn)
		
		
		Dim memfrmdate As String
		Dim memtodate As String
		Dim memfrmdate1 As Date
		Dim memtodate1 As Date
		Dim memPeriodStr As String
		Dim mempayble As Double
		Dim mempaid As Double
		Dim memopenbal As Double
		Dim memclosebal As Double
		
		Dim rst As New Recordset
		
		mempayble = 0
		mempaid = 0
		memopenbal = 0
		memclosebal = 0
		
		memfrmdate = Format(JK_ModCommonForAll.cdt1, "MM\/dd\/yyyy")
		memtodate = Format(JK_ModCommonForAll.cdt2, "MM\/dd\/yyyy")
		
		memfrmdate1 = JK_ModCommonForAll.cdt1
		memtodate1 = JK_ModCommonForAll.cdt2
		
		
		memPeriodStr = Format(JK_ModCommonForAll.cdt1, "dd/MM/yyyy") & " To " & Format(JK_ModCommonForAll.cdt2, "dd/MM/yyyy")
		
		
		' The fifth argument is the day before the period start, for example 31 March for a period
		' starting 1 April.
		Call pmsMdlGSTReports.RG_PrepareInvoice_GstTax(memfrmdate, memtodate, memPeriodStr,  , Format(JK_ModCommonForAll.cdt1.AddDays(-1), "MM\/dd\/yyyy"))
		
		
		Dim query1 As String = "SELECT * FROM company"
		Dim query2 As String = "SELECT * FROM temp4"
		
		' Both queries travel as one string split by "::".
		Dim Query As String = query1 & "::" & query2
		
		pmsMdlGSTReports.RG_CustomWinPreview(Query, "ECL2.rpt", JK_ModCommonForAll.cdt1, JK_ModCommonForAll.cdt2, "", 0)
		cn.Dispose()
	End Sub
	
End Module
