<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucOptions
    Inherits LabelPrinting.FormControlBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblTitle = New System.Windows.Forms.Label
        Me.lblInstructions = New System.Windows.Forms.Label
        Me.butClose = New System.Windows.Forms.Button
        Me.chkDisablePrintButton = New System.Windows.Forms.CheckBox
        Me.chkPrintBarcode = New System.Windows.Forms.CheckBox
        Me.chkPrintDetails = New System.Windows.Forms.CheckBox
        Me.chkPrintDate = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTitle.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(240, 20)
        Me.lblTitle.Text = "Options"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblInstructions
        '
        Me.lblInstructions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInstructions.Location = New System.Drawing.Point(0, 20)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(240, 18)
        Me.lblInstructions.Text = "Choose your options below."
        Me.lblInstructions.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'butClose
        '
        Me.butClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butClose.Location = New System.Drawing.Point(137, 278)
        Me.butClose.Name = "butClose"
        Me.butClose.Size = New System.Drawing.Size(100, 39)
        Me.butClose.TabIndex = 47
        Me.butClose.Text = "Close"
        '
        'chkDisablePrintButton
        '
        Me.chkDisablePrintButton.Location = New System.Drawing.Point(18, 61)
        Me.chkDisablePrintButton.Name = "chkDisablePrintButton"
        Me.chkDisablePrintButton.Size = New System.Drawing.Size(205, 20)
        Me.chkDisablePrintButton.TabIndex = 56
        Me.chkDisablePrintButton.Text = "Disable Print Button"
        '
        'chkPrintBarcode
        '
        Me.chkPrintBarcode.Location = New System.Drawing.Point(18, 87)
        Me.chkPrintBarcode.Name = "chkPrintBarcode"
        Me.chkPrintBarcode.Size = New System.Drawing.Size(205, 20)
        Me.chkPrintBarcode.TabIndex = 57
        Me.chkPrintBarcode.Text = "Print Barcode"
        '
        'chkPrintDetails
        '
        Me.chkPrintDetails.Location = New System.Drawing.Point(18, 113)
        Me.chkPrintDetails.Name = "chkPrintDetails"
        Me.chkPrintDetails.Size = New System.Drawing.Size(205, 20)
        Me.chkPrintDetails.TabIndex = 58
        Me.chkPrintDetails.Text = "Print Desc/PLU/Cond/Flags"
        '
        'chkPrintDate
        '
        Me.chkPrintDate.Location = New System.Drawing.Point(18, 139)
        Me.chkPrintDate.Name = "chkPrintDate"
        Me.chkPrintDate.Size = New System.Drawing.Size(205, 20)
        Me.chkPrintDate.TabIndex = 59
        Me.chkPrintDate.Text = "Print Date"
        '
        'ucOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.chkPrintDate)
        Me.Controls.Add(Me.chkPrintDetails)
        Me.Controls.Add(Me.chkPrintBarcode)
        Me.Controls.Add(Me.chkDisablePrintButton)
        Me.Controls.Add(Me.butClose)
        Me.Controls.Add(Me.lblInstructions)
        Me.Controls.Add(Me.lblTitle)
        Me.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "ucOptions"
        Me.Size = New System.Drawing.Size(240, 320)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblInstructions As System.Windows.Forms.Label
    Friend WithEvents butClose As System.Windows.Forms.Button
    Friend WithEvents chkDisablePrintButton As System.Windows.Forms.CheckBox
    Friend WithEvents chkPrintBarcode As System.Windows.Forms.CheckBox
    Friend WithEvents chkPrintDetails As System.Windows.Forms.CheckBox
    Friend WithEvents chkPrintDate As System.Windows.Forms.CheckBox

End Class
