' The print-to-screen preview of the print dialog (dorlelioPrintDailog_NET, "Preview" destination):
' shows the text pages of the current print file, WAreaAppPath\OPERATION\PRINTING & PFile, one
' page at a time. The printer's escape codes in the file are not shown.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class DorlelioFrmPreview
    Inherits System.Windows.Forms.Form

    ' The print job is built as pages of this many lines (SetTabWidth in PrintPagesReport_NET).
    Private Const PageLines As Integer = 72

    Private components As System.ComponentModel.IContainer
    Friend WithEvents PanelTop As System.Windows.Forms.Panel
    Friend WithEvents btnPrev As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblPage As System.Windows.Forms.Label
    Friend WithEvents txtPage As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Holds the page texts from SplitPages. The field starts as an empty list, so it stays empty
    ''' if loading fails.
    ''' </summary>
    Private mPages As New List(Of String)
    ''' <summary>
    ''' Zero-based index of the page shown; it stays 0 when there are no pages.
    ''' </summary>
    Private mPage As Integer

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
        Me.btnPrev = New System.Windows.Forms.Button()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.lblPage = New System.Windows.Forms.Label()
        Me.txtPage = New System.Windows.Forms.TextBox()
        Me.PanelTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelTop
        '
        Me.PanelTop.Controls.Add(Me.btnPrev)
        Me.PanelTop.Controls.Add(Me.btnNext)
        Me.PanelTop.Controls.Add(Me.lblPage)
        Me.PanelTop.Controls.Add(Me.btnClose)
        Me.PanelTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTop.Name = "PanelTop"
        Me.PanelTop.Size = New System.Drawing.Size(900, 36)
        '
        'btnPrev
        '
        Me.btnPrev.Location = New System.Drawing.Point(8, 6)
        Me.btnPrev.Name = "btnPrev"
        Me.btnPrev.Size = New System.Drawing.Size(80, 24)
        Me.btnPrev.Text = "< &Previous"
        '
        'btnNext
        '
        Me.btnNext.Location = New System.Drawing.Point(94, 6)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(80, 24)
        Me.btnNext.Text = "&Next >"
        '
        'lblPage
        '
        Me.lblPage.AutoSize = True
        Me.lblPage.Location = New System.Drawing.Point(190, 11)
        Me.lblPage.Name = "lblPage"
        Me.lblPage.Text = "Page 0 of 0"
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(320, 6)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(80, 24)
        Me.btnClose.Text = "&Close"
        '
        'txtPage
        '
        Me.txtPage.BackColor = System.Drawing.Color.White
        Me.txtPage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPage.Font = New System.Drawing.Font("Courier New", 10.0!)
        Me.txtPage.Multiline = True
        Me.txtPage.Name = "txtPage"
        Me.txtPage.ReadOnly = True
        Me.txtPage.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtPage.WordWrap = False
        '
        'DorlelioFrmPreview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(900, 640)
        Me.Controls.Add(Me.txtPage)
        Me.Controls.Add(Me.PanelTop)
        Me.Name = "DorlelioFrmPreview"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Print Preview"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.PanelTop.ResumeLayout(False)
        Me.PanelTop.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub DorlelioFrmPreview_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any error, such as a missing print file, skips the rest of the failing line. mPages then
        ' keeps its empty list and ShowPage shows Page 0 of 0.
        On Error Resume Next
        Dim lsFile As String = WAreaAppPath & "\OPERATION\PRINTING" & PFile
        mPages = SplitPages(System.IO.File.ReadAllText(lsFile, System.Text.Encoding.Default))
        mPage = 0
        ShowPage()
    End Sub

    ''' <summary>
    ''' Splits the print file into pages at form feeds, and every PageLines lines within them. ESC
    ''' and the code after it, and the other control characters, are left out.
    ''' </summary>
    Private Shared Function SplitPages(ByVal text As String) As List(Of String)
        Dim pages As New List(Of String)
        ' Each ESC is removed together with the single character after it.
        text = System.Text.RegularExpressions.Regex.Replace(text, "\x1B.", "")
        For Each part As String In text.Split(Chr(12))
            ' Dropping CR lets CRLF and bare LF line endings split the same way.
            Dim lines() As String = part.Replace(vbCr, "").Split(vbLf)
            Dim n As Integer = lines.Length
            ' A part ending in a newline leaves one empty last item, which is not counted. A part
            ' with no text at all then has n = 0 and adds no page.
            If n > 0 AndAlso lines(n - 1) = "" Then n -= 1
            ' Long parts are cut every PageLines lines, so 150 lines give pages of 72, 72 and 6
            ' lines.
            For first As Integer = 0 To n - 1 Step PageLines
                Dim sb As New System.Text.StringBuilder
                For i As Integer = first To Math.Min(first + PageLines, n) - 1
                    ' The character class skips tab and line feed, so tabs stay in the page text.
                    sb.Append(System.Text.RegularExpressions.Regex.Replace(lines(i), "[\x00-\x08\x0B-\x1F]", "")).Append(vbCrLf)
                Next
                pages.Add(sb.ToString())
            Next
        Next
        Return pages
    End Function

    Private Sub ShowPage()
        If mPages.Count = 0 Then
            txtPage.Text = ""
            lblPage.Text = "Page 0 of 0"
        Else
            txtPage.Text = mPages(mPage)
            txtPage.Select(0, 0)
            lblPage.Text = "Page " & (mPage + 1) & " of " & mPages.Count
        End If
        ' With no pages both buttons end up disabled, because mPage is 0 and Count - 1 is -1.
        btnPrev.Enabled = mPage > 0
        btnNext.Enabled = mPage < mPages.Count - 1
    End Sub

    Private Sub btnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
        If mPage > 0 Then mPage -= 1
        ShowPage()
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        If mPage < mPages.Count - 1 Then mPage += 1
        ShowPage()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
