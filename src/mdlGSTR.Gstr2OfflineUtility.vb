' Exports a GSTR-2 multi-section sheet from a form passed in as a late-bound object. The routine
' locks the form's report and sync buttons, opens a connection, probes three tables and asks for a
' date range. It then hands the form's grid, label, dates, a table flag and the project type to
' MR_GSTR2ForOfflineItility. The chosen dates are also kept in P_Dt1 and P_Dt2 as yyyy/MM/dd text.
' Normal, cancelled and error exits all clear the progress label and dispose the connection.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Windows.Forms.DataVisualization.Charting
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Drawing.Printing
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module mdlGSTR
    ''' <summary>
    ''' frm is untyped, so its members are resolved at run time; it must expose btnCRReport,
    ''' btnSync, lblProcess, dg and lblGSTR, or the handler shows the error.
    ''' </summary>
    Public Sub GSTR2_GenerateGSTR2OfflineUtility(ByVal frm As Object)
        On Error GoTo ErrHandler
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-2 Multi Section Sheet In Excel Format...."
        ' DoEvents lets the disabled buttons and the label repaint before the slow work starts.
        System.Windows.Forms.Application.DoEvents()
        Dim Dt1 As Date
        Dim Dt2 As Date
        Dt1 = Nothing
        Dt2 = Nothing
        Dim Cn As New OleDbConnection
        pmsOpenConnection(Cn)
        Dim ok As Boolean = False
        Dim CheckTable1 As Integer = 0
        Dim CheckTable2 As Integer = 0
        Dim CheckTable3 As Integer = 0
        Dim CheckTable As Integer = 0
        ok = MR_PMSCheckTable("Sale_TaxAc", Cn.ConnectionString.ToString, True)
        If ok = False Then
            CheckTable1 = 1
        End If
        ok = MR_PMSCheckTable("Tout_TaxAc", Cn.ConnectionString.ToString, True)
        If ok = False Then
            CheckTable2 = 1
        End If
        ok = MR_PMSCheckTable("Credit_TaxAc", Cn.ConnectionString.ToString, True)
        If ok = False Then
            CheckTable3 = 1
        End If
        ' CheckTable becomes 1 only when all three probes return False, and 2 otherwise. For
        ' example, False, False, True gives flags 1, 1, 0, so CheckTable is 2 and the export runs.
        If CheckTable1 = 1 And CheckTable2 = 1 And CheckTable3 = 1 Then
            CheckTable = 1
        End If
        If CheckTable <> 1 Then
            CheckTable = 2
        End If
        Dim cflg As Boolean = False
        Sk_CallDateDialog(cflg)
        ' Exiting here clears the progress label and releases the connection. The buttons stay
        ' disabled, as after a finished run.
        If cflg = True Then
            frm.lblProcess.Text = ""
            Cn.Dispose()
            Exit Sub
        End If
        ' The escaped slash gives a literal "/" instead of the culture's date separator.
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        Dt1 = cdt1
        Dt2 = cdt2
        Dim RegularFont As New Drawing.Font("Consolas", 15, System.Drawing.FontStyle.Regular)
        Dim TS As New TextStylejk
        Dim HeaderFont As New Drawing.Font("Consolas", 13, System.Drawing.FontStyle.Bold)
        Dim THS As New TextStylejk
        Dim SmallerFont As New Drawing.Font("Consolas", 12, System.Drawing.FontStyle.Regular)
        Dim ts1 As New TextStylejk
        Dim ProjectType As String = ""
        ProjectType = MR_PMSPROJECTTYPE(Cn)

        ' When no probed table passed, the routine ends without generating anything or showing a
        ' message.
        If CheckTable <> 1 Then
            MR_GSTR2ForOfflineItility(frm, frm.dg, frm.lblGSTR, Dt1, Dt2, CheckTable, ProjectType)
        End If
        frm.lblProcess.Text = ""
        Cn.Dispose()
        Exit Sub
ErrHandler:
        ' An error raised before the connection object is created leaves Cn as Nothing, hence the
        ' check.
        If Cn IsNot Nothing Then Cn.Dispose()
        frm.lblProcess.Text = ""
        MsgBox(Err.Description)
    End Sub

End Module
