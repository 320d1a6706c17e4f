Module JK_ModCustomeMsgBox
    Public Enum enmMsgBoxStyle
        MsgInfo
        MsgWarning
        MsgDanger
    End Enum

    ''' <summary>
    ''' The program's own message box. ButtonCaptions is a comma list ("&amp;Open Gst Setting,&amp;Ok!
    ''' Prepare GSTR-1"); the result is the 1-based number of the button pressed. DefaultButton
    ''' ("1") is the button Enter presses. A TimeOutSec above 0 closes the box after that many
    ''' seconds, and a box closed that way, by Esc or by its close box returns 0. The styles,
    ''' when given, set the font, colour and alignment of the message, title and description.
    ''' </summary>
    Public Function ShowCustomeMsgBoxJK(ByVal Message As String, ByVal ButtonCaptions As String, ByVal Title As String, ByVal Description As String, ByVal DefaultButton As String, ByVal MsgStyle As enmMsgBoxStyle, Optional ByVal TimeOutSec As Integer = 0, Optional ByVal MessageStyle As TextStylejk = Nothing, Optional ByVal TitleStyle As TextStylejk = Nothing, Optional ByVal DescriptionStyle As TextStylejk = Nothing) As Integer
        Dim frmMsg As New JK_FrmCustomeMsgBox
        Dim result As Integer
        frmMsg.LoadMessage(Message, ButtonCaptions, Title, Description, Val(DefaultButton), MsgStyle, TimeOutSec, MessageStyle, TitleStyle, DescriptionStyle)
        frmMsg.ShowDialog()
        result = frmMsg.ButtonPressed
        frmMsg.Dispose()
        Return result
    End Function
End Module

''' <summary>
''' The form of ShowCustomeMsgBoxJK: an icon and title band, the description under it, the
''' message, and one button per caption.
''' </summary>
Public Class JK_FrmCustomeMsgBox
    Inherits Form

    Friend picIcon As New PictureBox
    Friend lblTitle As New Label
    Friend lblDescription As New Label
    Friend lblMessage As New Label
    Friend pnlButtons As New FlowLayoutPanel
    Friend WithEvents tmrTimeOut As New Timer
    ''' <summary>1-based number of the button pressed; 0 while none was.</summary>
    Public ButtonPressed As Integer = 0

    Public Sub New()
        Me.Name = "JK_FrmCustomeMsgBox"
        picIcon.Name = "picIcon"
        lblTitle.Name = "lblTitle"
        lblDescription.Name = "lblDescription"
        lblMessage.Name = "lblMessage"
        pnlButtons.Name = "pnlButtons"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.KeyPreview = True
        Me.BackColor = Color.White

        picIcon.SizeMode = PictureBoxSizeMode.CenterImage
        lblTitle.AutoSize = True
        lblTitle.Font = New Font("Microsoft Sans Serif", 11, FontStyle.Bold)
        lblDescription.AutoSize = True
        lblMessage.AutoSize = True
        lblMessage.Font = New Font("Microsoft Sans Serif", 10, FontStyle.Regular)
        pnlButtons.FlowDirection = FlowDirection.RightToLeft
        pnlButtons.BackColor = SystemColors.Control
        pnlButtons.Padding = New Padding(6)
        Me.Controls.AddRange(New Control() {picIcon, lblTitle, lblDescription, lblMessage, pnlButtons})
    End Sub

    Friend Sub LoadMessage(ByVal Message As String, ByVal ButtonCaptions As String, ByVal Title As String, ByVal Description As String, ByVal DefaultButton As Integer, ByVal MsgStyle As JK_ModCustomeMsgBox.enmMsgBoxStyle, ByVal TimeOutSec As Integer, ByVal MessageStyle As TextStylejk, ByVal TitleStyle As TextStylejk, ByVal DescriptionStyle As TextStylejk)
        Me.Text = Title
        lblTitle.Text = Title
        lblDescription.Text = Description
        lblMessage.Text = Message
        Select Case MsgStyle
            Case JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgWarning
                picIcon.Image = SystemIcons.Warning.ToBitmap
                lblTitle.ForeColor = Color.DarkOrange
            Case JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgDanger
                picIcon.Image = SystemIcons.Error.ToBitmap
                lblTitle.ForeColor = Color.DarkRed
            Case Else
                picIcon.Image = SystemIcons.Information.ToBitmap
                lblTitle.ForeColor = Color.Navy
        End Select
        ApplyStyle(lblMessage, MessageStyle)
        ApplyStyle(lblTitle, TitleStyle)
        ApplyStyle(lblDescription, DescriptionStyle)

        ' Buttons are numbered in the order of the list; the flow panel lays them out from the
        ' right, so they are added last to first.
        Dim captions() As String = ButtonCaptions.Split(","c)
        For i As Integer = captions.Length - 1 To 0 Step -1
            Dim btn As New Button
            btn.Text = captions(i).Trim
            btn.Tag = i + 1
            btn.TabIndex = i
            btn.AutoSize = True
            btn.MinimumSize = New Size(90, 28)
            AddHandler btn.Click, AddressOf ButtonClick
            pnlButtons.Controls.Add(btn)
            If i + 1 = DefaultButton Then
                Me.AcceptButton = btn
                Me.ActiveControl = btn
            End If
        Next

        ' Layout: icon and title on top, description and message under them, buttons at the
        ' bottom.
        picIcon.SetBounds(12, 12, 40, 40)
        lblTitle.Location = New Point(60, 14)
        lblDescription.Location = New Point(60, 14 + lblTitle.PreferredHeight + 4)
        Dim top As Integer = Math.Max(60, lblDescription.Top + If(Description.Trim = "", 0, lblDescription.PreferredHeight + 8))
        lblMessage.Location = New Point(20, top)
        Dim width As Integer = Math.Max(Math.Max(lblMessage.PreferredWidth + 40, lblTitle.PreferredWidth + 80), lblDescription.PreferredWidth + 80)
        width = Math.Max(width, pnlButtons.PreferredSize.Width + 20)
        pnlButtons.Dock = DockStyle.Bottom
        pnlButtons.Height = 44
        Me.ClientSize = New Size(Math.Max(width, 360), lblMessage.Top + lblMessage.PreferredHeight + 16 + pnlButtons.Height)

        If TimeOutSec > 0 Then
            tmrTimeOut.Interval = TimeOutSec * 1000
            tmrTimeOut.Start()
        End If
    End Sub

    Private Sub ApplyStyle(ByVal lbl As Label, ByVal style As TextStylejk)
        If style Is Nothing Then Exit Sub
        If style.Font IsNot Nothing Then lbl.Font = style.Font
        If Not style.ForColor.IsEmpty Then lbl.ForeColor = style.ForColor
        If style.TextAlign <> 0 Then lbl.TextAlign = style.TextAlign
    End Sub

    Private Sub ButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ButtonPressed = CInt(CType(sender, Button).Tag)
        tmrTimeOut.Stop()
        Me.Close()
    End Sub

    Private Sub tmrTimeOut_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrTimeOut.Tick
        tmrTimeOut.Stop()
        ButtonPressed = 0
        Me.Close()
    End Sub

    Private Sub JK_FrmCustomeMsgBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            ButtonPressed = 0
            Me.Close()
        End If
    End Sub

    Private Sub JK_FrmCustomeMsgBox_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        tmrTimeOut.Stop()
    End Sub
End Class
