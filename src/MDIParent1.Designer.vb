<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MDIParent1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip = New System.Windows.Forms.MenuStrip()
        Me.SaleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaleEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Sale1EntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToutEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PurchaseEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TinEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PurchaseChallanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaleChallanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.QuotationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReplaceInToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReplaceOutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaleOrderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SampleDistributionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DebitEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PurchaseOrderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PuchaseRcmToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MoneyRecieptToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.JournalEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MjournalEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VoucherEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VourcherRcmToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OtherEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BreakageEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShortageEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SurplusEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HoldToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReleaseEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GodownTransferToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip = New System.Windows.Forms.ToolStrip()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuStrip.SuspendLayout()
        Me.ToolStrip.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SaleToolStripMenuItem, Me.OtherEntryToolStripMenuItem})
        Me.MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Size = New System.Drawing.Size(632, 24)
        Me.MenuStrip.TabIndex = 5
        Me.MenuStrip.Text = "MenuStrip"
        '
        'SaleToolStripMenuItem
        '
        Me.SaleToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SaleEntryToolStripMenuItem, Me.Sale1EntryToolStripMenuItem, Me.ToutEntryToolStripMenuItem, Me.PurchaseEntryToolStripMenuItem, Me.TinEntryToolStripMenuItem, Me.PurchaseChallanToolStripMenuItem, Me.SaleChallanToolStripMenuItem, Me.QuotationToolStripMenuItem, Me.ReplaceInToolStripMenuItem, Me.ReplaceOutToolStripMenuItem, Me.SaleOrderToolStripMenuItem, Me.SampleDistributionToolStripMenuItem, Me.DebitEntryToolStripMenuItem, Me.PurchaseOrderToolStripMenuItem, Me.PuchaseRcmToolStripMenuItem, Me.MoneyRecieptToolStripMenuItem, Me.JournalEntryToolStripMenuItem, Me.MjournalEntryToolStripMenuItem, Me.VoucherEntryToolStripMenuItem, Me.VourcherRcmToolStripMenuItem})
        Me.SaleToolStripMenuItem.Name = "SaleToolStripMenuItem"
        Me.SaleToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.SaleToolStripMenuItem.Text = "Sale"
        '
        'SaleEntryToolStripMenuItem
        '
        Me.SaleEntryToolStripMenuItem.Name = "SaleEntryToolStripMenuItem"
        Me.SaleEntryToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.SaleEntryToolStripMenuItem.Text = "Sale Entry"
        '
        'Sale1EntryToolStripMenuItem
        '
        Me.Sale1EntryToolStripMenuItem.Name = "Sale1EntryToolStripMenuItem"
        Me.Sale1EntryToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.Sale1EntryToolStripMenuItem.Text = "Credit Entry"
        '
        'ToutEntryToolStripMenuItem
        '
        Me.ToutEntryToolStripMenuItem.Name = "ToutEntryToolStripMenuItem"
        Me.ToutEntryToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.ToutEntryToolStripMenuItem.Text = "Tout Entry"
        '
        'PurchaseEntryToolStripMenuItem
        '
        Me.PurchaseEntryToolStripMenuItem.Name = "PurchaseEntryToolStripMenuItem"
        Me.PurchaseEntryToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.PurchaseEntryToolStripMenuItem.Text = "Purchase Entry"
        '
        'TinEntryToolStripMenuItem
        '
        Me.TinEntryToolStripMenuItem.Name = "TinEntryToolStripMenuItem"
        Me.TinEntryToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.TinEntryToolStripMenuItem.Text = "Tin Entry"
        '
        'PurchaseChallanToolStripMenuItem
        '
        Me.PurchaseChallanToolStripMenuItem.Name = "PurchaseChallanToolStripMenuItem"
        Me.PurchaseChallanToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.PurchaseChallanToolStripMenuItem.Text = "Purchase Challan"
        '
        'SaleChallanToolStripMenuItem
        '
        Me.SaleChallanToolStripMenuItem.Name = "SaleChallanToolStripMenuItem"
        Me.SaleChallanToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.SaleChallanToolStripMenuItem.Text = "Sale Challan"
        '
        'QuotationToolStripMenuItem
        '
        Me.QuotationToolStripMenuItem.Name = "QuotationToolStripMenuItem"
        Me.QuotationToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.QuotationToolStripMenuItem.Text = "Quotation"
        '
        'ReplaceInToolStripMenuItem
        '
        Me.ReplaceInToolStripMenuItem.Name = "ReplaceInToolStripMenuItem"
        Me.ReplaceInToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.ReplaceInToolStripMenuItem.Text = "Replace In"
        '
        'ReplaceOutToolStripMenuItem
        '
        Me.ReplaceOutToolStripMenuItem.Name = "ReplaceOutToolStripMenuItem"
        Me.ReplaceOutToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.ReplaceOutToolStripMenuItem.Text = "Replace Out"
        '
        'SaleOrderToolStripMenuItem
        '
        Me.SaleOrderToolStripMenuItem.Name = "SaleOrderToolStripMenuItem"
        Me.SaleOrderToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.SaleOrderToolStripMenuItem.Text = "Sale Order"
        '
        'SampleDistributionToolStripMenuItem
        '
        Me.SampleDistributionToolStripMenuItem.Name = "SampleDistributionToolStripMenuItem"
        Me.SampleDistributionToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.SampleDistributionToolStripMenuItem.Text = "Sample Distribution"
        '
        'DebitEntryToolStripMenuItem
        '
        Me.DebitEntryToolStripMenuItem.Name = "DebitEntryToolStripMenuItem"
        Me.DebitEntryToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.DebitEntryToolStripMenuItem.Text = "Debit Entry"
        '
        'PurchaseOrderToolStripMenuItem
        '
        Me.PurchaseOrderToolStripMenuItem.Name = "PurchaseOrderToolStripMenuItem"
        Me.PurchaseOrderToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.PurchaseOrderToolStripMenuItem.Text = "Purchase Order"
        '
        'PuchaseRcmToolStripMenuItem
        '
        Me.PuchaseRcmToolStripMenuItem.Name = "PuchaseRcmToolStripMenuItem"
        Me.PuchaseRcmToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.PuchaseRcmToolStripMenuItem.Text = "Puchase Rcm"
        '
        'MoneyRecieptToolStripMenuItem
        '
        Me.MoneyRecieptToolStripMenuItem.Name = "MoneyRecieptToolStripMenuItem"
        Me.MoneyRecieptToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.MoneyRecieptToolStripMenuItem.Text = "Money Reciept"
        '
        'JournalEntryToolStripMenuItem
        '
        Me.JournalEntryToolStripMenuItem.Name = "JournalEntryToolStripMenuItem"
        Me.JournalEntryToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.JournalEntryToolStripMenuItem.Text = "Journal Entry"
        '
        'MjournalEntryToolStripMenuItem
        '
        Me.MjournalEntryToolStripMenuItem.Name = "MjournalEntryToolStripMenuItem"
        Me.MjournalEntryToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.MjournalEntryToolStripMenuItem.Text = "Mjournal Entry"
        '
        'VoucherEntryToolStripMenuItem
        '
        Me.VoucherEntryToolStripMenuItem.Name = "VoucherEntryToolStripMenuItem"
        Me.VoucherEntryToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.VoucherEntryToolStripMenuItem.Text = "Voucher Entry"
        '
        'VourcherRcmToolStripMenuItem
        '
        Me.VourcherRcmToolStripMenuItem.Name = "VourcherRcmToolStripMenuItem"
        Me.VourcherRcmToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.VourcherRcmToolStripMenuItem.Text = "Vourcher Rcm"
        '
        'OtherEntryToolStripMenuItem
        '
        Me.OtherEntryToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BreakageEntryToolStripMenuItem, Me.ShortageEntryToolStripMenuItem, Me.SurplusEntryToolStripMenuItem, Me.HoldToolStripMenuItem, Me.ReleaseEntryToolStripMenuItem, Me.GodownTransferToolStripMenuItem})
        Me.OtherEntryToolStripMenuItem.Name = "OtherEntryToolStripMenuItem"
        Me.OtherEntryToolStripMenuItem.Size = New System.Drawing.Size(79, 20)
        Me.OtherEntryToolStripMenuItem.Text = "Other Entry"
        '
        'BreakageEntryToolStripMenuItem
        '
        Me.BreakageEntryToolStripMenuItem.Name = "BreakageEntryToolStripMenuItem"
        Me.BreakageEntryToolStripMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.BreakageEntryToolStripMenuItem.Text = "Breakage Entry"
        '
        'ShortageEntryToolStripMenuItem
        '
        Me.ShortageEntryToolStripMenuItem.Name = "ShortageEntryToolStripMenuItem"
        Me.ShortageEntryToolStripMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.ShortageEntryToolStripMenuItem.Text = "Shortage Entry"
        '
        'SurplusEntryToolStripMenuItem
        '
        Me.SurplusEntryToolStripMenuItem.Name = "SurplusEntryToolStripMenuItem"
        Me.SurplusEntryToolStripMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.SurplusEntryToolStripMenuItem.Text = "Surplus Entry"
        '
        'HoldToolStripMenuItem
        '
        Me.HoldToolStripMenuItem.Name = "HoldToolStripMenuItem"
        Me.HoldToolStripMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.HoldToolStripMenuItem.Text = "Hold Entry"
        '
        'ReleaseEntryToolStripMenuItem
        '
        Me.ReleaseEntryToolStripMenuItem.Name = "ReleaseEntryToolStripMenuItem"
        Me.ReleaseEntryToolStripMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.ReleaseEntryToolStripMenuItem.Text = "Release Entry"
        '
        'GodownTransferToolStripMenuItem
        '
        Me.GodownTransferToolStripMenuItem.Name = "GodownTransferToolStripMenuItem"
        Me.GodownTransferToolStripMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.GodownTransferToolStripMenuItem.Text = "Godown Transfer"
        '
        'ToolStrip
        '
        Me.ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator1, Me.ToolStripSeparator2})
        Me.ToolStrip.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(632, 25)
        Me.ToolStrip.TabIndex = 6
        Me.ToolStrip.Text = "ToolStrip"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'StatusStrip
        '
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 431)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(632, 22)
        Me.StatusStrip.TabIndex = 7
        Me.StatusStrip.Text = "StatusStrip"
        '
        'ToolStripStatusLabel
        '
        Me.ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Size = New System.Drawing.Size(39, 17)
        Me.ToolStripStatusLabel.Text = "Status"
        '
        'MDIParent1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(632, 453)
        Me.Controls.Add(Me.ToolStrip)
        Me.Controls.Add(Me.MenuStrip)
        Me.Controls.Add(Me.StatusStrip)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip
        Me.Name = "MDIParent1"
        Me.Text = "MDIParent1"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.ToolStrip.ResumeLayout(False)
        Me.ToolStrip.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents ToolStripStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents SaleToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaleEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Sale1EntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToutEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PurchaseEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TinEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PurchaseChallanToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaleChallanToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents QuotationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReplaceInToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReplaceOutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaleOrderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SampleDistributionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DebitEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PurchaseOrderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PuchaseRcmToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MoneyRecieptToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents JournalEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MjournalEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VoucherEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VourcherRcmToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OtherEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BreakageEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShortageEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SurplusEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HoldToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReleaseEntryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GodownTransferToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
