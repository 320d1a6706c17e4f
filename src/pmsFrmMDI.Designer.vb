Partial Class pmsFrmMDI
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(pmsFrmMDI))
        Me.MenuStrip = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GstDataValidation = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.GSTR1ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DataValidationForUpdateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTRReportsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WindowReportsToolStripvr1_7 = New System.Windows.Forms.ToolStripMenuItem()
        Me.InvoiceTypeWiseReportsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WindowReportsToolStripvr1_5 = New System.Windows.Forms.ToolStripMenuItem()
        Me.InvoiceTypeWiseReportsToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CrystalReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InvoiceTypeWiseReportsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMI_GenerateExcelForOfflineUtilityVr22 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMI_GenerateExcelForOfflineUtilityVr22Auto = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR1ArchiveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMI_GenerateExcelForOfflineUtilityVr21 = New System.Windows.Forms.ToolStripMenuItem()
        Me.Tsmi_GenerateExcelForOfflineUtilityVr20 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItemFast = New System.Windows.Forms.ToolStripMenuItem()
        Me.GenerateExcelForEWayBillToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR2ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR2ArchiveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTRDataPreparationToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AllToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.InvoicesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreditDebitNoteToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReverseTaxInputToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdvanceTaxReceiptToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTRReportsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.WindowReportsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.InvoiceTypeWiseReportsToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GenerateGSTR2OfflineUtilityToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR3ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR3ArchiveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR3BReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR3ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR3BExcelUtilityToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR3BExcelUtilityAutoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR4ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR4ArchiveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR4OfflineUtilityToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR4ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GRAPHDemoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GRAPHDemo2ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DashboardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR9ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GenerateExcelForOfflineUtilityToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EInvoiceSystem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FORMBToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EWAYBILLSYSTEM = New System.Windows.Forms.ToolStripMenuItem()
        Me.EWBPREPARATIONTOOLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CEWBPREPARATIONTOOLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MASTERPREPAToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OUTWardReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HSNSummaryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HSNBillCopyDateWiseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.INWardReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HSNSummaryToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.HSNBillCopyDateWiseToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TaxStructureListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HSNWiseTaxListWithTaxPlanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReverseChargeReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdvanceReceiptReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdjustedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UnAdjustedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ALLToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdvancePaymentReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdjustedToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.UnAdjustedToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ALLToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.INTERINTRASTATEINOUTReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTInputOutputReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WindowReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTLedgerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HSNBILLWISEToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ALLToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CREDITDEBITNOTEToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.REVERSETAXINPUTToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ADVANCETAXRECEIPTToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ADDITIONALREPORTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR1ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR2ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTR3ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GSTParametersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tssRegNo = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tspInterNet = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel5 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tssUser = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel6 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tspDatabase = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.MenuStrip.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.BackColor = System.Drawing.Color.White
        Me.MenuStrip.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.GSTReportToolStripMenuItem, Me.ToolStripMenuItem2, Me.ToolStripMenuItem6, Me.HelpMenu})
        Me.MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Size = New System.Drawing.Size(1028, 24)
        Me.MenuStrip.TabIndex = 5
        Me.MenuStrip.Text = "MenuStrip"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GstDataValidation, Me.ToolStripSeparator1, Me.GSTR1ToolStripMenuItem1, Me.GSTR2ToolStripMenuItem1, Me.GSTR3ToolStripMenuItem1, Me.GSTR4ToolStripMenuItem, Me.GSTR9ToolStripMenuItem, Me.EInvoiceSystem, Me.EWAYBILLSYSTEM, Me.ToolStripSeparator2, Me.ExitToolStripMenuItem})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(153, 20)
        Me.ToolStripMenuItem1.Text = "GST Departmental Form"
        Me.ToolStripMenuItem1.ToolTipText = "GST"
        '
        'GstDataValidation
        '
        Me.GstDataValidation.Name = "GstDataValidation"
        Me.GstDataValidation.Size = New System.Drawing.Size(220, 22)
        Me.GstDataValidation.Text = "Data Validation For Update"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(217, 6)
        '
        'GSTR1ToolStripMenuItem1
        '
        Me.GSTR1ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DataValidationForUpdateToolStripMenuItem, Me.GSTRReportsToolStripMenuItem})
        Me.GSTR1ToolStripMenuItem1.Name = "GSTR1ToolStripMenuItem1"
        Me.GSTR1ToolStripMenuItem1.Size = New System.Drawing.Size(220, 22)
        Me.GSTR1ToolStripMenuItem1.Text = "GSTR-1"
        '
        'DataValidationForUpdateToolStripMenuItem
        '
        Me.DataValidationForUpdateToolStripMenuItem.Name = "DataValidationForUpdateToolStripMenuItem"
        Me.DataValidationForUpdateToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.DataValidationForUpdateToolStripMenuItem.Text = "Data Validation For Update"
        '
        'GSTRReportsToolStripMenuItem
        '
        Me.GSTRReportsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMI_GenerateExcelForOfflineUtilityVr22Auto, Me.TSMI_GenerateExcelForOfflineUtilityVr22, Me.GSTR1ArchiveToolStripMenuItem})
        Me.GSTRReportsToolStripMenuItem.Name = "GSTRReportsToolStripMenuItem"
        Me.GSTRReportsToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.GSTRReportsToolStripMenuItem.Text = "GSTR - Reports"
        '
        'WindowReportsToolStripvr1_7
        '
        Me.WindowReportsToolStripvr1_7.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InvoiceTypeWiseReportsToolStripMenuItem})
        Me.WindowReportsToolStripvr1_7.Name = "WindowReportsToolStripvr1_7"
        Me.WindowReportsToolStripvr1_7.Size = New System.Drawing.Size(328, 22)
        Me.WindowReportsToolStripvr1_7.Text = "Window Reports_Vr1.7(Latest)"
        '
        'InvoiceTypeWiseReportsToolStripMenuItem
        '
        Me.InvoiceTypeWiseReportsToolStripMenuItem.Name = "InvoiceTypeWiseReportsToolStripMenuItem"
        Me.InvoiceTypeWiseReportsToolStripMenuItem.Size = New System.Drawing.Size(218, 22)
        Me.InvoiceTypeWiseReportsToolStripMenuItem.Text = "Invoice Type Wise Reports"
        '
        'WindowReportsToolStripvr1_5
        '
        Me.WindowReportsToolStripvr1_5.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InvoiceTypeWiseReportsToolStripMenuItem3})
        Me.WindowReportsToolStripvr1_5.Name = "WindowReportsToolStripvr1_5"
        Me.WindowReportsToolStripvr1_5.Size = New System.Drawing.Size(328, 22)
        Me.WindowReportsToolStripvr1_5.Text = "Window Reports_Vr1.5"
        '
        'InvoiceTypeWiseReportsToolStripMenuItem3
        '
        Me.InvoiceTypeWiseReportsToolStripMenuItem3.Name = "InvoiceTypeWiseReportsToolStripMenuItem3"
        Me.InvoiceTypeWiseReportsToolStripMenuItem3.Size = New System.Drawing.Size(218, 22)
        Me.InvoiceTypeWiseReportsToolStripMenuItem3.Text = "Invoice Type Wise Reports"
        '
        'CrystalReportToolStripMenuItem
        '
        Me.CrystalReportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InvoiceTypeWiseReportsToolStripMenuItem1})
        Me.CrystalReportToolStripMenuItem.Name = "CrystalReportToolStripMenuItem"
        Me.CrystalReportToolStripMenuItem.Size = New System.Drawing.Size(328, 22)
        Me.CrystalReportToolStripMenuItem.Text = "Crystal Report"
        '
        'InvoiceTypeWiseReportsToolStripMenuItem1
        '
        Me.InvoiceTypeWiseReportsToolStripMenuItem1.Name = "InvoiceTypeWiseReportsToolStripMenuItem1"
        Me.InvoiceTypeWiseReportsToolStripMenuItem1.Size = New System.Drawing.Size(218, 22)
        Me.InvoiceTypeWiseReportsToolStripMenuItem1.Text = "Invoice Type Wise Reports"
        '
        'TSMI_GenerateExcelForOfflineUtilityVr22
        '
        Me.TSMI_GenerateExcelForOfflineUtilityVr22.Name = "TSMI_GenerateExcelForOfflineUtilityVr22"
        Me.TSMI_GenerateExcelForOfflineUtilityVr22.Size = New System.Drawing.Size(328, 22)
        Me.TSMI_GenerateExcelForOfflineUtilityVr22.Text = "Generate Excel For Offline Utility_Vr2.2 (Old)"
        '
        'TSMI_GenerateExcelForOfflineUtilityVr22Auto
        '
        Me.TSMI_GenerateExcelForOfflineUtilityVr22Auto.Name = "TSMI_GenerateExcelForOfflineUtilityVr22Auto"
        Me.TSMI_GenerateExcelForOfflineUtilityVr22Auto.Size = New System.Drawing.Size(328, 22)
        Me.TSMI_GenerateExcelForOfflineUtilityVr22Auto.Text = "GSTR-1 Excel For Offline Utility 2.2 (Auto)"
        '
        'GSTR1ArchiveToolStripMenuItem
        '
        Me.GSTR1ArchiveToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.WindowReportsToolStripvr1_7, Me.WindowReportsToolStripvr1_5, Me.CrystalReportToolStripMenuItem, Me.TSMI_GenerateExcelForOfflineUtilityVr21, Me.Tsmi_GenerateExcelForOfflineUtilityVr20, Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItem, Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItemFast, Me.GenerateExcelForEWayBillToolStripMenuItem})
        Me.GSTR1ArchiveToolStripMenuItem.Name = "GSTR1ArchiveToolStripMenuItem"
        Me.GSTR1ArchiveToolStripMenuItem.Size = New System.Drawing.Size(328, 22)
        Me.GSTR1ArchiveToolStripMenuItem.Text = "Archive"
        '
        'TSMI_GenerateExcelForOfflineUtilityVr21
        '
        Me.TSMI_GenerateExcelForOfflineUtilityVr21.Name = "TSMI_GenerateExcelForOfflineUtilityVr21"
        Me.TSMI_GenerateExcelForOfflineUtilityVr21.Size = New System.Drawing.Size(283, 22)
        Me.TSMI_GenerateExcelForOfflineUtilityVr21.Text = "Generate Excel For Offline Utility_Vr2.1"
        '
        'Tsmi_GenerateExcelForOfflineUtilityVr20
        '
        Me.Tsmi_GenerateExcelForOfflineUtilityVr20.Name = "Tsmi_GenerateExcelForOfflineUtilityVr20"
        Me.Tsmi_GenerateExcelForOfflineUtilityVr20.Size = New System.Drawing.Size(283, 22)
        Me.Tsmi_GenerateExcelForOfflineUtilityVr20.Text = "Generate  Excel For Offline Utility_Vr2.0"
        '
        'GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItem
        '
        Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItem.Name = "GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItem"
        Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItem.Size = New System.Drawing.Size(328, 22)
        Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItem.Text = "Generate  Excel For Offline Utility_Vr1.9(Latest)"
        '
        'GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItemFast
        '
        Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItemFast.Name = "GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItemFast"
        Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItemFast.Size = New System.Drawing.Size(328, 22)
        Me.GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItemFast.Text = "Generate  Excel For Offline Utility_Vr1.9(Fast)"
        '
        'GenerateExcelForEWayBillToolStripMenuItem
        '
        Me.GenerateExcelForEWayBillToolStripMenuItem.Name = "GenerateExcelForEWayBillToolStripMenuItem"
        Me.GenerateExcelForEWayBillToolStripMenuItem.Size = New System.Drawing.Size(328, 22)
        Me.GenerateExcelForEWayBillToolStripMenuItem.Text = "Generate Excel For eWayBill"
        '
        'GSTR2ToolStripMenuItem1
        '
        Me.GSTR2ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GenerateGSTR2OfflineUtilityToolStripMenuItem, Me.GSTR2ArchiveToolStripMenuItem})
        Me.GSTR2ToolStripMenuItem1.Name = "GSTR2ToolStripMenuItem1"
        Me.GSTR2ToolStripMenuItem1.Size = New System.Drawing.Size(220, 22)
        Me.GSTR2ToolStripMenuItem1.Text = "GSTR-2"
        '
        'GSTR2ArchiveToolStripMenuItem
        '
        Me.GSTR2ArchiveToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GSTRDataPreparationToolStripMenuItem1, Me.GSTRReportsToolStripMenuItem1})
        Me.GSTR2ArchiveToolStripMenuItem.Name = "GSTR2ArchiveToolStripMenuItem"
        Me.GSTR2ArchiveToolStripMenuItem.Size = New System.Drawing.Size(238, 22)
        Me.GSTR2ArchiveToolStripMenuItem.Text = "Archive"
        '
        'GSTRDataPreparationToolStripMenuItem1
        '
        Me.GSTRDataPreparationToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AllToolStripMenuItem1, Me.InvoicesToolStripMenuItem1, Me.CreditDebitNoteToolStripMenuItem1, Me.ReverseTaxInputToolStripMenuItem1, Me.AdvanceTaxReceiptToolStripMenuItem1})
        Me.GSTRDataPreparationToolStripMenuItem1.Name = "GSTRDataPreparationToolStripMenuItem1"
        Me.GSTRDataPreparationToolStripMenuItem1.Size = New System.Drawing.Size(199, 22)
        Me.GSTRDataPreparationToolStripMenuItem1.Text = "GSTR (Data Preparation)"
        '
        'AllToolStripMenuItem1
        '
        Me.AllToolStripMenuItem1.Name = "AllToolStripMenuItem1"
        Me.AllToolStripMenuItem1.Size = New System.Drawing.Size(186, 22)
        Me.AllToolStripMenuItem1.Tag = "ALL"
        Me.AllToolStripMenuItem1.Text = "All"
        '
        'InvoicesToolStripMenuItem1
        '
        Me.InvoicesToolStripMenuItem1.Name = "InvoicesToolStripMenuItem1"
        Me.InvoicesToolStripMenuItem1.Size = New System.Drawing.Size(186, 22)
        Me.InvoicesToolStripMenuItem1.Tag = "INVOICES"
        Me.InvoicesToolStripMenuItem1.Text = "Invoices"
        '
        'CreditDebitNoteToolStripMenuItem1
        '
        Me.CreditDebitNoteToolStripMenuItem1.Name = "CreditDebitNoteToolStripMenuItem1"
        Me.CreditDebitNoteToolStripMenuItem1.Size = New System.Drawing.Size(186, 22)
        Me.CreditDebitNoteToolStripMenuItem1.Tag = "DEBITCREDIT"
        Me.CreditDebitNoteToolStripMenuItem1.Text = "Credit / Debit Note"
        '
        'ReverseTaxInputToolStripMenuItem1
        '
        Me.ReverseTaxInputToolStripMenuItem1.Name = "ReverseTaxInputToolStripMenuItem1"
        Me.ReverseTaxInputToolStripMenuItem1.Size = New System.Drawing.Size(186, 22)
        Me.ReverseTaxInputToolStripMenuItem1.Tag = "RTI"
        Me.ReverseTaxInputToolStripMenuItem1.Text = "Reverse Tax Input"
        '
        'AdvanceTaxReceiptToolStripMenuItem1
        '
        Me.AdvanceTaxReceiptToolStripMenuItem1.Name = "AdvanceTaxReceiptToolStripMenuItem1"
        Me.AdvanceTaxReceiptToolStripMenuItem1.Size = New System.Drawing.Size(186, 22)
        Me.AdvanceTaxReceiptToolStripMenuItem1.Tag = "AT"
        Me.AdvanceTaxReceiptToolStripMenuItem1.Text = "Advance Tax Receipt"
        '
        'GSTRReportsToolStripMenuItem1
        '
        Me.GSTRReportsToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.WindowReportsToolStripMenuItem1})
        Me.GSTRReportsToolStripMenuItem1.Name = "GSTRReportsToolStripMenuItem1"
        Me.GSTRReportsToolStripMenuItem1.Size = New System.Drawing.Size(199, 22)
        Me.GSTRReportsToolStripMenuItem1.Text = "GSTR - Reports"
        '
        'WindowReportsToolStripMenuItem1
        '
        Me.WindowReportsToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InvoiceTypeWiseReportsToolStripMenuItem2})
        Me.WindowReportsToolStripMenuItem1.Name = "WindowReportsToolStripMenuItem1"
        Me.WindowReportsToolStripMenuItem1.Size = New System.Drawing.Size(165, 22)
        Me.WindowReportsToolStripMenuItem1.Text = "Window Reports"
        '
        'InvoiceTypeWiseReportsToolStripMenuItem2
        '
        Me.InvoiceTypeWiseReportsToolStripMenuItem2.Name = "InvoiceTypeWiseReportsToolStripMenuItem2"
        Me.InvoiceTypeWiseReportsToolStripMenuItem2.Size = New System.Drawing.Size(218, 22)
        Me.InvoiceTypeWiseReportsToolStripMenuItem2.Text = "Invoice Type Wise Reports"
        '
        'GenerateGSTR2OfflineUtilityToolStripMenuItem
        '
        Me.GenerateGSTR2OfflineUtilityToolStripMenuItem.Name = "GenerateGSTR2OfflineUtilityToolStripMenuItem"
        Me.GenerateGSTR2OfflineUtilityToolStripMenuItem.Size = New System.Drawing.Size(238, 22)
        Me.GenerateGSTR2OfflineUtilityToolStripMenuItem.Text = "Generate GSTR2 Offline Utility"
        '
        'GSTR3ToolStripMenuItem1
        '
        Me.GSTR3ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GSTR3BExcelUtilityAutoToolStripMenuItem, Me.GSTR3BExcelUtilityToolStripMenuItem, Me.GSTR3BReportToolStripMenuItem, Me.GSTR3ArchiveToolStripMenuItem})
        Me.GSTR3ToolStripMenuItem1.Name = "GSTR3ToolStripMenuItem1"
        Me.GSTR3ToolStripMenuItem1.Size = New System.Drawing.Size(220, 22)
        Me.GSTR3ToolStripMenuItem1.Text = "GSTR-3"
        '
        'GSTR3ArchiveToolStripMenuItem
        '
        Me.GSTR3ArchiveToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GSTR3ToolStripMenuItem2})
        Me.GSTR3ArchiveToolStripMenuItem.Name = "GSTR3ArchiveToolStripMenuItem"
        Me.GSTR3ArchiveToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.GSTR3ArchiveToolStripMenuItem.Text = "Archive"
        '
        'GSTR3BReportToolStripMenuItem
        '
        Me.GSTR3BReportToolStripMenuItem.Name = "GSTR3BReportToolStripMenuItem"
        Me.GSTR3BReportToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.GSTR3BReportToolStripMenuItem.Text = "GSTR-3B Report (Crystal)"
        '
        'GSTR3ToolStripMenuItem2
        '
        Me.GSTR3ToolStripMenuItem2.Name = "GSTR3ToolStripMenuItem2"
        Me.GSTR3ToolStripMenuItem2.Size = New System.Drawing.Size(215, 22)
        Me.GSTR3ToolStripMenuItem2.Text = "GSTR3"
        '
        'GSTR3BExcelUtilityToolStripMenuItem
        '
        Me.GSTR3BExcelUtilityToolStripMenuItem.Name = "GSTR3BExcelUtilityToolStripMenuItem"
        Me.GSTR3BExcelUtilityToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.GSTR3BExcelUtilityToolStripMenuItem.Text = "GSTR3B Excel Utility"
        '
        'GSTR3BExcelUtilityAutoToolStripMenuItem
        '
        Me.GSTR3BExcelUtilityAutoToolStripMenuItem.Name = "GSTR3BExcelUtilityAutoToolStripMenuItem"
        Me.GSTR3BExcelUtilityAutoToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.GSTR3BExcelUtilityAutoToolStripMenuItem.Text = "GST-3B Excel Utility (Auto)"
        '
        'GSTR4ToolStripMenuItem
        '
        Me.GSTR4ToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GSTR4OfflineUtilityToolStripMenuItem, Me.GSTR4ArchiveToolStripMenuItem})
        Me.GSTR4ToolStripMenuItem.Name = "GSTR4ToolStripMenuItem"
        Me.GSTR4ToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.GSTR4ToolStripMenuItem.Text = "GSTR-4"
        '
        'GSTR4ArchiveToolStripMenuItem
        '
        Me.GSTR4ArchiveToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GSTR4ToolStripMenuItem1, Me.GRAPHDemoToolStripMenuItem, Me.GRAPHDemo2ToolStripMenuItem, Me.DashboardToolStripMenuItem})
        Me.GSTR4ArchiveToolStripMenuItem.Name = "GSTR4ArchiveToolStripMenuItem"
        Me.GSTR4ArchiveToolStripMenuItem.Size = New System.Drawing.Size(184, 22)
        Me.GSTR4ArchiveToolStripMenuItem.Text = "Archive"
        '
        'GSTR4OfflineUtilityToolStripMenuItem
        '
        Me.GSTR4OfflineUtilityToolStripMenuItem.Name = "GSTR4OfflineUtilityToolStripMenuItem"
        Me.GSTR4OfflineUtilityToolStripMenuItem.Size = New System.Drawing.Size(184, 22)
        Me.GSTR4OfflineUtilityToolStripMenuItem.Text = "GSTR4 Offline Utility"
        '
        'GSTR4ToolStripMenuItem1
        '
        Me.GSTR4ToolStripMenuItem1.Name = "GSTR4ToolStripMenuItem1"
        Me.GSTR4ToolStripMenuItem1.Size = New System.Drawing.Size(153, 22)
        Me.GSTR4ToolStripMenuItem1.Text = "GSTR-4"
        '
        'GRAPHDemoToolStripMenuItem
        '
        Me.GRAPHDemoToolStripMenuItem.Name = "GRAPHDemoToolStripMenuItem"
        Me.GRAPHDemoToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.GRAPHDemoToolStripMenuItem.Text = "GRAPH Demo  "
        '
        'GRAPHDemo2ToolStripMenuItem
        '
        Me.GRAPHDemo2ToolStripMenuItem.Name = "GRAPHDemo2ToolStripMenuItem"
        Me.GRAPHDemo2ToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.GRAPHDemo2ToolStripMenuItem.Text = "GRAPH Demo 2"
        '
        'DashboardToolStripMenuItem
        '
        Me.DashboardToolStripMenuItem.Name = "DashboardToolStripMenuItem"
        Me.DashboardToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.DashboardToolStripMenuItem.Text = "Dashboard"
        '
        'GSTR9ToolStripMenuItem
        '
        Me.GSTR9ToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GenerateExcelForOfflineUtilityToolStripMenuItem1})
        Me.GSTR9ToolStripMenuItem.Name = "GSTR9ToolStripMenuItem"
        Me.GSTR9ToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.GSTR9ToolStripMenuItem.Text = "GSTR-9"
        '
        'GenerateExcelForOfflineUtilityToolStripMenuItem1
        '
        Me.GenerateExcelForOfflineUtilityToolStripMenuItem1.Name = "GenerateExcelForOfflineUtilityToolStripMenuItem1"
        Me.GenerateExcelForOfflineUtilityToolStripMenuItem1.Size = New System.Drawing.Size(248, 22)
        Me.GenerateExcelForOfflineUtilityToolStripMenuItem1.Text = "Generate Excel For Offline Utility"
        '
        'EInvoiceSystem
        '
        Me.EInvoiceSystem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FORMBToolStripMenuItem})
        Me.EInvoiceSystem.Name = "EInvoiceSystem"
        Me.EInvoiceSystem.Size = New System.Drawing.Size(220, 22)
        Me.EInvoiceSystem.Text = "E-INVOICE SYSTEM"
        '
        'FORMBToolStripMenuItem
        '
        Me.FORMBToolStripMenuItem.Name = "FORMBToolStripMenuItem"
        Me.FORMBToolStripMenuItem.Size = New System.Drawing.Size(119, 22)
        Me.FORMBToolStripMenuItem.Text = "FORM B"
        '
        'EWAYBILLSYSTEM
        '
        Me.EWAYBILLSYSTEM.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EWBPREPARATIONTOOLToolStripMenuItem, Me.CEWBPREPARATIONTOOLToolStripMenuItem, Me.MASTERPREPAToolStripMenuItem})
        Me.EWAYBILLSYSTEM.Name = "EWAYBILLSYSTEM"
        Me.EWAYBILLSYSTEM.Size = New System.Drawing.Size(220, 22)
        Me.EWAYBILLSYSTEM.Text = "E-WAY BILL SYSTEM"
        '
        'EWBPREPARATIONTOOLToolStripMenuItem
        '
        Me.EWBPREPARATIONTOOLToolStripMenuItem.Name = "EWBPREPARATIONTOOLToolStripMenuItem"
        Me.EWBPREPARATIONTOOLToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.EWBPREPARATIONTOOLToolStripMenuItem.Text = "EWB_PREPARATION_TOOL"
        '
        'CEWBPREPARATIONTOOLToolStripMenuItem
        '
        Me.CEWBPREPARATIONTOOLToolStripMenuItem.Name = "CEWBPREPARATIONTOOLToolStripMenuItem"
        Me.CEWBPREPARATIONTOOLToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.CEWBPREPARATIONTOOLToolStripMenuItem.Text = "CEWB_PREPARATION_TOOL"
        '
        'MASTERPREPAToolStripMenuItem
        '
        Me.MASTERPREPAToolStripMenuItem.Name = "MASTERPREPAToolStripMenuItem"
        Me.MASTERPREPAToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.MASTERPREPAToolStripMenuItem.Text = "MASTER PREPARATION TOOL"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(217, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'GSTReportToolStripMenuItem
        '
        Me.GSTReportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OUTWardReportToolStripMenuItem, Me.INWardReportToolStripMenuItem, Me.TaxStructureListToolStripMenuItem, Me.HSNWiseTaxListWithTaxPlanToolStripMenuItem, Me.ReverseChargeReportToolStripMenuItem, Me.AdvanceReceiptReportToolStripMenuItem, Me.AdvancePaymentReportToolStripMenuItem, Me.INTERINTRASTATEINOUTReportToolStripMenuItem, Me.GSTInputOutputReportToolStripMenuItem, Me.WindowReportToolStripMenuItem, Me.HSNBILLWISEToolStripMenuItem1, Me.ALLToolStripMenuItem4, Me.CREDITDEBITNOTEToolStripMenuItem2, Me.REVERSETAXINPUTToolStripMenuItem2, Me.ADVANCETAXRECEIPTToolStripMenuItem2, Me.ADDITIONALREPORTToolStripMenuItem})
        Me.GSTReportToolStripMenuItem.Name = "GSTReportToolStripMenuItem"
        Me.GSTReportToolStripMenuItem.Size = New System.Drawing.Size(86, 20)
        Me.GSTReportToolStripMenuItem.Text = "GST  Report"
        '
        'OUTWardReportToolStripMenuItem
        '
        Me.OUTWardReportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HSNSummaryToolStripMenuItem, Me.HSNBillCopyDateWiseToolStripMenuItem})
        Me.OUTWardReportToolStripMenuItem.Name = "OUTWardReportToolStripMenuItem"
        Me.OUTWardReportToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.OUTWardReportToolStripMenuItem.Text = "OUT-Ward Report"
        '
        'HSNSummaryToolStripMenuItem
        '
        Me.HSNSummaryToolStripMenuItem.Name = "HSNSummaryToolStripMenuItem"
        Me.HSNSummaryToolStripMenuItem.Size = New System.Drawing.Size(211, 22)
        Me.HSNSummaryToolStripMenuItem.Text = "HSN Summary"
        '
        'HSNBillCopyDateWiseToolStripMenuItem
        '
        Me.HSNBillCopyDateWiseToolStripMenuItem.Name = "HSNBillCopyDateWiseToolStripMenuItem"
        Me.HSNBillCopyDateWiseToolStripMenuItem.Size = New System.Drawing.Size(211, 22)
        Me.HSNBillCopyDateWiseToolStripMenuItem.Text = "HSN Bill Copy Date Wise"
        '
        'INWardReportToolStripMenuItem
        '
        Me.INWardReportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HSNSummaryToolStripMenuItem1, Me.HSNBillCopyDateWiseToolStripMenuItem1})
        Me.INWardReportToolStripMenuItem.Name = "INWardReportToolStripMenuItem"
        Me.INWardReportToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.INWardReportToolStripMenuItem.Text = "IN-Ward Report"
        '
        'HSNSummaryToolStripMenuItem1
        '
        Me.HSNSummaryToolStripMenuItem1.Name = "HSNSummaryToolStripMenuItem1"
        Me.HSNSummaryToolStripMenuItem1.Size = New System.Drawing.Size(211, 22)
        Me.HSNSummaryToolStripMenuItem1.Text = "HSN Summary"
        '
        'HSNBillCopyDateWiseToolStripMenuItem1
        '
        Me.HSNBillCopyDateWiseToolStripMenuItem1.Name = "HSNBillCopyDateWiseToolStripMenuItem1"
        Me.HSNBillCopyDateWiseToolStripMenuItem1.Size = New System.Drawing.Size(211, 22)
        Me.HSNBillCopyDateWiseToolStripMenuItem1.Text = "HSN Bill Copy Date Wise"
        '
        'TaxStructureListToolStripMenuItem
        '
        Me.TaxStructureListToolStripMenuItem.Name = "TaxStructureListToolStripMenuItem"
        Me.TaxStructureListToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.TaxStructureListToolStripMenuItem.Text = "Tax Structure List"
        '
        'HSNWiseTaxListWithTaxPlanToolStripMenuItem
        '
        Me.HSNWiseTaxListWithTaxPlanToolStripMenuItem.Name = "HSNWiseTaxListWithTaxPlanToolStripMenuItem"
        Me.HSNWiseTaxListWithTaxPlanToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.HSNWiseTaxListWithTaxPlanToolStripMenuItem.Text = "HSN Wise Tax List With Tax Plan"
        '
        'ReverseChargeReportToolStripMenuItem
        '
        Me.ReverseChargeReportToolStripMenuItem.Name = "ReverseChargeReportToolStripMenuItem"
        Me.ReverseChargeReportToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.ReverseChargeReportToolStripMenuItem.Text = "Reverse Charge Report"
        '
        'AdvanceReceiptReportToolStripMenuItem
        '
        Me.AdvanceReceiptReportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AdjustedToolStripMenuItem, Me.UnAdjustedToolStripMenuItem, Me.ALLToolStripMenuItem2})
        Me.AdvanceReceiptReportToolStripMenuItem.Name = "AdvanceReceiptReportToolStripMenuItem"
        Me.AdvanceReceiptReportToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.AdvanceReceiptReportToolStripMenuItem.Text = "Advance Receipt Report"
        '
        'AdjustedToolStripMenuItem
        '
        Me.AdjustedToolStripMenuItem.Name = "AdjustedToolStripMenuItem"
        Me.AdjustedToolStripMenuItem.Size = New System.Drawing.Size(140, 22)
        Me.AdjustedToolStripMenuItem.Text = "Adjusted"
        '
        'UnAdjustedToolStripMenuItem
        '
        Me.UnAdjustedToolStripMenuItem.Name = "UnAdjustedToolStripMenuItem"
        Me.UnAdjustedToolStripMenuItem.Size = New System.Drawing.Size(140, 22)
        Me.UnAdjustedToolStripMenuItem.Text = "Un Adjusted"
        '
        'ALLToolStripMenuItem2
        '
        Me.ALLToolStripMenuItem2.Name = "ALLToolStripMenuItem2"
        Me.ALLToolStripMenuItem2.Size = New System.Drawing.Size(140, 22)
        Me.ALLToolStripMenuItem2.Text = "ALL"
        '
        'AdvancePaymentReportToolStripMenuItem
        '
        Me.AdvancePaymentReportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AdjustedToolStripMenuItem1, Me.UnAdjustedToolStripMenuItem1, Me.ALLToolStripMenuItem3})
        Me.AdvancePaymentReportToolStripMenuItem.Name = "AdvancePaymentReportToolStripMenuItem"
        Me.AdvancePaymentReportToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.AdvancePaymentReportToolStripMenuItem.Text = "Advance Payment Report"
        '
        'AdjustedToolStripMenuItem1
        '
        Me.AdjustedToolStripMenuItem1.Name = "AdjustedToolStripMenuItem1"
        Me.AdjustedToolStripMenuItem1.Size = New System.Drawing.Size(140, 22)
        Me.AdjustedToolStripMenuItem1.Text = "Adjusted"
        '
        'UnAdjustedToolStripMenuItem1
        '
        Me.UnAdjustedToolStripMenuItem1.Name = "UnAdjustedToolStripMenuItem1"
        Me.UnAdjustedToolStripMenuItem1.Size = New System.Drawing.Size(140, 22)
        Me.UnAdjustedToolStripMenuItem1.Text = "Un Adjusted"
        '
        'ALLToolStripMenuItem3
        '
        Me.ALLToolStripMenuItem3.Name = "ALLToolStripMenuItem3"
        Me.ALLToolStripMenuItem3.Size = New System.Drawing.Size(140, 22)
        Me.ALLToolStripMenuItem3.Text = "ALL"
        '
        'INTERINTRASTATEINOUTReportToolStripMenuItem
        '
        Me.INTERINTRASTATEINOUTReportToolStripMenuItem.Name = "INTERINTRASTATEINOUTReportToolStripMenuItem"
        Me.INTERINTRASTATEINOUTReportToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.INTERINTRASTATEINOUTReportToolStripMenuItem.Text = "Inter / Intra State IN/Out Report"
        '
        'GSTInputOutputReportToolStripMenuItem
        '
        Me.GSTInputOutputReportToolStripMenuItem.Name = "GSTInputOutputReportToolStripMenuItem"
        Me.GSTInputOutputReportToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.GSTInputOutputReportToolStripMenuItem.Text = "GST Input Output Report"
        '
        'WindowReportToolStripMenuItem
        '
        Me.WindowReportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GSTLedgerToolStripMenuItem, Me.ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem})
        Me.WindowReportToolStripMenuItem.Name = "WindowReportToolStripMenuItem"
        Me.WindowReportToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.WindowReportToolStripMenuItem.Text = "GST Ledger (Windows Report)"
        '
        'GSTLedgerToolStripMenuItem
        '
        Me.GSTLedgerToolStripMenuItem.Name = "GSTLedgerToolStripMenuItem"
        Me.GSTLedgerToolStripMenuItem.Size = New System.Drawing.Size(328, 22)
        Me.GSTLedgerToolStripMenuItem.Text = "Electronic Cash Ledger"
        '
        'ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem
        '
        Me.ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem.Name = "ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem"
        Me.ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem.Size = New System.Drawing.Size(328, 22)
        Me.ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem.Text = "Electronic Credit Ledger Of Registered Person"
        '
        'HSNBILLWISEToolStripMenuItem1
        '
        Me.HSNBILLWISEToolStripMenuItem1.Name = "HSNBILLWISEToolStripMenuItem1"
        Me.HSNBILLWISEToolStripMenuItem1.Size = New System.Drawing.Size(251, 22)
        Me.HSNBILLWISEToolStripMenuItem1.Text = "HSN Bill Wise"
        '
        'ALLToolStripMenuItem4
        '
        Me.ALLToolStripMenuItem4.Name = "ALLToolStripMenuItem4"
        Me.ALLToolStripMenuItem4.Size = New System.Drawing.Size(251, 22)
        Me.ALLToolStripMenuItem4.Text = "All"
        '
        'CREDITDEBITNOTEToolStripMenuItem2
        '
        Me.CREDITDEBITNOTEToolStripMenuItem2.Name = "CREDITDEBITNOTEToolStripMenuItem2"
        Me.CREDITDEBITNOTEToolStripMenuItem2.Size = New System.Drawing.Size(251, 22)
        Me.CREDITDEBITNOTEToolStripMenuItem2.Text = "Credit / Debit Note"
        '
        'REVERSETAXINPUTToolStripMenuItem2
        '
        Me.REVERSETAXINPUTToolStripMenuItem2.Name = "REVERSETAXINPUTToolStripMenuItem2"
        Me.REVERSETAXINPUTToolStripMenuItem2.Size = New System.Drawing.Size(251, 22)
        Me.REVERSETAXINPUTToolStripMenuItem2.Text = "Reverse Tax Input"
        '
        'ADVANCETAXRECEIPTToolStripMenuItem2
        '
        Me.ADVANCETAXRECEIPTToolStripMenuItem2.Name = "ADVANCETAXRECEIPTToolStripMenuItem2"
        Me.ADVANCETAXRECEIPTToolStripMenuItem2.Size = New System.Drawing.Size(251, 22)
        Me.ADVANCETAXRECEIPTToolStripMenuItem2.Text = "Advance Tax Receipt"
        '
        'ADDITIONALREPORTToolStripMenuItem
        '
        Me.ADDITIONALREPORTToolStripMenuItem.Name = "ADDITIONALREPORTToolStripMenuItem"
        Me.ADDITIONALREPORTToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.ADDITIONALREPORTToolStripMenuItem.Text = "Additional Report"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GSTR1ToolStripMenuItem, Me.GSTR2ToolStripMenuItem, Me.GSTR3ToolStripMenuItem})
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(100, 20)
        Me.ToolStripMenuItem2.Text = "GST Reporting"
        Me.ToolStripMenuItem2.Visible = False
        '
        'GSTR1ToolStripMenuItem
        '
        Me.GSTR1ToolStripMenuItem.Name = "GSTR1ToolStripMenuItem"
        Me.GSTR1ToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.GSTR1ToolStripMenuItem.Text = "Stock Closing/Opening/Migration Information "
        '
        'GSTR2ToolStripMenuItem
        '
        Me.GSTR2ToolStripMenuItem.Name = "GSTR2ToolStripMenuItem"
        Me.GSTR2ToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.GSTR2ToolStripMenuItem.Text = "GST Input / Output Register"
        '
        'GSTR3ToolStripMenuItem
        '
        Me.GSTR3ToolStripMenuItem.Name = "GSTR3ToolStripMenuItem"
        Me.GSTR3ToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.GSTR3ToolStripMenuItem.Text = "ITC (Input Tax Credit) Report "
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GSTParametersToolStripMenuItem})
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(64, 20)
        Me.ToolStripMenuItem6.Text = "Settings"
        '
        'GSTParametersToolStripMenuItem
        '
        Me.GSTParametersToolStripMenuItem.BackColor = System.Drawing.Color.White
        Me.GSTParametersToolStripMenuItem.Name = "GSTParametersToolStripMenuItem"
        Me.GSTParametersToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.GSTParametersToolStripMenuItem.Text = "GST Parameters"
        '
        'HelpMenu
        '
        Me.HelpMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem})
        Me.HelpMenu.Name = "HelpMenu"
        Me.HelpMenu.Size = New System.Drawing.Size(45, 20)
        Me.HelpMenu.Text = "&Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
        Me.AboutToolStripMenuItem.Text = "&About ..."
        '
        'StatusStrip
        '
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel, Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2, Me.ToolStripStatusLabel3, Me.tssRegNo, Me.ToolStripStatusLabel4, Me.tspInterNet, Me.ToolStripStatusLabel5, Me.tssUser, Me.ToolStripStatusLabel6, Me.tspDatabase})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 438)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.ShowItemToolTips = True
        Me.StatusStrip.Size = New System.Drawing.Size(1028, 22)
        Me.StatusStrip.TabIndex = 7
        Me.StatusStrip.Text = "StatusStrip"
        '
        'ToolStripStatusLabel
        '
        Me.ToolStripStatusLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripStatusLabel.Image = My.Resources.Resources.icon_logo_1
        Me.ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Size = New System.Drawing.Size(231, 17)
        Me.ToolStripStatusLabel.Text = "Brilelio Software Technology Pvt Ltd"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel1.Text = "|"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(94, 17)
        Me.ToolStripStatusLabel2.Text = "PMS GST Service"
        '
        'ToolStripStatusLabel3
        '
        Me.ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel3.Text = "|"
        '
        'tssRegNo
        '
        Me.tssRegNo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tssRegNo.ForeColor = System.Drawing.Color.Blue
        Me.tssRegNo.Name = "tssRegNo"
        Me.tssRegNo.Size = New System.Drawing.Size(94, 17)
        Me.tssRegNo.Text = "Registration No"
        '
        'ToolStripStatusLabel4
        '
        Me.ToolStripStatusLabel4.Name = "ToolStripStatusLabel4"
        Me.ToolStripStatusLabel4.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel4.Text = "|"
        '
        'tspInterNet
        '
        Me.tspInterNet.ForeColor = System.Drawing.Color.Red
        Me.tspInterNet.Image = My.Resources.Resources.inet
        Me.tspInterNet.Name = "tspInterNet"
        Me.tspInterNet.Size = New System.Drawing.Size(138, 17)
        Me.tspInterNet.Text = "Internet disconnected"
        Me.tspInterNet.ToolTipText = "Internet is required to Send GST document on GST Server."
        '
        'ToolStripStatusLabel5
        '
        Me.ToolStripStatusLabel5.Name = "ToolStripStatusLabel5"
        Me.ToolStripStatusLabel5.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel5.Text = "|"
        '
        'tssUser
        '
        Me.tssUser.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.tssUser.Name = "tssUser"
        Me.tssUser.Size = New System.Drawing.Size(36, 17)
        Me.tssUser.Text = "User:"
        '
        'ToolStripStatusLabel6
        '
        Me.ToolStripStatusLabel6.Name = "ToolStripStatusLabel6"
        Me.ToolStripStatusLabel6.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel6.Text = "|"
        '
        'tspDatabase
        '
        Me.tspDatabase.Name = "tspDatabase"
        Me.tspDatabase.Size = New System.Drawing.Size(55, 17)
        Me.tspDatabase.Text = "Database"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(354, 205)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(367, 20)
        Me.TextBox1.TabIndex = 11
        Me.TextBox1.Visible = False
        '
        'pmsFrmMDI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = My.Resources.Resources.pms_logo3
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(1028, 460)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.MenuStrip)
        Me.Controls.Add(Me.StatusStrip)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip
        Me.Name = "pmsFrmMDI"
        Me.RightToLeftLayout = True
        Me.Text = "PMS GST Service"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
