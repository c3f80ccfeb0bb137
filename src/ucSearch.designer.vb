<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucSearch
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
        Me.ktSearch = New LabelPrinting.KeypadTextbox
        Me.kKeyboard = New LabelPrinting.Keyboard
        Me.butClose = New System.Windows.Forms.Button
        Me.lbProducts = New System.Windows.Forms.ListBox
        Me.butAccept = New System.Windows.Forms.Button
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
        Me.lblTitle.Text = "Search"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblInstructions
        '
        Me.lblInstructions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInstructions.Location = New System.Drawing.Point(0, 20)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(240, 18)
        Me.lblInstructions.Text = "Enter text below, and hit OK."
        Me.lblInstructions.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ktSearch
        '
        Me.ktSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ktSearch.BackColor = System.Drawing.Color.White
        Me.ktSearch.Location = New System.Drawing.Point(3, 41)
        Me.ktSearch.Name = "ktSearch"
        Me.ktSearch.Size = New System.Drawing.Size(234, 21)
        Me.ktSearch.TabIndex = 15
        '
        'kKeyboard
        '
        Me.kKeyboard.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.kKeyboard.Location = New System.Drawing.Point(3, 230)
        Me.kKeyboard.Name = "kKeyboard"
        Me.kKeyboard.Size = New System.Drawing.Size(234, 42)
        Me.kKeyboard.TabIndex = 16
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
        'lbProducts
        '
        Me.lbProducts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbProducts.DisplayMember = "Description"
        Me.lbProducts.Location = New System.Drawing.Point(3, 68)
        Me.lbProducts.Name = "lbProducts"
        Me.lbProducts.Size = New System.Drawing.Size(234, 156)
        Me.lbProducts.TabIndex = 50
        Me.lbProducts.ValueMember = "ProductCode"
        '
        'butAccept
        '
        Me.butAccept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.butAccept.Enabled = False
        Me.butAccept.Location = New System.Drawing.Point(3, 278)
        Me.butAccept.Name = "butAccept"
        Me.butAccept.Size = New System.Drawing.Size(100, 39)
        Me.butAccept.TabIndex = 53
        Me.butAccept.Text = "Accept"
        '
        'ucSearch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.butAccept)
        Me.Controls.Add(Me.lbProducts)
        Me.Controls.Add(Me.butClose)
        Me.Controls.Add(Me.ktSearch)
        Me.Controls.Add(Me.lblInstructions)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.kKeyboard)
        Me.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "ucSearch"
        Me.Size = New System.Drawing.Size(240, 320)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblInstructions As System.Windows.Forms.Label
    Friend WithEvents ktSearch As LabelPrinting.KeypadTextbox
    Friend WithEvents kKeyboard As LabelPrinting.Keyboard
    Friend WithEvents butClose As System.Windows.Forms.Button
    Friend WithEvents lbProducts As System.Windows.Forms.ListBox
    Friend WithEvents butAccept As System.Windows.Forms.Button

End Class
