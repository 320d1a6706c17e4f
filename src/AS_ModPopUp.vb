Module AS_ModPopUp
    Public Enum AS_enmPopUpOption
        OptionNew
    End Enum

    ''' <summary>
    ''' The two-choice popup (e.g. "&amp;Old GSTR-1" / "&amp;New GSTR-1" under "GST REPORT STYLE").
    ''' Returns 1 for the first button, 2 for the second, and 0 when the popup is closed by Esc
    ''' or its close box. DefaultChoice (1 or 2) is the button Enter presses. The flags (all
    ''' callers pass True, True, then True, 0) change nothing here.
    ''' </summary>
    Public Function AS_LoadPopUp_081011(ByVal PopUpOption As AS_enmPopUpOption, ByVal Title As String, ByVal Caption As String, ByVal Option1Text As String, ByVal Option2Text As String, Optional ByVal Flag1 As Boolean = True, Optional ByVal Flag2 As Boolean = True, Optional ByVal DefaultChoice As Integer = 1, Optional ByVal Flag3 As Boolean = True, Optional ByVal Flag4 As Integer = 0) As Integer
        Dim frmPop As New AS_FrmPopUp
        Dim result As Integer
        frmPop.Text = Title
        frmPop.lblCaption.Text = Caption
        frmPop.btnOption1.Text = Option1Text
        frmPop.btnOption2.Text = Option2Text
        If DefaultChoice = 2 Then
            frmPop.AcceptButton = frmPop.btnOption2
            frmPop.ActiveControl = frmPop.btnOption2
        Else
            frmPop.AcceptButton = frmPop.btnOption1
            frmPop.ActiveControl = frmPop.btnOption1
        End If
        frmPop.ShowDialog()
        result = frmPop.Choice
        frmPop.Dispose()
        Return result
    End Function
End Module

''' <summary>
''' The form of AS_LoadPopUp_081011: a caption over two buttons.
''' </summary>
Public Class AS_FrmPopUp
    Inherits Form

    Friend lblCaption As New Label
    Friend WithEvents btnOption1 As New Button
    Friend WithEvents btnOption2 As New Button
    ''' <summary>1 or 2 for the button pressed; 0 while none was.</summary>
    Public Choice As Integer = 0

    Public Sub New()
        Me.Name = "AS_FrmPopUp"
        lblCaption.Name = "lblCaption"
        btnOption1.Name = "btnOption1"
        btnOption2.Name = "btnOption2"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.KeyPreview = True
        Me.ClientSize = New Size(320, 110)

        lblCaption.TextAlign = ContentAlignment.MiddleCenter
        lblCaption.Font = New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
        lblCaption.SetBounds(10, 10, 300, 30)
        btnOption1.SetBounds(20, 55, 130, 36)
        btnOption2.SetBounds(170, 55, 130, 36)
        Me.Controls.AddRange(New Control() {lblCaption, btnOption1, btnOption2})
    End Sub

    Private Sub btnOption1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOption1.Click
        Choice = 1
        Me.Close()
    End Sub

    Private Sub btnOption2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOption2.Click
        Choice = 2
        Me.Close()
    End Sub

    Private Sub AS_FrmPopUp_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Choice = 0
            Me.Close()
        End If
    End Sub
End Class
