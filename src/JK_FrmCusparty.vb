''' <summary>
''' The multi-grid picker that JK_LoadCusparty fills and shows. Each grid has the tick column
''' first; the callers read the ticks and texts by row and cell index after the dialog returns,
''' and JK_Close tells them whether the user cancelled.
''' </summary>
Public Class JK_FrmCusparty
    Inherits Form

    Friend WithEvents DataGridView1 As New DataGridView
    Friend WithEvents DataGridView2 As New DataGridView
    Friend WithEvents DataGridView3 As New DataGridView
    Friend WithEvents DataGridView4 As New DataGridView
    Friend WithEvents Check1 As New CheckBox
    Friend WithEvents Text1 As New TextBox
    Friend Label1 As New Label
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button
    ''' <summary>True when the picker was cancelled (Cancel, Esc or the close box).</summary>
    Public JK_Close As Boolean = False

    Private Const JK_MaxVisibleRows As Integer = 16

    Public Sub New()
        Me.Name = "JK_FrmCusparty"
        DataGridView1.Name = "DataGridView1"
        DataGridView2.Name = "DataGridView2"
        DataGridView3.Name = "DataGridView3"
        DataGridView4.Name = "DataGridView4"
        Check1.Name = "Check1"
        Text1.Name = "Text1"
        Label1.Name = "Label1"
        btnOK.Name = "btnOK"
        btnCancel.Name = "btnCancel"
        Me.Text = "Select"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.KeyPreview = True

        For Each dg As DataGridView In New DataGridView() {DataGridView1, DataGridView2, DataGridView3, DataGridView4}
            dg.AllowUserToAddRows = False
            dg.AllowUserToDeleteRows = False
            dg.AllowUserToResizeRows = False
            dg.RowHeadersVisible = False
            dg.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            dg.MultiSelect = False
            dg.BackgroundColor = SystemColors.Window
            dg.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            dg.ColumnHeadersHeight = 24
            dg.RowTemplate.Height = 22
            dg.Visible = False
            AddHandler dg.CellClick, AddressOf JK_Grid_CellClick
            AddHandler dg.KeyDown, AddressOf JK_Grid_KeyDown
            Me.Controls.Add(dg)
        Next
        Check1.AutoSize = True
        Check1.Visible = False
        Label1.AutoSize = True
        Label1.Visible = False
        Text1.Width = 120
        Text1.Visible = False
        btnOK.Text = "&OK"
        btnOK.Size = New Size(85, 28)
        btnCancel.Text = "&Cancel"
        btnCancel.Size = New Size(85, 28)
        btnCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New Control() {Check1, Label1, Text1, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Empties the four grids and hides the extras before a new fill. Text1 keeps its text, which
    ''' a caller may preset before JK_LoadCusparty.
    ''' </summary>
    Friend Sub JK_ClearPicker()
        For Each dg As DataGridView In New DataGridView() {DataGridView1, DataGridView2, DataGridView3, DataGridView4}
            dg.Rows.Clear()
            dg.Columns.Clear()
            dg.Tag = 0
            dg.Visible = False
        Next
        Check1.Checked = False
        Check1.Visible = False
        Label1.Visible = False
        Text1.Visible = False
    End Sub

    ''' <summary>
    ''' Fills one grid from its argument block (see JK_LoadCusparty). Empty items leave the grid
    ''' empty and hidden.
    ''' </summary>
    Friend Sub JK_FillGrid(ByVal dg As DataGridView, ByVal Items As String, ByVal SourceType As Integer, ByVal Caption As String, ByVal Widths As String, ByVal Visible As String, ByVal Mode As Integer, ByVal Connection As Object)
        If Items Is Nothing OrElse Items.Trim = "" Then Exit Sub
        Dim tick As New DataGridViewCheckBoxColumn
        tick.HeaderText = ""
        tick.Width = 30
        tick.SortMode = DataGridViewColumnSortMode.NotSortable
        tick.ReadOnly = True
        dg.Columns.Add(tick)
        dg.Tag = Mode
        Dim widthList() As String = Widths.Split(","c)
        Dim visibleList() As String = Visible.Split(","c)

        If SourceType = 0 Then
            ' A query: one column per field, row 0 holds the titles.
            Dim dt As DataTable = mdlCommon.pmsFillTable(Items, Connection)
            Dim titles() As String = Caption.Split(","c)
            Dim fieldCount As Integer = 0
            If dt IsNot Nothing Then fieldCount = dt.Columns.Count
            For c As Integer = 0 To fieldCount - 1
                Dim col As New DataGridViewTextBoxColumn
                col.ReadOnly = True
                col.SortMode = DataGridViewColumnSortMode.NotSortable
                col.HeaderText = If(c < titles.Length, titles(c).Trim, dt.Columns(c).ColumnName)
                col.Width = JK_ColumnWidth(If(c < widthList.Length, widthList(c), ""))
                col.Visible = Not (c < visibleList.Length AndAlso visibleList(c).Trim = "0")
                dg.Columns.Add(col)
            Next
            dg.ColumnHeadersVisible = False
            Dim titleRow As New List(Of Object)
            titleRow.Add(False)
            For c As Integer = 1 To dg.Columns.Count - 1
                titleRow.Add(dg.Columns(c).HeaderText)
            Next
            dg.Rows.Add(titleRow.ToArray)
            dg.Rows(0).ReadOnly = True
            dg.Rows(0).Frozen = True
            dg.Rows(0).DefaultCellStyle.Font = New Font(dg.Font, FontStyle.Bold)
            dg.Rows(0).DefaultCellStyle.BackColor = SystemColors.Control
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim cells As New List(Of Object)
                    cells.Add(False)
                    For c As Integer = 0 To fieldCount - 1
                        cells.Add(If(IsDBNull(dr(c)), "", dr(c)))
                    Next
                    dg.Rows.Add(cells.ToArray)
                Next
            End If
        Else
            ' A list: one row per item from row 0; "|SL|" marks an item that starts ticked.
            Dim col As New DataGridViewTextBoxColumn
            col.ReadOnly = True
            col.SortMode = DataGridViewColumnSortMode.NotSortable
            col.HeaderText = Caption
            col.Width = JK_ColumnWidth(widthList(0))
            dg.Columns.Add(col)
            dg.ColumnHeadersVisible = True
            For Each item As String In Items.Split(","c)
                Dim ticked As Boolean = False
                If item.StartsWith("|SL|") Then
                    ticked = True
                    item = item.Substring(4)
                End If
                dg.Rows.Add(ticked, item.Trim)
            Next
        End If
        ' Columns are widened to their texts; the twips width is the least.
        For c As Integer = 1 To dg.Columns.Count - 1
            dg.Columns(c).Width = Math.Min(450, Math.Max(dg.Columns(c).Width, dg.Columns(c).GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)))
        Next
        dg.Visible = True
    End Sub

    Private Function JK_ColumnWidth(ByVal twips As String) As Integer
        Return Math.Max(60, CInt(Val(twips) / 15))
    End Function

    ''' <summary>
    ''' Shows Text1 with its caption and Check1 when their captions are given, then lays the
    ''' visible grids out side by side with the extras and the buttons under them.
    ''' </summary>
    Friend Sub JK_SetExtras(ByVal Text1Caption As String, ByVal Check1Caption As String)
        Dim x As Integer = 10, bottom As Integer = 10
        For Each dg As DataGridView In New DataGridView() {DataGridView1, DataGridView2, DataGridView3, DataGridView4}
            If dg.Columns.Count = 0 Then Continue For
            Dim w As Integer = 3
            For Each col As DataGridViewColumn In dg.Columns
                If col.Visible Then w += col.Width
            Next
            Dim rowsShown As Integer = Math.Max(2, Math.Min(JK_MaxVisibleRows, dg.Rows.Count))
            Dim h As Integer = 3 + rowsShown * dg.RowTemplate.Height + If(dg.ColumnHeadersVisible, dg.ColumnHeadersHeight, 0)
            If dg.Rows.Count > JK_MaxVisibleRows Then w += SystemInformation.VerticalScrollBarWidth
            dg.SetBounds(x, 10, w, h)
            x += w + 10
            bottom = Math.Max(bottom, 10 + h)
        Next
        Dim y As Integer = bottom + 10
        If Text1Caption.Trim <> "" Then
            Label1.Text = Text1Caption
            Label1.Location = New Point(10, y + 3)
            Label1.Visible = True
            Text1.Location = New Point(15 + Label1.PreferredWidth, y)
            Text1.Visible = True
            y += 30
        End If
        If Check1Caption.Trim <> "" Then
            Check1.Text = Check1Caption
            Check1.Location = New Point(10, y)
            Check1.Visible = True
            y += 28
        End If
        Dim formWidth As Integer = Math.Max(x, 210)
        btnCancel.Location = New Point(formWidth - 10 - btnCancel.Width, y + 4)
        btnOK.Location = New Point(btnCancel.Left - 10 - btnOK.Width, y + 4)
        Me.ClientSize = New Size(formWidth, y + 42)
    End Sub

    ''' <summary>
    ''' The tick column is read-only to the grid itself; a click on a tick (or Space on the
    ''' current row) sets it here, so the value is in the cell at once. In a Mode 2 grid a new
    ''' tick clears the others.
    ''' </summary>
    Private Sub JK_Grid_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If e.ColumnIndex <> 0 OrElse e.RowIndex < 0 Then Exit Sub
        JK_ToggleTick(CType(sender, DataGridView), e.RowIndex)
    End Sub

    Private Sub JK_Grid_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim dg As DataGridView = CType(sender, DataGridView)
        If e.KeyCode = Keys.Space AndAlso dg.CurrentRow IsNot Nothing Then
            JK_ToggleTick(dg, dg.CurrentRow.Index)
            e.Handled = True
        End If
    End Sub

    Private Sub JK_ToggleTick(ByVal dg As DataGridView, ByVal rowIndex As Integer)
        If dg.Rows(rowIndex).ReadOnly Then Exit Sub
        Dim ticked As Boolean = Not (dg.Rows(rowIndex).Cells(0).Value = True)
        If ticked AndAlso Val(dg.Tag) = 2 Then
            For Each row As DataGridViewRow In dg.Rows
                If row.Index <> rowIndex AndAlso Not row.ReadOnly Then row.Cells(0).Value = False
            Next
        End If
        dg.Rows(rowIndex).Cells(0).Value = ticked
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        JK_Close = False
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Leaving any way but OK counts as cancel: JK_Close is set and the grids are emptied, so a
    ''' caller finds no ticks.
    ''' </summary>
    Private Sub JK_FrmCusparty_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult <> DialogResult.OK AndAlso JK_Close Then
            For Each dg As DataGridView In New DataGridView() {DataGridView1, DataGridView2, DataGridView3, DataGridView4}
                dg.Rows.Clear()
            Next
        End If
    End Sub
End Class
