Module JK_ModCusparty
    ''' <summary>
    ''' Fills the picker JK_FrmCusparty and shows it modally; the picks stay on the form, where
    ''' the caller reads them (JK_FrmCusparty.DataGridView1.Rows(i).Cells(0).Value is the tick of
    ''' row i) and then closes it. JK_FrmCusparty.JK_Close is True when the user cancelled.
    ''' The arguments come in one block per grid: Items, SourceType, Caption, Widths, Visible,
    ''' Mode, Connection. Grid 1 takes arguments 1 to 7, grid 2 arguments 11 to 17, grid 3
    ''' arguments 18 to 24 and grid 4 arguments 25 to 31; a block with empty Items leaves its grid
    ''' hidden. Argument 9 is the caption of the amount box Text1 and argument 10 that of the check
    ''' box Check1; each is shown only when its caption is given. Arguments 8 and 32 to 39 are
    ''' accepted as the callers pass them and change nothing here.
    ''' SourceType 0: Items is a SELECT run on Connection, Caption the column titles and Widths
    ''' and Visible one entry per field ("3000,800" / "1,1"); row 0 of that grid holds the titles
    ''' and the records follow from row 1, one field per cell after the tick.
    ''' Any other SourceType: Items is a comma list, one row per item from row 0, the item text in
    ''' Cells(1); an item written "|SL|text" starts ticked. Caption is the column title.
    ''' Widths are in twips (15 to a pixel). Mode 1 lets any number of rows be ticked, Mode 2 only
    ''' one.
    ''' </summary>
    Public Sub JK_LoadCusparty(ByVal Items1 As String, ByVal SourceType1 As Integer, ByVal Caption1 As String, ByVal Widths1 As String, ByVal Visible1 As String, ByVal Mode1 As Integer, ByVal Connection1 As Object,
                               Optional ByVal Flag1 As Object = 0, Optional ByVal Text1Caption As Object = "", Optional ByVal Check1Caption As Object = "",
                               Optional ByVal Items2 As Object = "", Optional ByVal SourceType2 As Object = 0, Optional ByVal Caption2 As Object = "", Optional ByVal Widths2 As Object = "", Optional ByVal Visible2 As Object = "", Optional ByVal Mode2 As Object = 0, Optional ByVal Connection2 As Object = Nothing,
                               Optional ByVal Items3 As Object = "", Optional ByVal SourceType3 As Object = 0, Optional ByVal Caption3 As Object = "", Optional ByVal Widths3 As Object = "", Optional ByVal Visible3 As Object = "", Optional ByVal Mode3 As Object = 0, Optional ByVal Connection3 As Object = Nothing,
                               Optional ByVal Items4 As Object = "", Optional ByVal SourceType4 As Object = 0, Optional ByVal Caption4 As Object = "", Optional ByVal Widths4 As Object = "", Optional ByVal Visible4 As Object = "", Optional ByVal Mode4 As Object = 0, Optional ByVal Connection4 As Object = Nothing,
                               Optional ByVal Extra1 As Object = "", Optional ByVal Extra2 As Object = 0, Optional ByVal Extra3 As Object = 0, Optional ByVal Extra4 As Object = 0,
                               Optional ByVal Extra5 As Object = 0, Optional ByVal Extra6 As Object = 0, Optional ByVal Extra7 As Object = 0, Optional ByVal Extra8 As Object = 0)
        ' The default instance is filled and shown, so that the caller reads the same form back.
        Dim frm As JK_FrmCusparty = JK_FrmCusparty
        frm.JK_ClearPicker()
        frm.JK_FillGrid(frm.DataGridView1, Items1, SourceType1, Caption1, Widths1, Visible1, Mode1, Connection1)
        frm.JK_FillGrid(frm.DataGridView2, JK_Text(Items2), Val(JK_Text(SourceType2)), JK_Text(Caption2), JK_Text(Widths2), JK_Text(Visible2), Val(JK_Text(Mode2)), Connection2)
        frm.JK_FillGrid(frm.DataGridView3, JK_Text(Items3), Val(JK_Text(SourceType3)), JK_Text(Caption3), JK_Text(Widths3), JK_Text(Visible3), Val(JK_Text(Mode3)), Connection3)
        frm.JK_FillGrid(frm.DataGridView4, JK_Text(Items4), Val(JK_Text(SourceType4)), JK_Text(Caption4), JK_Text(Widths4), JK_Text(Visible4), Val(JK_Text(Mode4)), Connection4)
        frm.JK_SetExtras(JK_Text(Text1Caption), JK_Text(Check1Caption))
        frm.JK_Close = True
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' The text of an optional argument; Nothing (passed by some callers) gives "".
    ''' </summary>
    Private Function JK_Text(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString
    End Function
End Module
