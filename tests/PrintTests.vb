''' <summary>
''' Prints a report window's grid through the print dialog and checks what each destination
''' produces. ReportWindow builds a shown window over a fresh database. PrintTo clicks Print/Preview
''' while a DialogAnswers timer ticks the chosen destination, confirms the dialog and passes each
''' later window to the test's handler. The text preview is paged with its Next button, the file
''' destination types a name into the platform save dialog through reflection, and the formatted
''' destination captures what its viewer shows. Two tests instead call a cleanup routine and the
''' window's key handler directly.
''' </summary>
Public Class PrintTests

    ''' <summary>
    ''' A report window whose grid holds n numbered rows and, after the first, one empty row, under
    ''' the title "TEST REPORT".
    ''' </summary>
    Private Shared Function ReportWindow(n As Integer) As frmGSTNew
        ' NewDatabase supplies the firm row whose name, Demo Traders, the preview headings show.
        ReportsTests.NewDatabase()
        Dim frm As New frmGSTNew
        frm.Show()
        ' As the jobs do, the columns are named by position and carry their headings.
        frm.dg.Columns.Add("0", "INVNO") : frm.dg.Columns.Add("1", "PARTY") : frm.dg.Columns.Add("2", "AMOUNT")
        For i As Integer = 1 To n
            frm.dg.Rows.Add("B" & i, "Party " & i, CStr(i * 100))
            ' The empty row comes straight after B1, so for n = 3 the grid reads B1, empty, B2,
            ' B3: n + 1 rows in all.
            If i = 1 Then frm.dg.Rows.Add(DBNull.Value, Nothing, DBNull.Value)
        Next
        frm.lblGSTR.Text = "TEST REPORT"
        Return frm
    End Function

    ''' <summary>Prints the window's grid to the formatted Windows preview and keeps what the preview shows.</summary>
    Private Shared Function FormattedPreview(frm As frmGSTNew) As ReportsTests.Shown
        Dim seen As New ReportsTests.Shown
        PrintTo(frm, Function(pd)
                         ' Ticking Check9 together with Option14 leads to the formatted viewer
                         ' handled below.
                         pd.Check9.Checked = True
                         Return pd.Option14
                     End Function,
                Function(f)
                    ' Any other window is declined here and offered again on the next timer tick.
                    If TypeOf f IsNot Sk_FrmReport Then Return False
                    seen.Keep(DirectCast(f, Sk_FrmReport).Sk_CViewer)
                    f.Close()
                    Return True
                End Function)
        Return seen
    End Function

    ''' <summary>Runs Print/Preview with the given destination ticked and the given handler for the windows that follow.</summary>
    Private Shared Sub PrintTo(frm As frmGSTNew, destination As Func(Of pmsFrmPrintDialogDataGridView, RadioButton), other As Func(Of Form, Boolean))
        ' The click below does not return until the windows it opens are finished. Those windows
        ' are therefore answered from the DialogAnswers timer while the click is still running.
        Using New ReportsTests.DialogAnswers(Function(f)
                                                 If TypeOf f Is pmsFrmPrintDialogDataGridView Then
                                                     Dim pd = DirectCast(f, pmsFrmPrintDialogDataGridView)
                                                     destination(pd).Checked = True
                                                     pd.Command1.PerformClick()
                                                     Return True
                                                 End If
                                                 Return other(f)
                                             End Function)
            frm.btnPrintPreView.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub Preview_ShowsTheGridRowsAsPagesUnderTheirHeadings_AndAnEmptyRowStaysEmpty()
        Dim pages As New List(Of String)
        Using frm = ReportWindow(80)
            ' Option10 leads to the text preview window handled below.
            PrintTo(frm, Function(pd) pd.Option10,
                    Function(f)
                        If TypeOf f IsNot DorlelioFrmPreview Then Return False
                        Dim pv = DirectCast(f, DorlelioFrmPreview)
                        ' Each page's text is kept, then Next is pressed until it turns disabled
                        ' on the last page.
                        Do
                            pages.Add(pv.txtPage.Text)
                            If Not pv.btnNext.Enabled Then Exit Do
                            pv.btnNext.PerformClick()
                        Loop
                        ' On the last page the label must read Page N of N, where N is the number
                        ' of pages collected, here Page 2 of 2.
                        Assert.Equal("Page " & pages.Count & " of " & pages.Count, pv.lblPage.Text)
                        pv.Close()
                        Return True
                    End Function)
        End Using
        ' 81 grid rows (B1, the empty row, B2 to B80) plus the headings must fill exactly two
        ' pages.
        Assert.Equal(2, pages.Count)
        Assert.Contains("Demo Traders", pages(0))
        Assert.Contains("TEST REPORT", pages(0))
        Assert.Matches("INVNO +PARTY +AMOUNT", pages(0))
        Dim lines = pages(0).Split({vbCrLf}, StringSplitOptions.None).ToList()
        ' The line after B1 must be blank and the next one must start with B2, so the empty row
        ' prints as an empty line instead of being dropped.
        Dim first = lines.FindIndex(Function(l) l.StartsWith("B1 "))
        Assert.Equal("", lines(first + 1).Trim())
        Assert.StartsWith("B2 ", lines(first + 2))
        Assert.Contains("B80 ", pages(1))
        ' ChrW(27) is the ASCII escape character, which must not reach the preview text.
        Assert.DoesNotContain(ChrW(27).ToString(), pages(0))
    End Sub

    <Fact>
    Public Sub Preview_SplitsATitleWiderThanTheLineAtItsLastSpaceThatFits()
        Dim page As String = ""
        Using frm = ReportWindow(3)
            ' The title is wider than a preview line, so it must break at the last space that
            ' still fits, just before "To".
            frm.lblGSTR.Text = "GSTR-1 (B2B INVOICES FOR REGISTERED PERSONS WITH ALL THEIR LINES) [01/04/2017 To 31/03/2018]"
            PrintTo(frm, Function(pd) pd.Option10,
                    Function(f)
                        If TypeOf f IsNot DorlelioFrmPreview Then Return False
                        page = DirectCast(f, DorlelioFrmPreview).txtPage.Text
                        f.Close()
                        Return True
                    End Function)
        End Using
        ' Lines are trimmed so the comparison ignores any padding around the title.
        Dim lines = page.Split({vbCrLf}, StringSplitOptions.None).Select(Function(l) l.Trim()).ToList()
        Dim first = lines.IndexOf("GSTR-1 (B2B INVOICES FOR REGISTERED PERSONS WITH ALL THEIR LINES) [01/04/2017")
        ' The page text is passed as the failure message, so a failing run shows what the preview
        ' held.
        Assert.True(first >= 0, page)
        Assert.Equal("To 31/03/2018]", lines(first + 1))
    End Sub

    <Fact>
    Public Sub PrintToFile_SavesThePagesAsTheChosenFile()
        Dim target As String = Path.Combine(Path.GetTempPath(), "rpsave_" & Guid.NewGuid().ToString("N") & ".txt")
        Using frm = ReportWindow(3)
            PrintTo(frm, Function(pd) pd.Option7,
                    Function(f)
                        ' Mono's save dialog is a window holding its FileDialog: type the name, press Save.
                        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
                        ' Only the save dialog's window yields a FileDialog from an owner field.
                        ' For any other form the null-conditional read or the TryCast gives
                        ' Nothing, and the form is declined.
                        Dim owner = f.GetType().GetField("owner", flags)
                        Dim dlg = TryCast(owner?.GetValue(f), FileDialog)
                        If dlg Is Nothing Then Return False
                        DirectCast(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(dlg), ComboBox).Text = target
                        DirectCast(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(dlg), Button).PerformClick()
                        Return True
                    End Function)
        End Using
        ' The file at the path the test chose must exist and hold both the title and the last
        ' row's party.
        Dim text = File.ReadAllText(target)
        Assert.Contains("TEST REPORT", text)
        Assert.Contains("Party 3", text)
    End Sub

    <Fact>
    Public Sub WindowsPrintFormatted_PreviewsTheGridRowsUnderTheTitle()
        Dim seen As ReportsTests.Shown
        Using frm = ReportWindow(2)
            seen = FormattedPreview(frm)
        End Using
        Assert.Contains("TEST REPORT", seen.Lines)
        Dim rows = seen.Tables.Values.Single()
        ' Each captured row begins with a serial number, 1 for B1, and cell text is followed by a
        ' non-breaking-space entity.
        Assert.StartsWith("1|B1&nbsp;", rows(0))
        ' The empty grid row's invoice field must hold no digit.
        Assert.DoesNotMatch("[0-9]", rows(1).Split("|"c)(1))
        Assert.Contains(rows, Function(r) r.Contains("|B2&nbsp;"))
    End Sub

    <Fact>
    Public Sub WindowsPrintFormatted_PrintsEachRowOnce_AndAYellowCellBold()
        Dim seen As ReportsTests.Shown
        Using frm = ReportWindow(3)
            ' B2's first cell is yellow; the current cell is on another row and column.
            frm.dg.Rows(2).Cells(0).Style.BackColor = Color.Yellow
            ' Moving the current cell elsewhere shows that bold follows the yellow colour, not the
            ' selection.
            frm.dg.CurrentCell = frm.dg.Rows(0).Cells(2)
            seen = FormattedPreview(frm)
        End Using
        Dim rows = seen.Tables.Values.Single()
        ' Four captured rows for four grid rows means no row is printed twice.
        Assert.Equal(4, rows.Count)
        Assert.Contains("|<b>B2&nbsp;", rows(2))
        Assert.Contains("|B3&nbsp;", rows(3))
        Assert.DoesNotContain("<b>", rows(0) & rows(3))
    End Sub

    <Fact>
    Public Sub WindowsPrint_AMissingReportFileEndsTheCleanUpAtOnce()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "rpmiss_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The call runs on a pool thread, so a hang fails the 10-second wait instead of blocking
        ' the whole run.
        Dim run = Threading.Tasks.Task.Run(Sub() ModPrintDailogDataGridView.K_Change_Text_File_NET(folder & "\Print.Txt"))
        Assert.True(run.Wait(10000))
        ' The folder starts with no Print.Txt, and the call must leave it empty.
        Assert.Empty(Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub ReportWindow_MarksCellsByKey_AndShowsHsnSummaryTotalsInYellow()
        Using frm As New frmGSTNew
            frm.Show()
            Dim dt As New DataTable
            dt.Columns.Add("PMSHSN@CODE") : dt.Columns.Add("AMOUNT")
            dt.Rows.Add("1001", "100") : dt.Rows.Add(DBNull.Value, DBNull.Value) : dt.Rows.Add("GRAND TOTAL", "100")
            frm.dg.Tag = "HSNSMRYOUT"
            frm.dg.DataSource = dt
            frm.dg.CurrentCell = frm.dg.Rows(0).Cells(1)
            ' The key handler is not public, so it is invoked through reflection with the grid as
            ' sender.
            Dim press = Sub(k As Keys) frm.GetType().GetMethod("dg_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {frm.dg, New KeyEventArgs(k)})
            ' Return, then Space, then Space again take the current cell from red to magenta to
            ' white.
            press(Keys.Return)
            Assert.Equal(Color.Red, frm.dg.CurrentCell.Style.BackColor)
            press(Keys.Space)
            Assert.Equal(Color.Magenta, frm.dg.CurrentCell.Style.BackColor)
            press(Keys.Space)
            Assert.Equal(Color.White, frm.dg.CurrentCell.Style.BackColor)
            ' Refresh and DoEvents let the grid paint before the total row's colour is checked.
            frm.dg.Refresh() : Application.DoEvents()
            ' Row 2 holds GRAND TOTAL and must be yellow under the HSNSMRYOUT tag, while data row
            ' 0 must not.
            Assert.Equal(Color.Yellow, frm.dg.Rows(2).DefaultCellStyle.BackColor)
            Assert.NotEqual(Color.Yellow, frm.dg.Rows(0).DefaultCellStyle.BackColor)
            ' The column PMSHSN@CODE must appear under the heading HSN.CODE.
            Assert.Equal("HSN.CODE", frm.dg.Columns(0).HeaderText)
        End Using
    End Sub
End Class
