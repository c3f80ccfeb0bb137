<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucScan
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
        Me.butPrint = New System.Windows.Forms.Button
        Me.lblBarcodeLabel = New System.Windows.Forms.Label
        Me.lblBarcode = New System.Windows.Forms.Label
        Me.lblProductCodeLabel = New System.Windows.Forms.Label
        Me.lblProductCode = New System.Windows.Forms.Label
        Me.lblDescriptionLabel = New System.Windows.Forms.Label
        Me.lblDescription = New System.Windows.Forms.Label
        Me.lblStandardPriceLabel = New System.Windows.Forms.Label
        Me.lblStandardPrice = New System.Windows.Forms.Label
        Me.lblConditionLabel = New System.Windows.Forms.Label
        Me.lblCondition = New System.Windows.Forms.Label
        Me.lblPriceFlagLabel = New System.Windows.Forms.Label
        Me.lblPriceFlag = New System.Windows.Forms.Label
        Me.ktBarcode = New LabelPrinting.KeypadTextbox
        Me.kKeypad = New LabelPrinting.Keypad
        Me.bdLabel = New LabelPrinting.BitmapDisplay
        Me.butSearch = New System.Windows.Forms.Button
        Me.lblCurrentPrice = New System.Windows.Forms.Label
        Me.lblCurrentPriceLabel = New System.Windows.Forms.Label
        Me.lblPromoEnd = New System.Windows.Forms.Label
        Me.lblPromoEndLabel = New System.Windows.Forms.Label
        Me.lblInfoFlags = New System.Windows.Forms.Label
        Me.lblInfoFlagsLabel = New System.Windows.Forms.Label
        Me.butSettings = New System.Windows.Forms.Button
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
        Me.lblTitle.Text = "Label Printing"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblInstructions
        '
        Me.lblInstructions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInstructions.Location = New System.Drawing.Point(0, 20)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(240, 18)
        Me.lblInstructions.Text = "Scan a code, or enter it below."
        Me.lblInstructions.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'butPrint
        '
        Me.butPrint.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butPrint.Enabled = False
        Me.butPrint.Location = New System.Drawing.Point(3, 261)
        Me.butPrint.Name = "butPrint"
        Me.butPrint.Size = New System.Drawing.Size(234, 55)
        Me.butPrint.TabIndex = 5
        Me.butPrint.Text = "Print"
        '
        'lblBarcodeLabel
        '
        Me.lblBarcodeLabel.Location = New System.Drawing.Point(3, 65)
        Me.lblBarcodeLabel.Name = "lblBarcodeLabel"
        Me.lblBarcodeLabel.Size = New System.Drawing.Size(40, 15)
        Me.lblBarcodeLabel.Text = "Bar:"
        Me.lblBarcodeLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblBarcodeLabel.Visible = False
        '
        'lblBarcode
        '
        Me.lblBarcode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBarcode.Location = New System.Drawing.Point(49, 65)
        Me.lblBarcode.Name = "lblBarcode"
        Me.lblBarcode.Size = New System.Drawing.Size(188, 15)
        Me.lblBarcode.Visible = False
        '
        'lblProductCodeLabel
        '
        Me.lblProductCodeLabel.Location = New System.Drawing.Point(3, 80)
        Me.lblProductCodeLabel.Name = "lblProductCodeLabel"
        Me.lblProductCodeLabel.Size = New System.Drawing.Size(40, 15)
        Me.lblProductCodeLabel.Text = "PLU:"
        Me.lblProductCodeLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblProductCodeLabel.Visible = False
        '
        'lblProductCode
        '
        Me.lblProductCode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProductCode.Location = New System.Drawing.Point(49, 80)
        Me.lblProductCode.Name = "lblProductCode"
        Me.lblProductCode.Size = New System.Drawing.Size(188, 15)
        Me.lblProductCode.Visible = False
        '
        'lblDescriptionLabel
        '
        Me.lblDescriptionLabel.Location = New System.Drawing.Point(3, 95)
        Me.lblDescriptionLabel.Name = "lblDescriptionLabel"
        Me.lblDescriptionLabel.Size = New System.Drawing.Size(40, 15)
        Me.lblDescriptionLabel.Text = "Desc:"
        Me.lblDescriptionLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblDescriptionLabel.Visible = False
        '
        'lblDescription
        '
        Me.lblDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDescription.Location = New System.Drawing.Point(49, 95)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(188, 15)
        Me.lblDescription.Visible = False
        '
        'lblStandardPriceLabel
        '
        Me.lblStandardPriceLabel.Location = New System.Drawing.Point(3, 125)
        Me.lblStandardPriceLabel.Name = "lblStandardPriceLabel"
        Me.lblStandardPriceLabel.Size = New System.Drawing.Size(40, 15)
        Me.lblStandardPriceLabel.Text = "Std $:"
        Me.lblStandardPriceLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblStandardPriceLabel.Visible = False
        '
        'lblStandardPrice
        '
        Me.lblStandardPrice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStandardPrice.Location = New System.Drawing.Point(49, 125)
        Me.lblStandardPrice.Name = "lblStandardPrice"
        Me.lblStandardPrice.Size = New System.Drawing.Size(188, 15)
        Me.lblStandardPrice.Visible = False
        '
        'lblConditionLabel
        '
        Me.lblConditionLabel.Location = New System.Drawing.Point(3, 110)
        Me.lblConditionLabel.Name = "lblConditionLabel"
        Me.lblConditionLabel.Size = New System.Drawing.Size(40, 15)
        Me.lblConditionLabel.Text = "Cond:"
        Me.lblConditionLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblConditionLabel.Visible = False
        '
        'lblCondition
        '
        Me.lblCondition.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCondition.Location = New System.Drawing.Point(49, 110)
        Me.lblCondition.Name = "lblCondition"
        Me.lblCondition.Size = New System.Drawing.Size(188, 15)
        Me.lblCondition.Visible = False
        '
        'lblPriceFlagLabel
        '
        Me.lblPriceFlagLabel.Location = New System.Drawing.Point(3, 155)
        Me.lblPriceFlagLabel.Name = "lblPriceFlagLabel"
        Me.lblPriceFlagLabel.Size = New System.Drawing.Size(40, 15)
        Me.lblPriceFlagLabel.Text = "PFlag:"
        Me.lblPriceFlagLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblPriceFlagLabel.Visible = False
        '
        'lblPriceFlag
        '
        Me.lblPriceFlag.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPriceFlag.Location = New System.Drawing.Point(49, 155)
        Me.lblPriceFlag.Name = "lblPriceFlag"
        Me.lblPriceFlag.Size = New System.Drawing.Size(188, 15)
        Me.lblPriceFlag.Visible = False
        '
        'ktBarcode
        '
        Me.ktBarcode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ktBarcode.BackColor = System.Drawing.Color.White
        Me.ktBarcode.Location = New System.Drawing.Point(3, 41)
        Me.ktBarcode.Name = "ktBarcode"
        Me.ktBarcode.Numeric = True
        Me.ktBarcode.Size = New System.Drawing.Size(203, 21)
        Me.ktBarcode.TabIndex = 15
        '
        'kKeypad
        '
        Me.kKeypad.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.kKeypad.CancelText = "C"
        Me.kKeypad.Location = New System.Drawing.Point(3, 68)
        Me.kKeypad.Name = "kKeypad"
        Me.kKeypad.Size = New System.Drawing.Size(234, 187)
        Me.kKeypad.TabIndex = 16
        Me.kKeypad.Visible = False
        '
        'bdLabel
        '
        Me.bdLabel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bdLabel.BackColor = System.Drawing.Color.White
        Me.bdLabel.Border = True
        Me.bdLabel.Location = New System.Drawing.Point(3, 203)
        Me.bdLabel.Name = "bdLabel"
        Me.bdLabel.Size = New System.Drawing.Size(234, 52)
        Me.bdLabel.TabIndex = 32
        '
        'butSearch
        '
        Me.butSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butSearch.Location = New System.Drawing.Point(212, 41)
        Me.butSearch.Name = "butSearch"
        Me.butSearch.Size = New System.Drawing.Size(25, 21)
        Me.butSearch.TabIndex = 47
        Me.butSearch.Text = "..."
        '
        'lblCurrentPrice
        '
        Me.lblCurrentPrice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCurrentPrice.Location = New System.Drawing.Point(49, 140)
        Me.lblCurrentPrice.Name = "lblCurrentPrice"
        Me.lblCurrentPrice.Size = New System.Drawing.Size(188, 15)
        Me.lblCurrentPrice.Visible = False
        '
        'lblCurrentPriceLabel
        '
        Me.lblCurrentPriceLabel.Location = New System.Drawing.Point(3, 140)
        Me.lblCurrentPriceLabel.Name = "lblCurrentPriceLabel"
        Me.lblCurrentPriceLabel.Size = New System.Drawing.Size(40, 15)
        Me.lblCurrentPriceLabel.Text = "Cur $:"
        Me.lblCurrentPriceLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblCurrentPriceLabel.Visible = False
        '
        'lblPromoEnd
        '
        Me.lblPromoEnd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPromoEnd.Location = New System.Drawing.Point(49, 170)
        Me.lblPromoEnd.Name = "lblPromoEnd"
        Me.lblPromoEnd.Size = New System.Drawing.Size(188, 15)
        Me.lblPromoEnd.Visible = False
        '
        'lblPromoEndLabel
        '
        Me.lblPromoEndLabel.Location = New System.Drawing.Point(3, 170)
        Me.lblPromoEndLabel.Name = "lblPromoEndLabel"
        Me.lblPromoEndLabel.Size = New System.Drawing.Size(40, 15)
        Me.lblPromoEndLabel.Text = "P End:"
        Me.lblPromoEndLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblPromoEndLabel.Visible = False
        '
        'lblInfoFlags
        '
        Me.lblInfoFlags.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfoFlags.Location = New System.Drawing.Point(49, 185)
        Me.lblInfoFlags.Name = "lblInfoFlags"
        Me.lblInfoFlags.Size = New System.Drawing.Size(188, 15)
        Me.lblInfoFlags.Visible = False
        '
        'lblInfoFlagsLabel
        '
        Me.lblInfoFlagsLabel.Location = New System.Drawing.Point(3, 185)
        Me.lblInfoFlagsLabel.Name = "lblInfoFlagsLabel"
        Me.lblInfoFlagsLabel.Size = New System.Drawing.Size(40, 15)
        Me.lblInfoFlagsLabel.Text = "IFlag:"
        Me.lblInfoFlagsLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblInfoFlagsLabel.Visible = False
        '
        'butSettings
        '
        Me.butSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.butSettings.Location = New System.Drawing.Point(3, 322)
        Me.butSettings.Name = "butSettings"
        Me.butSettings.Size = New System.Drawing.Size(72, 20)
        Me.butSettings.TabIndex = 60
        Me.butSettings.Text = "Settings"
        '
        'ucScan
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.butSettings)
        Me.Controls.Add(Me.lblInfoFlags)
        Me.Controls.Add(Me.lblInfoFlagsLabel)
        Me.Controls.Add(Me.lblPromoEnd)
        Me.Controls.Add(Me.lblPromoEndLabel)
        Me.Controls.Add(Me.lblCurrentPrice)
        Me.Controls.Add(Me.lblCurrentPriceLabel)
        Me.Controls.Add(Me.lblStandardPrice)
        Me.Controls.Add(Me.lblStandardPriceLabel)
        Me.Controls.Add(Me.butSearch)
        Me.Controls.Add(Me.bdLabel)
        Me.Controls.Add(Me.ktBarcode)
        Me.Controls.Add(Me.lblPriceFlag)
        Me.Controls.Add(Me.lblPriceFlagLabel)
        Me.Controls.Add(Me.lblCondition)
        Me.Controls.Add(Me.lblConditionLabel)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblDescriptionLabel)
        Me.Controls.Add(Me.lblProductCode)
        Me.Controls.Add(Me.lblProductCodeLabel)
        Me.Controls.Add(Me.lblBarcode)
        Me.Controls.Add(Me.lblBarcodeLabel)
        Me.Controls.Add(Me.butPrint)
        Me.Controls.Add(Me.lblInstructions)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.kKeypad)
        Me.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "ucScan"
        Me.Size = New System.Drawing.Size(240, 345)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblInstructions As System.Windows.Forms.Label
    Friend WithEvents butPrint As System.Windows.Forms.Button
    Friend WithEvents lblBarcodeLabel As System.Windows.Forms.Label
    Friend WithEvents lblBarcode As System.Windows.Forms.Label
    Friend WithEvents lblProductCodeLabel As System.Windows.Forms.Label
    Friend WithEvents lblProductCode As System.Windows.Forms.Label
    Friend WithEvents lblDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lblStandardPriceLabel As System.Windows.Forms.Label
    Friend WithEvents lblStandardPrice As System.Windows.Forms.Label
    Friend WithEvents lblConditionLabel As System.Windows.Forms.Label
    Friend WithEvents lblCondition As System.Windows.Forms.Label
    Friend WithEvents lblPriceFlagLabel As System.Windows.Forms.Label
    Friend WithEvents lblPriceFlag As System.Windows.Forms.Label
    Friend WithEvents ktBarcode As LabelPrinting.KeypadTextbox
    Friend WithEvents kKeypad As LabelPrinting.Keypad
    Friend WithEvents bdLabel As LabelPrinting.BitmapDisplay
    Friend WithEvents butSearch As System.Windows.Forms.Button
    Friend WithEvents lblCurrentPrice As System.Windows.Forms.Label
    Friend WithEvents lblCurrentPriceLabel As System.Windows.Forms.Label
    Friend WithEvents lblPromoEnd As System.Windows.Forms.Label
    Friend WithEvents lblPromoEndLabel As System.Windows.Forms.Label
    Friend WithEvents lblInfoFlags As System.Windows.Forms.Label
    Friend WithEvents lblInfoFlagsLabel As System.Windows.Forms.Label
    Friend WithEvents butSettings As System.Windows.Forms.Button

End Class
