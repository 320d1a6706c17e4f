Partial Class pmsFrmMDI
    Inherits System.Windows.Forms.Form

    Friend WithEvents GSTRReportsToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents GenerateGSTR2OfflineUtilityToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AllToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents InvoicesToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents CreditDebitNoteToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ReverseTaxInputToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents AdvanceTaxReceiptToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents WindowReportsToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents InvoiceTypeWiseReportsToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents GSTR3ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents GSTR3BReportToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GSTR3ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents GSTR3BExcelUtilityToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GSTR3BExcelUtilityAutoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GSTR4OfflineUtilityToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GSTR4ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents GRAPHDemoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GRAPHDemo2ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DashboardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GenerateExcelForOfflineUtilityToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents AdjustedToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UnAdjustedToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ALLToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents AdjustedToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents UnAdjustedToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ALLToolStripMenuItem3 As ToolStripMenuItem
    Friend WithEvents ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents WindowReportsToolStripvr1_5 As ToolStripMenuItem
    Friend WithEvents InvoiceTypeWiseReportsToolStripMenuItem3 As ToolStripMenuItem
    Friend WithEvents GstDataValidation As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents HSNBILLWISEToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ALLToolStripMenuItem4 As ToolStripMenuItem
    Friend WithEvents CREDITDEBITNOTEToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents REVERSETAXINPUTToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ADVANCETAXRECEIPTToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ADDITIONALREPORTToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EInvoiceSystem As ToolStripMenuItem
    Friend WithEvents FORMBToolStripMenuItem As ToolStripMenuItem
End Class
