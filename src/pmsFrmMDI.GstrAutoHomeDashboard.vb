Imports System.Drawing.Drawing2D

Partial Public Class pmsFrmMDI

    ''' <summary>
    ''' The home button and the "2.2 (Auto)" menu item: collects the GSTR-1 options in a dialog and
    ''' runs the automatic export in a new job window.
    ''' </summary>
    Private Sub GstrAutoHomeButton_Click(sender As Object, e As EventArgs)
        Dim dlg As New pmsFrmGSTR1AutoGenerate
        If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        On Error GoTo DataFailed
        mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV22_Auto(NewGstChild(), dlg.Options)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GstrAutoHomeHost_Resize(sender As Object, e As EventArgs)
        PositionGstrAutomaticHomeButton()
    End Sub

    ''' <summary>
    ''' Also raised when the last child closes, with ActiveMdiChild = Nothing.
    ''' </summary>
    Private Sub GstrAutoHomeMdiChildActivate(sender As Object, e As EventArgs)
        UpdateGstrAutomaticHomeButtonVisibility()
    End Sub

    Private Sub GstrDashboardTimer_Tick(sender As Object, e As EventArgs)
        If gstrDateTimeLabel Is Nothing Then Exit Sub
        gstrDateTimeLabel.Text = Format(Now, "dd-MMM-yyyy  hh:mm:ss tt")
    End Sub

    Private Sub BuildHeaderPanel()
        Dim logo As New PictureBox()
        logo.Image = My.Resources.pms_logo3
        logo.Location = New Point(12, 10)
        logo.Size = New Size(70, 70)
        logo.SizeMode = PictureBoxSizeMode.Zoom
        logo.BackColor = Color.Transparent

        Dim titleLabel As New Label()
        titleLabel.Text = Text
        titleLabel.AutoSize = True
        titleLabel.Location = New Point(94, 14)
        titleLabel.BackColor = Color.Transparent
        titleLabel.Font = New Font("Segoe UI", 18.0F, FontStyle.Bold)

        Dim subLabel As New Label()
        subLabel.Text = ToolStripStatusLabel.Text & "   |   " & tssRegNo.Text
        subLabel.AutoSize = True
        subLabel.Location = New Point(96, 54)
        subLabel.BackColor = Color.Transparent
        subLabel.Font = New Font("Arial", 9.0F, FontStyle.Regular)
        subLabel.UseMnemonic = False

        gstrHeaderPanel.Controls.Add(logo)
        gstrHeaderPanel.Controls.Add(titleLabel)
        gstrHeaderPanel.Controls.Add(subLabel)
    End Sub

    ''' <summary>
    ''' Creates gstrAutoHomeButton, the one-click GSTR-1 Excel 2.2 (Auto) job; its Click handler
    ''' is added by InitGstrAutomaticHomeButton.
    ''' </summary>
    Private Sub BuildQuickAccessPanel()
        gstrAutoHomeButton = New Button()
        gstrAutoHomeButton.Name = "gstrAutoHomeButton"
        gstrAutoHomeButton.Text = TSMI_GenerateExcelForOfflineUtilityVr22Auto.Text
        gstrAutoHomeButton.Size = New Size(340, 44)
        gstrAutoHomeButton.BackColor = Color.FromArgb(255, 213, 0)
        gstrAutoHomeButton.FlatStyle = FlatStyle.Flat
        gstrAutoHomeButton.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        gstrAutoHomeButton.Cursor = Cursors.Hand
        gstrQuickPanel.Controls.Add(gstrAutoHomeButton)
    End Sub

    ''' <summary>
    ''' Lists the newest report builds of the menus, newest first.
    ''' </summary>
    Private Sub BuildLatestBuildPanel()
        Dim items() As String = {TSMI_GenerateExcelForOfflineUtilityVr22Auto.Text,
                                 GSTR3BExcelUtilityAutoToolStripMenuItem.Text,
                                 TSMI_GenerateExcelForOfflineUtilityVr22.Text,
                                 GSTR3BExcelUtilityToolStripMenuItem.Text,
                                 FORMBToolStripMenuItem.Text & " (E-Invoice)"}
        For i As Integer = 0 To items.Length - 1
            Dim itemLabel As New Label()
            itemLabel.Text = "•  " & items(i)
            itemLabel.AutoSize = True
            itemLabel.Location = New Point(16, 38 + i * 24)
            itemLabel.BackColor = Color.Transparent
            itemLabel.Font = New Font("Arial", 9.5F, FontStyle.Regular)
            itemLabel.UseMnemonic = False
            gstrLatestPanel.Controls.Add(itemLabel)
        Next
    End Sub

    ''' <summary>
    ''' Fits the dashboard to the client area between the menu and the status bar: the 282 px
    ''' session column on the left, header, quick access and latest builds to its right.
    ''' </summary>
    Private Sub PositionGstrAutomaticHomeButton()
        If gstrDashboardPanel Is Nothing Then Exit Sub
        Dim top As Integer = MenuStrip.Bottom
        gstrDashboardPanel.Bounds = New Rectangle(0, top, ClientSize.Width, Math.Max(0, StatusStrip.Top - top))
        ' A window smaller than the 616 px session column scrolls.
        gstrDashboardPanel.AutoScroll = True

        Dim rightLeft As Integer = 302
        ' Room is left for the vertical scroll bar.
        Dim rightWidth As Integer = Math.Max(360, gstrDashboardPanel.Width - rightLeft - 10 - SystemInformation.VerticalScrollBarWidth)
        gstrLeftPanel.Bounds = New Rectangle(10, 10, 282, 596)
        gstrHeaderPanel.Bounds = New Rectangle(rightLeft, 10, rightWidth, 90)
        gstrQuickPanel.Bounds = New Rectangle(rightLeft, 110, rightWidth, 100)
        gstrLatestPanel.Bounds = New Rectangle(rightLeft, 220, rightWidth, Math.Max(170, gstrDashboardPanel.Height - 230))
        If gstrAutoHomeButton IsNot Nothing Then gstrAutoHomeButton.Location = New Point(16, 40)
    End Sub

    ''' <summary>
    ''' The dashboard (with the home button) shows only while no child window is open; it lies over
    ''' the MDI client, so it is brought to the front when shown.
    ''' </summary>
    Private Sub UpdateGstrAutomaticHomeButtonVisibility()
        If gstrDashboardPanel Is Nothing Then Exit Sub
        Dim showHome As Boolean = (ActiveMdiChild Is Nothing OrElse MdiChildren.Length = 0)
        gstrDashboardPanel.Visible = showHome
        If showHome Then gstrDashboardPanel.BringToFront()
    End Sub

    Private Function CreateQuickAccessHeaderIcon() As Image
        Dim bmp As New Bitmap(18, 18)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            ' A lightning bolt.
            Using b As New SolidBrush(Color.FromArgb(245, 124, 0))
                g.FillPolygon(b, New Point() {New Point(10, 1), New Point(3, 10), New Point(8, 10), New Point(6, 17), New Point(14, 7), New Point(9, 7)})
            End Using
        End Using
        Return bmp
    End Function

    Private Function ResizeDashboardImage(img As Image, w As Integer, h As Integer) As Image
        If img Is Nothing Then Return Nothing
        Dim bmp As New Bitmap(w, h)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.DrawImage(img, 0, 0, w, h)
        End Using
        Return bmp
    End Function

    Private Function CreateLoginGearIcon() As Image
        Dim bmp As New Bitmap(24, 24)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            Using b As New SolidBrush(Color.FromArgb(96, 112, 128))
                ' Eight teeth around a wheel, with a hole in the middle.
                For i As Integer = 0 To 7
                    g.TranslateTransform(12, 12)
                    g.RotateTransform(i * 45)
                    g.FillRectangle(b, -2, -11, 4, 6)
                    g.ResetTransform()
                Next
                g.FillEllipse(b, 4, 4, 16, 16)
            End Using
            Using hole As New SolidBrush(Color.FromArgb(255, 239, 213))
                g.FillEllipse(hole, 9, 9, 6, 6)
            End Using
        End Using
        Return bmp
    End Function

    Private Sub ApplyRoundedInfoPanelStyle(p As Panel)
        Dim radius As Integer = 10
        Using path As New GraphicsPath()
            path.AddArc(0, 0, radius * 2, radius * 2, 180, 90)
            path.AddArc(p.Width - radius * 2 - 1, 0, radius * 2, radius * 2, 270, 90)
            path.AddArc(p.Width - radius * 2 - 1, p.Height - radius * 2 - 1, radius * 2, radius * 2, 0, 90)
            path.AddArc(0, p.Height - radius * 2 - 1, radius * 2, radius * 2, 90, 90)
            path.CloseFigure()
            p.Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' A contact line: CreateBrilelioValue at 14 px height (rows are 12-14 px apart), bold for
    ''' captions.
    ''' </summary>
    Private Function CreateBrilelioContactValue(ByVal text As String, ByVal top As Int32, ByVal strong As Boolean) As Label
        Dim label As Label = CreateBrilelioValue(text, top)
        label.Height = 14
        label.UseMnemonic = False
        If strong Then label.Font = New Font(label.Font, FontStyle.Bold)
        Return label
    End Function

    Private Sub AddBrilelioEmailRow(p As Panel, caption As String, email As String, top As Integer)
        Dim captionLabel As New Label()
        captionLabel.Text = caption
        captionLabel.AutoSize = False
        captionLabel.Location = New Point(16, top)
        captionLabel.Size = New Size(110, 11)
        captionLabel.BackColor = Color.Transparent
        captionLabel.Font = New Font("Arial", 7.0F, FontStyle.Regular)

        Dim emailLink As New LinkLabel()
        emailLink.Text = email
        emailLink.AutoSize = False
        emailLink.Location = New Point(126, top)
        emailLink.Size = New Size(150, 11)
        emailLink.BackColor = Color.Transparent
        emailLink.Font = New Font("Arial", 7.0F, FontStyle.Regular)
        AddHandler emailLink.LinkClicked, Sub()
                                              Try
                                                  Process.Start("mailto:" & email)
                                              Catch
                                              End Try
                                          End Sub
        p.Controls.Add(captionLabel)
        p.Controls.Add(emailLink)
    End Sub

    ''' <summary>
    ''' The data-file path from the connection string, "" if there is none.
    ''' </summary>
    Private Function GetConnectionDataSource() As String
        Try
            Dim builder As New Common.DbConnectionStringBuilder()
            builder.ConnectionString = mdlCommon.pmsConnectionString
            If builder.ContainsKey("Data Source") Then Return CStr(builder("Data Source"))
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The fast GSTR-1 export joins the tax tables to the detail rows by RecPos
    ''' (Sale_TaxAc.RecPos = saledetail.recpos, Credit_TaxAc.RecPos = creditdetail.AutoInc); it is
    ''' possible only when both tables exist and every row carries its RecPos.
    ''' </summary>
    Private Function fnPrepairRecPos() As Boolean
        Dim Con As New OleDb.OleDbConnection
        Try
            pmsOpenConnection(Con)
            For Each tableName As String In New String() {"Sale_TaxAc", "Credit_TaxAc"}
                Dim dt As DataTable = pmsFillTable("select count(*) from " & tableName & " where RecPos is null", Con)
                If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Val(dt.Rows(0)(0).ToString) > 0 Then Return False
            Next
            Return True
        Catch
            Return False
        Finally
            If Con.State = ConnectionState.Open Then Con.Close()
        End Try
    End Function

End Class
