<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Sk_FrmReport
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
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.txtWhatsAppMobile = New System.Windows.Forms.TextBox()
        Me.lblWhatsAppMobile = New System.Windows.Forms.Label()
        Me.lblShareInfo = New System.Windows.Forms.Label()
        Me.btnWhatsAppShare = New System.Windows.Forms.Button()
        Me.Sk_CViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer()
        Me.SK_Report = New CrystalDecisions.CrystalReports.Engine.ReportDocument()
        Me.CRDesignerCtrl1 = New CrystalDecisions.Windows.Forms.CRDesignerCtrl()
        Me.pnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.pnlTop.Controls.Add(Me.txtWhatsAppMobile)
        Me.pnlTop.Controls.Add(Me.lblWhatsAppMobile)
        Me.pnlTop.Controls.Add(Me.lblShareInfo)
        Me.pnlTop.Controls.Add(Me.btnWhatsAppShare)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(688, 44)
        Me.pnlTop.TabIndex = 1
        '
        'txtWhatsAppMobile
        '
        Me.txtWhatsAppMobile.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtWhatsAppMobile.Location = New System.Drawing.Point(177, 11)
        Me.txtWhatsAppMobile.MaxLength = 0
        Me.txtWhatsAppMobile.Name = "txtWhatsAppMobile"
        Me.txtWhatsAppMobile.Size = New System.Drawing.Size(112, 23)
        Me.txtWhatsAppMobile.TabIndex = 2
        '
        'lblWhatsAppMobile
        '
        Me.lblWhatsAppMobile.AutoSize = True
        Me.lblWhatsAppMobile.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWhatsAppMobile.ForeColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(70, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblWhatsAppMobile.Location = New System.Drawing.Point(151, 14)
        Me.lblWhatsAppMobile.Name = "lblWhatsAppMobile"
        Me.lblWhatsAppMobile.Size = New System.Drawing.Size(25, 15)
        Me.lblWhatsAppMobile.TabIndex = 3
        Me.lblWhatsAppMobile.Text = "No."
        '
        'lblShareInfo
        '
        Me.lblShareInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblShareInfo.AutoEllipsis = True
        Me.lblShareInfo.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblShareInfo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(70, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblShareInfo.Location = New System.Drawing.Point(300, 12)
        Me.lblShareInfo.Name = "lblShareInfo"
        Me.lblShareInfo.Size = New System.Drawing.Size(385, 20)
        Me.lblShareInfo.TabIndex = 1
        Me.lblShareInfo.Text = "Export preview as PDF and share on WhatsApp."
        Me.lblShareInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnWhatsAppShare
        '
        Me.btnWhatsAppShare.BackColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(102, Byte), Integer))
        Me.btnWhatsAppShare.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnWhatsAppShare.FlatAppearance.BorderSize = 0
        Me.btnWhatsAppShare.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnWhatsAppShare.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnWhatsAppShare.ForeColor = System.Drawing.Color.White
        Me.btnWhatsAppShare.Location = New System.Drawing.Point(8, 8)
        Me.btnWhatsAppShare.Name = "btnWhatsAppShare"
        Me.btnWhatsAppShare.Size = New System.Drawing.Size(138, 28)
        Me.btnWhatsAppShare.TabIndex = 0
        Me.btnWhatsAppShare.Text = "WhatsApp Share"
        Me.btnWhatsAppShare.UseVisualStyleBackColor = False
        '
        'Sk_CViewer
        '
        Me.Sk_CViewer.ActiveViewIndex = -1
        Me.Sk_CViewer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Sk_CViewer.Cursor = System.Windows.Forms.Cursors.Default
        Me.Sk_CViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Sk_CViewer.Location = New System.Drawing.Point(0, 44)
        Me.Sk_CViewer.Name = "Sk_CViewer"
        Me.Sk_CViewer.Size = New System.Drawing.Size(688, 410)
        Me.Sk_CViewer.TabIndex = 0
        '
        'CRDesignerCtrl1
        '
        Me.CRDesignerCtrl1.Location = New System.Drawing.Point(0, 44)
        Me.CRDesignerCtrl1.Name = "CRDesignerCtrl1"
        Me.CRDesignerCtrl1.Size = New System.Drawing.Size(688, 410)
        Me.CRDesignerCtrl1.TabIndex = 2
        Me.CRDesignerCtrl1.Visible = False
        '
        'Sk_FrmReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(688, 454)
        Me.Controls.Add(Me.CRDesignerCtrl1)
        Me.Controls.Add(Me.Sk_CViewer)
        Me.Controls.Add(Me.pnlTop)
        Me.Name = "Sk_FrmReport"
        Me.Text = "Print Preview"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlTop.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblShareInfo As System.Windows.Forms.Label
    Friend WithEvents btnWhatsAppShare As System.Windows.Forms.Button
    Friend WithEvents lblWhatsAppMobile As System.Windows.Forms.Label
    Friend WithEvents txtWhatsAppMobile As System.Windows.Forms.TextBox
    Friend WithEvents Sk_CViewer As CrystalDecisions.Windows.Forms.CrystalReportViewer
    Friend WithEvents CRDesignerCtrl1 As CrystalDecisions.Windows.Forms.CRDesignerCtrl
    Public WithEvents SK_Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
End Class
