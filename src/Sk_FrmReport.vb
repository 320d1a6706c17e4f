' The formatted grid preview window (RG_FormattedGridPrintPreview_Net): the report viewer form,
' whose viewer this code names Sk_CViewer.
Public Class Sk_FrmReport
    Inherits pmsReportViewer

    Public ReadOnly Property Sk_CViewer As CrystalDecisions.Windows.Forms.CrystalReportViewer
        Get
            Return CrystalReportViewer1
        End Get
    End Property

    Public Sub New()
        Me.Text = "Print Preview"
    End Sub
End Class
