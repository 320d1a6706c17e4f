''' <summary>
''' The shared dialogs every job goes through: the period dialog (Sk_CallDateDialog), the option
''' picker (JK_LoadCusparty / JK_FrmCusparty), the style popup, the program's message box and the
''' progress dialog. Modal forms are answered from a timer on the test thread, as a user would.
''' </summary>
Public Class DialogsTests

    ''' <summary>
    ''' Runs act once on the first visible form of type T shown after this call (the timer ticks
    ''' inside the dialog's modal loop). The timer is returned so a test can stop a wait that
    ''' must not come true.
    ''' </summary>
    Private Shared Function WhenShown(Of T As Form)(act As Action(Of T)) As Timer
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                 If f Is Nothing Then Exit Sub
                                 tmr.Stop()
                                 act(f)
                             End Sub
        tmr.Start()
        Return tmr
    End Function

    Private Shared Function Ticks(dg As DataGridView) As String
        Return String.Join(",", dg.Rows.Cast(Of DataGridViewRow)().Select(Function(r) If(r.Cells(0).Value = True, "1", "0") & CStr(r.Cells(1).Value)))
    End Function

    <Fact>
    Public Sub InterStateReport_AsksPeriodAndOptions_AndFillsGridForTheTickedSide()
        GstFormsTests.NewGstDatabase()
        GstFormsTests.AddTwoInvoices()
        Dim pickers As New List(Of String)
        Dim answer As Action(Of JK_FrmCusparty) = Nothing
        answer = Sub(p)
                     pickers.Add(Ticks(p.DataGridView1) & "|" & Ticks(p.DataGridView2) & "|" & Ticks(p.DataGridView3) & "|" & p.Text1.Visible)
                     ' First picker: OUT instead of the preset IN (one choice only in this grid).
                     If pickers.Count = 1 Then p.DataGridView1.Rows(1).Cells(0).Value = True : p.DataGridView1.Rows(0).Cells(0).Value = False
                     p.btnOK.PerformClick()
                     If pickers.Count < 3 Then WhenShown(Of JK_FrmCusparty)(answer)
                 End Sub
        WhenShown(Of Sk_FrmDateDialog)(Sub(d)
                                           d.dtpFrom.Value = GstFormsTests.D1 : d.dtpTo.Value = GstFormsTests.D2
                                           d.btnOK.PerformClick()
                                           WhenShown(Of JK_FrmCusparty)(answer)
                                       End Sub)
        Using frm As New frmGSTNew
            frm.Show()
            mdlGSTR.GstR_InterstateInOut(frm)
            Assert.Equal({GstFormsTests.D1, GstFormsTests.D2}, {JK_ModCommonForAll.cdt1, JK_ModCommonForAll.cdt2})
            Assert.Equal("1IN,0OUT|1InterState,0IntraState||True", pickers(0))
            Assert.Equal("1Sale,0Transferout,0Debit|1Register,0UnRegister|1>,0<=|False", pickers(1))
            ' The tax-account picker lists the query's records from row 1, under its title row.
            Assert.Equal("0TAX,0CGST9%,0IGST18%,0SGST9%||", pickers(2).Replace("|False", ""))
            Dim shown As String = String.Join("|", frm.dg.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join(";", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.FormattedValue))))
            ' InterState stays ticked, so only the Gujarat invoice is listed.
            Assert.Equal("S2", frm.dg.Rows(0).Cells(0).FormattedValue)
            Assert.DoesNotContain("S1", shown)
            Assert.EndsWith("[01-07-2017 To 31-07-2017]", frm.lblGSTR.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ReverseChargeReport_CancelOnPeriodDialog_EndsWithPeriodKeptAndNothingFilled()
        GstFormsTests.NewGstDatabase()
        GstFormsTests.AddTwoInvoices()
        JK_ModCommonForAll.cdt1 = #4/1/2017# : JK_ModCommonForAll.cdt2 = #4/30/2017#
        Dim pickerShown As Boolean = False
        Dim pickerWait As Timer = Nothing
        WhenShown(Of Sk_FrmDateDialog)(Sub(d)
                                           d.dtpFrom.Value = GstFormsTests.D1
                                           d.btnCancel.PerformClick()
                                           pickerWait = WhenShown(Of JK_FrmCusparty)(Sub(p)
                                                                                         pickerShown = True
                                                                                         p.btnCancel.PerformClick()
                                                                                     End Sub)
                                       End Sub)
        Using frm As New frmGSTNew
            frm.Show()
            mdlGSTR.GstR_ReverseChargeReport(frm)
            Application.DoEvents()
            pickerWait.Stop()
            Assert.False(pickerShown)
            Assert.Equal(0, frm.dg.Rows.Count)
            Assert.Equal({#4/1/2017#, #4/30/2017#}, {JK_ModCommonForAll.cdt1, JK_ModCommonForAll.cdt2})
        End Using
    End Sub

    <Fact>
    Public Sub Picker_FillsEachGridFromItsArgumentBlock_AndCancelLeavesNoTicks()
        ' The shape of the GSTR-3B call (mdlGSTR.Gstr3bReportWorksCredit.vb): grid 1 from arguments 1-7, the check box
        ' caption in argument 10, grid 3 from arguments 18-24; "|SL|" presets a tick.
        Dim pk As JK_FrmCusparty = Nothing
        WhenShown(Of JK_FrmCusparty)(Sub(p)
                                         pk = p
                                         p.btnOK.PerformClick()
                                     End Sub)
        JK_LoadCusparty("Less All UnRegister Credit/Debit From GSTR-3B", 1, "SELECT TYPE", "2000", "1", 2, Nothing, 1, "", "Less Credit From B2CS", "", 0, "", "", "", 0, Nothing, "|SL|By Rec Date,By Invdate", 1, "Select:", "1500", "1", 2, Nothing)
        Assert.False(pk.JK_Close)
        Assert.Equal("0Less All UnRegister Credit/Debit From GSTR-3B", Ticks(pk.DataGridView1))
        Assert.Equal(0, pk.DataGridView2.Rows.Count)
        Assert.Equal("1By Rec Date,0By Invdate", Ticks(pk.DataGridView3))
        Assert.Equal("Less Credit From B2CS", pk.Check1.Text)
        Assert.False(pk.Check1.Checked)
        pk.Close()

        WhenShown(Of JK_FrmCusparty)(Sub(p)
                                         pk = p
                                         p.btnCancel.PerformClick()
                                     End Sub)
        JK_LoadCusparty("|SL|SALE,TRANSFEROUT", 1, "Select All", "1000", "1", 1, Nothing)
        Assert.True(pk.JK_Close)
        Assert.Equal(0, pk.DataGridView1.Rows.Count)
    End Sub

    <Fact>
    Public Sub QuestionBoxes_ReturnTheButtonPressed_AndNoneOnTimeoutOrEsc()
        WhenShown(Of JK_FrmCustomeMsgBox)(Sub(m) m.Controls.Find("pnlButtons", True)(0).Controls.Cast(Of Button)().Single(Function(b) b.Text = "&Ok! Prepare GSTR-1").PerformClick())
        Assert.Equal(2, ShowCustomeMsgBoxJK("Not allowed here", "&Open Gst Setting,&Ok! Prepare GSTR-1", "Credit Note Setting Not Allowed Here!", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 25, Nothing, Nothing, Nothing))
        ' A timed box that nobody answers gives 0, which callers take as "not the first button".
        Assert.Equal(0, ShowCustomeMsgBoxJK("Tax not prepared", "&Exit,&Continue Anyway", "Tax Not Prepared", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgWarning, 1))

        WhenShown(Of AS_FrmPopUp)(Sub(p) p.btnOption2.PerformClick())
        Assert.Equal(2, AS_LoadPopUp_081011(AS_enmPopUpOption.OptionNew, "GST REPORT", "GST REPORT STYLE", "&Old GSTR-1", "&New GSTR-1", True, True, 1, True, 0))
        WhenShown(Of AS_FrmPopUp)(Sub(p) p.Close())
        Assert.Equal(0, AS_LoadPopUp_081011(AS_enmPopUpOption.OptionNew, "GST REPORT", "GST REPORT STYLE", "&Old GSTR-3B", "&New GSTR-3B", True, True, 1, True, 0))
    End Sub

    <Fact>
    Public Sub ProgressDialog_ClosedByTheUser_StopsTheJobAtItsNextStep()
        JK_ShowProgressbar("GSTR-1", "Preparing...", Nothing, 100, 0)
        Dim dlg As JK_FrmProgressBar = Nothing
        For i As Integer = 1 To 100
            dlg = Application.OpenForms.OfType(Of JK_FrmProgressBar)().FirstOrDefault(Function(f) f.IsHandleCreated)
            If dlg IsNot Nothing Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.NotNull(dlg)
        Assert.False(JK_ReSetProgressbar("", "", 100, 10, "10 Of 100 Rows Fetched..."))
        ' The close box asks the job to stop; the dialog stays until the job's next step.
        dlg.Invoke(New Action(Sub() dlg.Close()))
        Assert.True(dlg.CloseProgressBarjk)
        Assert.True(JK_ReSetProgressbar("", "", 100, 20))
        Assert.True(dlg.IsDisposed)
        Assert.True(JK_ReSetProgressbar("", "", 100, 30))
    End Sub
End Class
