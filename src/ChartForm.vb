' Every draw goes through ShowChart. SaleTotals returns a fresh table, which is bound to the grid
' and then turned into chart series, so the grid and the chart show the same rows. Load fills the
' pickers from DefaultPeriod, picks Month Wise and draws at once; Show redraws for the current
' choices. SaleTotals reads the bills over OleDb and does all grouping and summing in memory.
' DefaultPeriod and SaleTotals are Shared and use no control.
Imports System.Data.OleDb
Imports System.Windows.Forms.DataVisualization.Charting

' GSTR-4 > Archive > GRAPH Demo 2: cash, credit and total sale per date, month or year for a
' period, as a column chart with the figures below it. The totals are those of the GRAPH Demo
' job (GSTR4_GRAPHDemo): gross of sale bills, invoice type 1 cash and 2 credit.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ChartForm
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents PanelTop As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbBasis As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents dtpFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents dtpTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents btnShow As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Chart1 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents dgTotals As System.Windows.Forms.DataGridView

    Public Sub New()
        InitializeComponent()
    End Sub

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
        Me.cmbBasis = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dtpFrom = New System.Windows.Forms.DateTimePicker()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.dtpTo = New System.Windows.Forms.DateTimePicker()
        Me.btnShow = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.Chart1 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.dgTotals = New System.Windows.Forms.DataGridView()
        Me.PanelTop.SuspendLayout()
        CType(Me.dgTotals, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelTop
        '
        Me.PanelTop.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.cmbBasis, Me.Label2, Me.dtpFrom, Me.Label3, Me.dtpTo, Me.btnShow, Me.btnClose})
        Me.PanelTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTop.Name = "PanelTop"
        Me.PanelTop.Size = New System.Drawing.Size(900, 38)
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 12)
        Me.Label1.Text = "Basis"
        '
        'cmbBasis
        '
        Me.cmbBasis.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBasis.Items.AddRange(New Object() {"Date Wise", "Month Wise", "Year Wise"})
        Me.cmbBasis.Location = New System.Drawing.Point(48, 8)
        Me.cmbBasis.Name = "cmbBasis"
        Me.cmbBasis.Size = New System.Drawing.Size(110, 21)
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(172, 12)
        Me.Label2.Text = "From"
        '
        'dtpFrom
        '
        Me.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFrom.CustomFormat = "dd/MM/yyyy"
        Me.dtpFrom.Location = New System.Drawing.Point(210, 8)
        Me.dtpFrom.Name = "dtpFrom"
        Me.dtpFrom.Size = New System.Drawing.Size(100, 20)
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(322, 12)
        Me.Label3.Text = "To"
        '
        'dtpTo
        '
        Me.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpTo.CustomFormat = "dd/MM/yyyy"
        Me.dtpTo.Location = New System.Drawing.Point(346, 8)
        Me.dtpTo.Name = "dtpTo"
        Me.dtpTo.Size = New System.Drawing.Size(100, 20)
        '
        'btnShow
        '
        Me.btnShow.Location = New System.Drawing.Point(460, 6)
        Me.btnShow.Name = "btnShow"
        Me.btnShow.Size = New System.Drawing.Size(75, 24)
        Me.btnShow.Text = "&Show"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(541, 6)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 24)
        Me.btnClose.Text = "&Close"
        '
        'Chart1
        '
        Me.Chart1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Chart1.Name = "Chart1"
        '
        'dgTotals
        '
        Me.dgTotals.AllowUserToAddRows = False
        Me.dgTotals.AllowUserToDeleteRows = False
        Me.dgTotals.BackgroundColor = System.Drawing.Color.White
        Me.dgTotals.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.dgTotals.Name = "dgTotals"
        Me.dgTotals.ReadOnly = True
        Me.dgTotals.RowHeadersVisible = False
        Me.dgTotals.Size = New System.Drawing.Size(900, 160)
        '
        'ChartForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 600)
        Me.Controls.Add(Me.Chart1)
        Me.Controls.Add(Me.dgTotals)
        Me.Controls.Add(Me.PanelTop)
        Me.Name = "ChartForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Sale Graph"
        Me.PanelTop.ResumeLayout(False)
        Me.PanelTop.PerformLayout()
        CType(Me.dgTotals, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The period starts as the one last picked in the date dialog, or else the current financial
    ''' year (April to March).
    ''' </summary>
    Private Sub ChartForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fromDate As Date, toDate As Date
        DefaultPeriod(fromDate, toDate)
        dtpFrom.Value = fromDate
        dtpTo.Value = toDate
        ' Index 1 is "Month Wise". The basis reaches SaleTotals only as this text, and any text
        ' other than "Date Wise" or "Year Wise" groups by month.
        cmbBasis.SelectedIndex = 1
        ShowChart()
    End Sub

    Friend Shared Sub DefaultPeriod(ByRef fromDate As Date, ByRef toDate As Date)
        ' A Date that was never set equals Nothing, the default Date, so the else branch runs
        ' until cdt1 holds a value. It also runs when cdt2 comes before cdt1.
        If cdt1 <> Nothing AndAlso cdt2 >= cdt1 Then
            fromDate = cdt1.Date
            toDate = cdt2.Date
        Else
            ' The year starts in April. In month 2 of calendar year Y, fyStart is Y-1, so the
            ' period runs from 1 April of Y-1 to 31 March of Y.
            Dim fyStart As Integer = If(Today.Month >= 4, Today.Year, Today.Year - 1)
            fromDate = New Date(fyStart, 4, 1)
            toDate = New Date(fyStart + 1, 3, 31)
        End If
    End Sub

    Private Sub btnShow_Click(sender As Object, e As EventArgs) Handles btnShow.Click
        ShowChart()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub ShowChart()
        Dim dt As DataTable = SaleTotals(dtpFrom.Value.Date, dtpTo.Value.Date, cmbBasis.Text)
        dgTotals.DataSource = dt
        Try
            DrawChart(dt)
        Catch ex As Exception When TypeOf ex Is NotImplementedException OrElse TypeOf ex Is MissingMemberException
            ' Mono's chart control can hold no chart area or series; the figures then fill the window.
            Chart1.Visible = False
            dgTotals.Dock = DockStyle.Fill
        End Try
    End Sub

    Private Sub DrawChart(ByVal dt As DataTable)
        ' The area and legend are added only on the first draw and reused after that. The series
        ' and title are rebuilt each time, so a redraw never stacks old ones.
        If Chart1.ChartAreas.Count = 0 Then
            Chart1.ChartAreas.Add(New ChartArea("ChartArea1"))
            Chart1.Legends.Add(New Legend("Legend1"))
        End If
        Chart1.Series.Clear()
        ' These names must match the columns SaleTotals adds, since r(col) looks up each value by
        ' name.
        For Each col As String In {"CASH", "CREDIT", "TOT SALE"}
            Dim s As New Series(col)
            s.ChartType = SeriesChartType.Column
            s.IsValueShownAsLabel = True
            For Each r As DataRow In dt.Rows
                s.Points.AddXY(r("TYPE"), r(col))
            Next
            Chart1.Series.Add(s)
        Next
        Chart1.Titles.Clear()
        Chart1.Titles.Add(New Title("Sale " & cmbBasis.Text & " " & Format(dtpFrom.Value, "dd/MM/yyyy") & " To " & Format(dtpTo.Value, "dd/MM/yyyy")))
    End Sub

    ''' <summary>
    ''' Cash (invoice type 1), credit (type 2) and total gross of the sale bills dated fromDate to
    ''' toDate, one row per date ("dd-MMM-yy"), month ("MMM-yy") or year, in date order. The columns
    ''' are those of the GRAPH Demo report: TYPE, CASH, CREDIT, TOT SALE.
    ''' </summary>
    Friend Shared Function SaleTotals(ByVal fromDate As Date, ByVal toDate As Date, ByVal basis As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("TYPE", GetType(String))
        dt.Columns.Add("CASH", GetType(Double))
        dt.Columns.Add("CREDIT", GetType(Double))
        dt.Columns.Add("TOT SALE", GetType(Double))

        Dim bills As New DataTable
        Dim con As New OleDbConnection
        pmsOpenConnection(con)
        Try
            ' OleDb binds ? placeholders by position, so the two parameters must be added in this
            ' order and their names are not used. BETWEEN includes both end dates.
            Dim cmd As New OleDbCommand("select invdate, invoicetype, gross from sale where invdate between ? and ? and invoicetype in (1,2) order by invdate", con)
            cmd.Parameters.AddWithValue("@d1", fromDate)
            cmd.Parameters.AddWithValue("@d2", toDate)
            Dim da As New OleDbDataAdapter(cmd)
            da.Fill(bills)
        Finally
            con.Close()
        End Try

        For Each b As DataRow In bills.Rows
            Dim d As Date = CDate(b("invdate"))
            Dim key As String
            If basis = "Date Wise" Then
                key = Format(d, "dd-MMM-yy")
            ElseIf basis = "Year Wise" Then
                key = CStr(d.Year)
            Else
                key = Format(d, "MMM-yy")
            End If
            ' This is a linear search by key. Bills arrive ordered by invdate, so new rows are
            ' added in date order.
            Dim r As DataRow = dt.Rows.Cast(Of DataRow).FirstOrDefault(Function(x) CStr(x("TYPE")) = key)
            If r Is Nothing Then
                r = dt.NewRow()
                r("TYPE") = key : r("CASH") = 0 : r("CREDIT") = 0 : r("TOT SALE") = 0
                dt.Rows.Add(r)
            End If
            ' Val turns a null or non-numeric gross into 0 instead of throwing.
            Dim gross As Double = Val(b("gross").ToString)
            ' Type 1 counts as cash and any other type as credit; the query admits only types 1
            ' and 2.
            If Val(b("invoicetype").ToString) = 1 Then
                r("CASH") = CDbl(r("CASH")) + gross
            Else
                r("CREDIT") = CDbl(r("CREDIT")) + gross
            End If
            ' TOT SALE is CASH plus CREDIT. For example, cash bills of 100 and 60 plus a credit
            ' bill of 50 give 160, 50 and 210.
            r("TOT SALE") = CDbl(r("TOT SALE")) + gross
        Next
        Return dt
    End Function
End Class
