Partial Module mdlCommon
    ' The form whose grid is being printed (its dg); dorlelioPrintDailog_NET sets it and the print
    ' dialog reads it (pmsFrmPrintDialogDataGridView.PrintPagesCount).
    Public PTempFormforPrint As Object
End Module
