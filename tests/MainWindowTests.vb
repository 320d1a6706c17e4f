''' <summary>
''' Drives the real main window through its menus and checks which windows and dialogs open. Each
''' test gets its window from OpenMainWindow, which shows it and then points the shared connection
''' string at a new temp database. Menu jobs therefore run against empty data unless a test inserts
''' rows first. Menu items are looked up by Name anywhere in the menu tree. The dashboard's home
''' button is looked up by name among all nested controls, and its visibility tells whether a job
''' window covers the dashboard.
''' </summary>
Public Class MainWindowTests

    ''' <summary>
    ''' Shows the real main window (its Load opens the setting's database), then points the jobs at a
    ''' fresh temp database.
    ''' </summary>
    Private Shared Function OpenMainWindow() As pmsFrmMDI
        Dim mdi As New pmsFrmMDI
        mdi.Show()
        Application.DoEvents()
        ' A new GUID on each call gives every test its own database file, so no test sees
        ' another's rows.
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "mainwin_" & Guid.NewGuid().ToString("N") & ".db")
        mdlCommon.pmsCreateDatabase(dbPath)
        ' Show and DoEvents have already let Load run, so only the menu jobs clicked later read
        ' this connection string.
        mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath
        Return mdi
    End Function

    Private Shared Function MenuItem(mdi As Form, name As String) As ToolStripItem
        ' Single throws if no item, or more than one item, carries the name, so a renamed or
        ' duplicated menu entry fails the test at this point.
        Return AllItems(mdi.MainMenuStrip.Items).Single(Function(i) i.Name = name)
    End Function

    ''' <summary>
    ''' Walks depth first: each item is yielded before its drop-down children. Only menu items are
    ''' descended into, so separators and other items are returned but never expanded.
    ''' </summary>
    Private Shared Iterator Function AllItems(items As ToolStripItemCollection) As IEnumerable(Of ToolStripItem)
        For Each item As ToolStripItem In items
            Yield item
            Dim menu = TryCast(item, ToolStripMenuItem)
            If menu IsNot Nothing Then
                For Each child In AllItems(menu.DropDownItems)
                    Yield child
                Next
            End If
        Next
    End Function

    Private Shared Function HomeButton(mdi As Form) As Control
        ' Searching all children finds the button however deeply the dashboard nests it.
        Return mdi.Controls.Find("gstrAutoHomeButton", True).Single()
    End Function

    <Fact>
    Public Sub MainWindow_StartsWithMenusDemoStatusAndHomeDashboard()
        Using mdi As pmsFrmMDI = OpenMainWindow()
            Dim tops As List(Of String) = mdi.MainMenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToList()
            ' The texts are compared exactly, including the double space in the second entry and
            ' the mnemonic ampersand.
            Assert.Equal({"GST Departmental Form", "GST  Report", "GST Reporting", "Settings", "&Help"}, tops)
            Assert.Equal("GSTR-1 Excel For Offline Utility 2.2 (Auto)", MenuItem(mdi, "TSMI_GenerateExcelForOfflineUtilityVr22Auto").Text)
            ' The program is unregistered: it runs as the demo.
            Dim status As StatusStrip = mdi.Controls.OfType(Of StatusStrip)().Single()
            Assert.Equal("Unregistered (Demo)", status.Items("tssRegNo").Text)
            Assert.True(HomeButton(mdi).Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ReportMenu_OpensJobWindowOverDashboard_ClosingItShowsDashboardAgain()
        Using mdi As pmsFrmMDI = OpenMainWindow()
            MenuItem(mdi, "TaxStructureListToolStripMenuItem").PerformClick()
            Application.DoEvents()
            ' Assert.Single both checks that exactly one MDI child opened and returns that child.
            Dim child As Form = Assert.Single(mdi.MdiChildren)
            Assert.IsType(Of frmGSTNew)(child)
            Assert.False(HomeButton(mdi).Visible)

            child.Close()
            Application.DoEvents()
            Assert.True(HomeButton(mdi).Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ReportMenu_DataFileGone_SaysWhyTheJobWindowStaysEmpty()
        Using mdi As pmsFrmMDI = OpenMainWindow()
            ' The GUID-named file is never created, so the job's open fails and its message box is
            ' captured and closed instead of blocking the test.
            mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(Path.GetTempPath(), "gone_" & Guid.NewGuid().ToString("N") & ".db")
            Dim shown As New List(Of String)
            Using answers As New ReportsTests.DialogAnswers(shown)
                MenuItem(mdi, "TaxStructureListToolStripMenuItem").PerformClick()
            End Using
            Assert.StartsWith("Could not find file", Assert.Single(shown))
        End Using
    End Sub

    <Fact>
    Public Sub HiddenGstReportingItems_OpenAsFrmGstOnTheirGstType()
        Using mdi As pmsFrmMDI = OpenMainWindow()
            ' The form totals the sales gross on load, so the data holds one sale.
            mdlCommon.pmsFillTable("insert into sale (invno, invdate, gross) values (1, #04/01/2026#, 100)", mdlCommon.pmsConnectionString)
            MenuItem(mdi, "GSTR2ToolStripMenuItem").PerformClick()
            Application.DoEvents()
            Dim child As Form = Assert.Single(mdi.MdiChildren)
            Assert.IsType(Of asFrmGST)(child)
            ' The chosen GST type is read back as the text of a combo box found by name at any
            ' depth.
            Assert.Equal("GSTR-2", child.Controls.Find("cmbGSTType", True).Single().Text)
        End Using
    End Sub

    <Fact>
    Public Sub GstParametersMenu_OpensParameterFormInsideMainWindow()
        Using mdi As pmsFrmMDI = OpenMainWindow()
            MenuItem(mdi, "GSTParametersToolStripMenuItem").PerformClick()
            Application.DoEvents()
            Assert.Equal("pmsFrmGSTParameter", Assert.Single(mdi.MdiChildren).GetType().Name)
        End Using
    End Sub

    <Fact>
    Public Sub ExitMenu_ClosesMainWindow()
        ' There is no Using block, because the menu item is expected to close the window itself.
        Dim mdi As pmsFrmMDI = OpenMainWindow()
        MenuItem(mdi, "ExitToolStripMenuItem").PerformClick()
        Application.DoEvents()
        ' Either state passes, since closing may dispose the form or only hide it.
        Assert.True(mdi.IsDisposed OrElse Not mdi.Visible)
    End Sub

    <Fact>
    Public Sub Gstr1AutoDialog_GeneratesOnlyAfterConfirm_WithChosenOptions()
        Using dlg As New pmsFrmGSTR1AutoGenerate
            dlg.Show()
            Dim generate As Button = dlg.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Generate")
            ' Generate starts disabled. The OK result after the click shows that choosing the
            ' supply option and ticking the Yes box enabled it.
            Assert.False(generate.Enabled)

            Dim supply As ComboBox = dlg.Controls.OfType(Of GroupBox)().SelectMany(Function(g) g.Controls.OfType(Of ComboBox)()).Single()
            supply.SelectedIndex = GSTR1AutoGenerateOptions.SupplyOptionHsnFromB2B
            dlg.Controls.OfType(Of CheckBox)().Single(Function(c) c.Text.StartsWith("Yes")).Checked = True
            generate.PerformClick()

            Assert.Equal(DialogResult.OK, dlg.DialogResult)
            Assert.Equal(GSTR1AutoGenerateOptions.SupplyOptionHsnFromB2B, dlg.Options.SupplyOptionIndex)
            Assert.True(dlg.Options.GenerateJson)
            ' The from date is never changed, so it keeps its default of today.
            Assert.Equal(Date.Today, dlg.Options.FromDate)
        End Using
    End Sub

End Class
