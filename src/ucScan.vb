' Looks up a scanned or typed code, shows the matching product's details with a preview of its
' shelf ticket, and prints that ticket on request. Scanner input arrives through OnBarcodeScanned
' and typed input through the keypad's Accept event, and both go to ProcessEntry, which tries the
' value as a barcode record before treating it as a product code. SetProductDisplay fills or hides
' the detail labels and keeps m_lLabel in step with the shown product, building it when a product
' is found and disposing it when none is. UpdateLabelImage then swaps in a scaled preview from
' CreateLabelBitmap, and the print button is enabled after a successful lookup unless settings
' turn it off.
Imports ZSDK_API.zpl
Imports ZSDK_API.ddl
Imports HSM.Embedded.Decoding.DecodeAssembly
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging

Public Class ucScan
    Inherits FormControlBase

    ''' <summary>
    ''' Ticket for the product on screen, or Nothing when no product is shown; it is reused across
    ''' lookups and disposed by SetProductDisplay or OnScreenClose.
    ''' </summary>
    Private m_lLabel As Label

    ''' <summary>
    ''' When Result already holds a product, it is shown at once as if just scanned, with no code
    ''' passed, so the barcode row stays hidden; CType throws if Result holds some other type.
    ''' </summary>
    Public Overrides Sub OnScreenLoad()
        ' Ensure the scanner is enabled
        Me.EnableScanner()
        g_ssSyncServer.Enabled = True
        g_dsDiscoveryServer.Available = True
        Me.kKeypad.RegisterTextbox(Me.ktBarcode)
        ' With CurrentInput cleared, keypad presses go nowhere until the user taps ktBarcode.
        Me.kKeypad.CurrentInput = Nothing

        'Check if we want to process something automatically straight away
        If Not Result Is Nothing Then
            'Yes - go ahead
            SetProductDisplay(Nothing, Nothing, CType(Result, DbProduct))
            butPrint.Enabled = Not Settings.PrintingDisablePrintButton
            Hardware.EmitSuccess()
        End If

        Me.kKeypad.BringToFront()
    End Sub

    Public Overrides Sub OnScreenClose()
        If Not Me.m_lLabel Is Nothing Then
            Me.m_lLabel.Dispose()
            Me.m_lLabel = Nothing
        End If
    End Sub

    Public Overrides Sub OnBarcodeScanned(ByVal strBarcode As String)
        ' Any half-typed keypad entry is dropped so it cannot mix with the scanned value.
        Me.kKeypad.CurrentInput = Nothing
        Me.ktBarcode.Text = String.Empty

        Me.ProcessEntry(strBarcode)
    End Sub

    Private Sub ktBarcode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ktBarcode.Click
        Me.kKeypad.CurrentInput = Me.ktBarcode
    End Sub

    Private Sub kKeypad_Accept() Handles kKeypad.Accept
        If Me.ktBarcode.Text = "00112233" Then
            Application.Exit()
            Exit Sub
        End If

        ' ProcessEntry receives the text itself, so clearing the textbox afterwards does not
        ' affect the lookup.
        Me.ProcessEntry(Me.ktBarcode.Text)
        Me.kKeypad.CurrentInput = Nothing
        Me.ktBarcode.Text = String.Empty
    End Sub

    Private Sub kKeypad_Cancel() Handles kKeypad.Cancel
        Me.kKeypad.CurrentInput = Nothing
        Me.ktBarcode.Text = String.Empty
    End Sub

    Private Sub butSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butSearch.Click
        Me.SwitchControls(New ucSearch)
    End Sub

    Private Sub butPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butPrint.Click
        Try
            ' Any exception from printing, including a NullReferenceException when no ticket has
            ' been built and m_lLabel is Nothing, is shown in a message box instead of
            ' propagating.
            Me.m_lLabel.Print()
        Catch ex As Exception
            MsgBox("Failed to print shelf ticket." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Print")
        End Try
    End Sub

    Private Sub butSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSettings.Click
        Me.SwitchControls(New ucOptions)
    End Sub

    Private Sub ProcessEntry(ByVal strValue As String)
        ' The value is tried as a barcode first; on a match the product is fetched by that
        ' barcode's product code, otherwise the value itself is used as a product code.
        Dim bBarcode As DbBarcode = DbBarcode.GetRecord(strValue)
        Dim pProduct As DbProduct
        'If we have a barcode
        If Not bBarcode Is Nothing Then
            'Get product information based on the PLU in the barcode
            pProduct = DbProduct.GetRecord(bBarcode.ProductCode)
        Else
            'Get product information based on the product code
            pProduct = DbProduct.GetRecord(strValue)

            'If nothing, then we don't know what the barcode is
            If pProduct Is Nothing Then
                ' Neither lookup matched, so the raw value is shown as the barcode, product
                ' details are hidden and the ticket is discarded.
                Me.SetProductDisplay(strValue, Nothing, Nothing)
                Me.butPrint.Enabled = False
                Hardware.EmitFailure("Item not found. Please enter PLU or barcode, or check in Pronto.", "Not Found")
                Exit Sub
            End If
        End If

        'Display the information
        Me.SetProductDisplay(strValue, bBarcode, pProduct)

        ' pProduct is Nothing here only when a barcode record matched but its product code has no
        ' product, e.g. a barcode pointing at a removed item, which leaves the barcode and product
        ' code visible.
        If Not pProduct Is Nothing Then
            Me.butPrint.Enabled = Not Settings.PrintingDisablePrintButton
            Hardware.EmitSuccess()
        Else
            Me.butPrint.Enabled = False
            Hardware.EmitFailure("PLU not found. Please check item in Pronto.", "Not Found")
        End If
    End Sub

    ''' <summary>
    ''' Any argument may be Nothing, and later sources override earlier ones: strCode sets the
    ''' barcode text, bBarcode replaces it with the stored barcode and adds its product code, and
    ''' pProduct's code replaces that.
    ''' </summary>
    Private Sub SetProductDisplay(ByVal strCode As String, ByVal bBarcode As DbBarcode, ByVal pProduct As DbProduct)
        'Default to hiding everything
        Me.lblBarcodeLabel.Visible = False
        Me.lblBarcode.Visible = False
        Me.lblProductCodeLabel.Visible = True
        Me.lblProductCode.Visible = True

        If Not String.IsNullOrEmpty(strCode) Then
            Me.lblBarcode.Text = strCode
            Me.lblBarcodeLabel.Visible = True
            Me.lblBarcode.Visible = True
        End If
        Me.lblProductCodeLabel.Visible = False
        Me.lblProductCode.Visible = False
        Me.lblProductCode.Text = String.Empty

        If Not bBarcode Is Nothing Then
            Me.lblBarcode.Text = bBarcode.Barcode
            Me.lblBarcodeLabel.Visible = True
            Me.lblBarcode.Visible = True

            Me.lblProductCode.Text = bBarcode.ProductCode
            Me.lblProductCodeLabel.Visible = True
            Me.lblProductCode.Visible = True
        End If

        If Not pProduct Is Nothing Then
            Me.lblProductCode.Text = pProduct.ProductCode
            Me.lblProductCodeLabel.Visible = True
            Me.lblProductCode.Visible = True
        End If

        'If we don't have product info
        If pProduct Is Nothing Then
            Me.lblDescriptionLabel.Visible = False
            Me.lblDescription.Visible = False
            Me.lblStandardPriceLabel.Visible = False
            Me.lblStandardPrice.Visible = False
            Me.lblCurrentPriceLabel.Visible = False
            Me.lblCurrentPrice.Visible = False
            Me.lblPromoEndLabel.Visible = False
            Me.lblPromoEnd.Visible = False
            Me.lblConditionLabel.Visible = False
            Me.lblCondition.Visible = False
            Me.lblPriceFlagLabel.Visible = False
            Me.lblPriceFlag.Visible = False
            Me.lblInfoFlagsLabel.Visible = False
            Me.lblInfoFlags.Visible = False
            Me.lblDescription.Text = String.Empty
            Me.lblStandardPrice.Text = String.Empty
            Me.lblCurrentPrice.Text = String.Empty
            Me.lblPromoEnd.Text = String.Empty
            Me.lblCondition.Text = String.Empty
            Me.lblPriceFlag.Text = String.Empty
            Me.lblInfoFlags.Text = String.Empty

            ' Disposing and clearing the ticket makes UpdateLabelImage blank the preview and stops
            ' a stale product from printing.
            If Not Me.m_lLabel Is Nothing Then
                Me.m_lLabel.Dispose()
                Me.m_lLabel = Nothing
            End If
            Me.UpdateLabelImage()
        Else
            Me.lblDescription.Text = pProduct.Description
            ' "C2" formats as currency with two decimals in the current culture.
            Me.lblStandardPrice.Text = pProduct.StandardPrice.ToString("C2")
            ' CurrentPrice and PromoEndDate are nullable, and their rows are shown only when a
            ' value is present.
            If pProduct.CurrentPrice IsNot Nothing Then
                Me.lblCurrentPrice.Text = pProduct.CurrentPrice.Value.ToString("C2")
                Me.lblCurrentPrice.Visible = True
                Me.lblCurrentPriceLabel.Visible = True
            Else
                Me.lblCurrentPrice.Text = String.Empty
                Me.lblCurrentPrice.Visible = False
                Me.lblCurrentPriceLabel.Visible = False
            End If
            If pProduct.PromoEndDate IsNot Nothing Then
                Me.lblPromoEnd.Text = pProduct.PromoEndDate.Value.ToString("dd/MM/yyyy")
                Me.lblPromoEnd.Visible = True
                Me.lblPromoEndLabel.Visible = True
            Else
                Me.lblPromoEnd.Text = String.Empty
                Me.lblPromoEnd.Visible = False
                Me.lblPromoEndLabel.Visible = False
            End If
            Me.lblCondition.Text = pProduct.Condition
            Me.lblPriceFlag.Text = pProduct.PriceFlag
            Me.lblInfoFlags.Text = pProduct.InfoFlags

            ' An existing ticket is reused, with each field below overwritten for the new product.
            If Me.m_lLabel Is Nothing Then
                Me.m_lLabel = New Label
            End If
            Me.m_lLabel.StockCode = pProduct.ProductCode
            Me.m_lLabel.Description = pProduct.Description
            Me.m_lLabel.ConditionCode = pProduct.Condition
            Me.m_lLabel.Price = pProduct.StandardPrice
            Me.m_lLabel.InfoFlags = pProduct.InfoFlags
            ' Only the date part of now is kept, so the time of day is dropped.
            Me.m_lLabel.PrintDate = DateTime.Now.Date
            Me.lblDescriptionLabel.Visible = True
            Me.lblDescription.Visible = True
            Me.lblStandardPriceLabel.Visible = True
            Me.lblStandardPrice.Visible = True
            Me.lblConditionLabel.Visible = True
            Me.lblCondition.Visible = True
            Me.lblPriceFlagLabel.Visible = True
            Me.lblPriceFlag.Visible = True
            Me.lblInfoFlagsLabel.Visible = True
            Me.lblInfoFlags.Visible = True

            Me.UpdateLabelImage()
        End If
    End Sub

    Private Sub UpdateLabelImage()
        ' The old bitmap is taken before replacement and disposed only after bdLabel holds the new
        ' one, so the control never keeps a disposed image.
        Dim bmPrevious As Image = Me.bdLabel.Bitmap
        If Not Me.m_lLabel Is Nothing Then
            Me.bdLabel.Bitmap = Me.CreateLabelBitmap
        Else
            Me.bdLabel.Bitmap = Nothing
        End If

        If Not bmPrevious Is Nothing Then
            bmPrevious.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Scales the ticket image so its width equals bdLabel.MaxBitmapWidth while keeping the aspect
    ''' ratio; e.g. a 400x200 image with a maximum width of 240 gives a factor of 0.6 and a 240x120
    ''' result. m_lLabel must not be Nothing, which UpdateLabelImage checks before calling.
    ''' </summary>
    Private Function CreateLabelBitmap() As Bitmap
        With Me.m_lLabel
            Dim bmLabel As Bitmap = .GetLabelBitmap

            ' Scale the label to the display width
            Dim targetScalingFactor As Single = CType(Me.bdLabel.MaxBitmapWidth, Single) / CType(bmLabel.Width, Single)
            ' Calculate new width and height
            Dim fWidth As Single = bmLabel.Width * targetScalingFactor
            Dim fHeight As Single = bmLabel.Height * targetScalingFactor

            ' create a new image of the right size 
            Dim bmNew As New Bitmap(CInt(fWidth), CInt(fHeight), PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmNew)
                ' Drawing the whole source rectangle into the whole destination rectangle performs
                ' the resize.
                g.DrawImage(bmLabel, New Rectangle(0, 0, CInt(fWidth), CInt(fHeight)), New Rectangle(0, 0, bmLabel.Width, bmLabel.Height), GraphicsUnit.Pixel)
            End Using
            Return bmNew
        End With
    End Function

End Class
