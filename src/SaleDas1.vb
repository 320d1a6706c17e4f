' Shows sale figures for a chosen date range. On load, the period comes from
' ChartForm.DefaultPeriod and the dashboard is drawn at once; the Show button redraws it for the
' picked dates. ShowDashboard fetches one month-wise table from ChartForm.SaleTotals, sums it into
' the three labels, binds it to the grid, and hands the same table and sums to DrawChart. If the
' chart control throws one of two exception types, the chart is hidden and the grid takes its
' place.
Imports System.Windows.Forms.DataVisualization.Charting

' GSTR-4 > Archive > Dashboard: the sale dashboard for a period: cash, credit and total sale,
' month-wise sale as columns and in a table, and the cash / credit share as a pie. The figures are those of the
' graph jobs (ChartForm.SaleTotals).
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SaleDas1
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents PanelTop As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dtpFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents dtpTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents btnShow As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents PanelTotals As System.Windows.Forms.Panel
    Friend WithEvents lblCash As System.Windows.Forms.Label
    Friend WithEvents lblCredit As System.Windows.Forms.Label
    Friend WithEvents lblTotal As System.Windows.Forms.Label
    Friend WithEvents Chart1 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents dgMonths As System.Windows.Forms.DataGridView

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Releases the designer's components container only on an explicit dispose; the base form is
    ''' still disposed if that step throws.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.PanelTop = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dtpFrom = New System.Windows.Forms.DateTimePicker()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dtpTo = New System.Windows.Forms.DateTimePicker()
        Me.btnShow = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.PanelTotals = New System.Windows.Forms.Panel()
        Me.lblCash = New System.Windows.Forms.Label()
        Me.lblCredit = New System.Windows.Forms.Label()
        Me.lblTotal = New System.Windows.Forms.Label()
        Me.Chart1 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.dgMonths = New System.Windows.Forms.DataGridView()
        Me.PanelTop.SuspendLayout()
        CType(Me.dgMonths, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelTotals.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelTop
        '
        Me.PanelTop.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.dtpFrom, Me.Label2, Me.dtpTo, Me.btnShow, Me.btnClose})
        Me.PanelTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTop.Name = "PanelTop"
        Me.PanelTop.Size = New System.Drawing.Size(900, 38)
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 12)
        Me.Label1.Text = "From"
        '
        'dtpFrom
        '
        Me.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFrom.CustomFormat = "dd/MM/yyyy"
        Me.dtpFrom.Location = New System.Drawing.Point(46, 8)
        Me.dtpFrom.Name = "dtpFrom"
        Me.dtpFrom.Size = New System.Drawing.Size(100, 20)
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(158, 12)
        Me.Label2.Text = "To"
        '
        'dtpTo
        '
        Me.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpTo.CustomFormat = "dd/MM/yyyy"
        Me.dtpTo.Location = New System.Drawing.Point(182, 8)
        Me.dtpTo.Name = "dtpTo"
        Me.dtpTo.Size = New System.Drawing.Size(100, 20)
        '
        'btnShow
        '
        Me.btnShow.Location = New System.Drawing.Point(296, 6)
        Me.btnShow.Name = "btnShow"
        Me.btnShow.Size = New System.Drawing.Size(75, 24)
        Me.btnShow.Text = "&Show"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(377, 6)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 24)
        Me.btnClose.Text = "&Close"
        '
        'PanelTotals
        '
        Me.PanelTotals.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblCash, Me.lblCredit, Me.lblTotal})
        Me.PanelTotals.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTotals.Name = "PanelTotals"
        Me.PanelTotals.Size = New System.Drawing.Size(900, 44)
        '
        'lblCash
        '
        Me.lblCash.Font = New System.Drawing.Font("Arial", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblCash.ForeColor = System.Drawing.Color.DarkGreen
        Me.lblCash.Location = New System.Drawing.Point(8, 10)
        Me.lblCash.Name = "lblCash"
        Me.lblCash.Size = New System.Drawing.Size(280, 24)
        '
        'lblCredit
        '
        Me.lblCredit.Font = New System.Drawing.Font("Arial", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblCredit.ForeColor = System.Drawing.Color.Maroon
        Me.lblCredit.Location = New System.Drawing.Point(300, 10)
        Me.lblCredit.Name = "lblCredit"
        Me.lblCredit.Size = New System.Drawing.Size(280, 24)
        '
        'lblTotal
        '
        Me.lblTotal.Font = New System.Drawing.Font("Arial", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblTotal.ForeColor = System.Drawing.Color.Navy
        Me.lblTotal.Location = New System.Drawing.Point(592, 10)
        Me.lblTotal.Name = "lblTotal"
        Me.lblTotal.Size = New System.Drawing.Size(280, 24)
        '
        'Chart1
        '
        Me.Chart1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Chart1.Name = "Chart1"
        '
        'dgMonths
        '
        Me.dgMonths.AllowUserToAddRows = False
        Me.dgMonths.AllowUserToDeleteRows = False
        Me.dgMonths.BackgroundColor = System.Drawing.Color.White
        Me.dgMonths.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.dgMonths.Name = "dgMonths"
        Me.dgMonths.ReadOnly = True
        Me.dgMonths.RowHeadersVisible = False
        Me.dgMonths.Size = New System.Drawing.Size(900, 160)
        '
        'SaleDas1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 600)
        Me.Controls.Add(Me.Chart1)
        Me.Controls.Add(Me.dgMonths)
        Me.Controls.Add(Me.PanelTotals)
        Me.Controls.Add(Me.PanelTop)
        Me.Name = "SaleDas1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Sale Dashboard"
        Me.PanelTop.ResumeLayout(False)
        Me.PanelTop.PerformLayout()
        Me.PanelTotals.ResumeLayout(False)
        CType(Me.dgMonths, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    Private Sub SaleDas1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fromDate As Date, toDate As Date
        ChartForm.DefaultPeriod(fromDate, toDate)
        dtpFrom.Value = fromDate
        dtpTo.Value = toDate
        ShowDashboard()
    End Sub

    Private Sub btnShow_Click(sender As Object, e As EventArgs) Handles btnShow.Click
        ShowDashboard()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub ShowDashboard()
        ' Only the date parts of the pickers are passed, so any time of day they hold is dropped.
        Dim dt As DataTable = ChartForm.SaleTotals(dtpFrom.Value.Date, dtpTo.Value.Date, "Month Wise")
        ' Cash and credit are summed over every returned row; rows with CASH 100 and 250 and
        ' CREDIT 50 and 0 give labels of 350.00, 50.00 and 400.00, and an empty table gives 0.00
        ' for each.
        Dim cash As Double = 0, credit As Double = 0
        For Each r As DataRow In dt.Rows
            cash += CDbl(r("CASH"))
            credit += CDbl(r("CREDIT"))
        Next
        lblCash.Text = "Cash Sale: " & Format(cash, "0.00")
        lblCredit.Text = "Credit Sale: " & Format(credit, "0.00")
        lblTotal.Text = "Total Sale: " & Format(cash + credit, "0.00")

        dgMonths.DataSource = dt
        ' The grid is already bound before drawing, so the month table still shows when drawing
        ' fails.
        Try
            DrawChart(dt, cash, credit)
        Catch ex As Exception When TypeOf ex Is NotImplementedException OrElse TypeOf ex Is MissingMemberException
            ' Mono's chart control can hold no chart area or series; the figures then fill the window.
            Chart1.Visible = False
            dgMonths.Dock = DockStyle.Fill
        End Try
    End Sub

    Private Sub DrawChart(ByVal dt As DataTable, ByVal cash As Double, ByVal credit As Double)
        ' Chart areas and the legend are added only on the first draw, so pressing Show again does
        ' not stack duplicate areas.
        If Chart1.ChartAreas.Count = 0 Then
            Chart1.ChartAreas.Add(New ChartArea("Month"))
            Chart1.ChartAreas.Add(New ChartArea("Share"))
            Chart1.Legends.Add(New Legend("Legend1"))
        End If
        ' Series are cleared on each draw so the new period's points replace the old ones instead
        ' of adding to them.
        Chart1.Series.Clear()
        Dim month As New Series("Sale")
        month.ChartArea = "Month"
        month.ChartType = SeriesChartType.Column
        month.IsValueShownAsLabel = True
        For Each r As DataRow In dt.Rows
            ' Adds one column per table row, labelled by the TYPE column and valued by TOT SALE.
            month.Points.AddXY(r("TYPE"), r("TOT SALE"))
        Next
        Chart1.Series.Add(month)

        Dim share As New Series("Cash / Credit")
        share.ChartArea = "Share"
        share.ChartType = SeriesChartType.Pie
        share.IsValueShownAsLabel = True
        ' The pie takes the sums computed in ShowDashboard rather than the table, so its two
        ' slices match the Cash and Credit labels.
        share.Points.AddXY("Cash", cash)
        share.Points.AddXY("Credit", credit)
        Chart1.Series.Add(share)
    End Sub
End Class
