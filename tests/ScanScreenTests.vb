''' <summary>
''' The scan screen's jobs, through the screens as frmMain shows and switches them.
''' </summary>
<Collection(ProgramCollection.NAME)>
Public Class ScanScreenTests
    Implements IDisposable

#Region "Variables"

    ''' <summary>
    ''' Set either by ShowScan or directly by a test that shows another screen first. Dispose closes
    ''' the form only when this was set.
    ''' </summary>
    Private m_frmMain As frmMain
    ''' <summary>
    ''' PRINTER_OUTPUT points here only inside PrintSendsTheLabelToThePrinter. Every other test,
    ''' PrintWithoutPrinterReportsAndGoesOn among them, runs without the variable.
    ''' </summary>
    Private m_strPrinterFile As String = Path.GetTempFileName()

    Public Sub New()
        ' A new clsSettings for each test makes the checks in
        ' OptionsAreSavedAndUsedByTheScanScreen hold: Print Barcode starts on and Disable Print
        ' starts off.
        Settings = New clsSettings
        ' The lookups below expect this shop's records: barcode 9300000000011 for product 4021,
        ' barcode 9300000000028 for PLU 7777, and product 5130, White Bread.
        StoreShop()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("PRINTER_OUTPUT", Nothing)
        File.Delete(m_strPrinterFile)
        ' Stays Nothing if a test fails before any screen is shown.
        If m_frmMain IsNot Nothing Then
            m_frmMain.Close()
            m_frmMain.Dispose()
        End If
    End Sub

    Private Function ShowScan() As ucScan
        Dim ucScreen As New ucScan
        ' Kept in the field so Dispose can close it.
        m_frmMain = ShowScreen(ucScreen)
        Return ucScreen
    End Function

#End Region

#Region "Jobs"

    <Fact>
    Public Sub ScannedBarcodeShowsItsProductAndLabel()
        Dim ucScreen As ucScan = ShowScan()

        ucScreen.OnBarcodeScanned("9300000000011")

        Assert.Equal("9300000000011", ucScreen.lblBarcode.Text)
        Assert.Equal("4021", ucScreen.lblProductCode.Text)
        Assert.Equal("Full Cream Milk 2L", ucScreen.lblDescription.Text)
        Assert.Equal("N", ucScreen.lblCondition.Text)
        ' Built with the current culture's currency format, so the test follows the culture
        ' instead of a fixed text.
        Assert.Equal(3.5D.ToString("C2"), ucScreen.lblStandardPrice.Text)
        Assert.Equal(2.99D.ToString("C2"), ucScreen.lblCurrentPrice.Text)
        Assert.Equal("31/12/2026", ucScreen.lblPromoEnd.Text)
        Assert.Equal("P", ucScreen.lblPriceFlag.Text)
        Assert.Equal("*", ucScreen.lblInfoFlags.Text)
        Assert.NotNull(ucScreen.bdLabel.Bitmap)
        Assert.True(ucScreen.butPrint.Enabled)
    End Sub

    <Fact>
    Public Sub TypedCodeIsLookedUpOnOK()
        Dim ucScreen As ucScan = ShowScan()

        Tap(ucScreen.ktBarcode)
        Assert.True(ucScreen.kKeypad.Visible)
        TypeText(ucScreen.kKeypad, "51307")
        ' Del drops the last digit: "51307" becomes "5130".
        Press(Key(ucScreen.kKeypad, "Del"))
        Assert.Equal("5130", ucScreen.ktBarcode.Text)
        ' OK looks up the code, then hides the keypad and empties the box, as asserted below.
        Press(Key(ucScreen.kKeypad, "OK"))

        Assert.Equal("White Bread", ucScreen.lblDescription.Text)
        Assert.False(ucScreen.kKeypad.Visible)
        Assert.Equal(String.Empty, ucScreen.ktBarcode.Text)

        Tap(ucScreen.ktBarcode)
        TypeText(ucScreen.kKeypad, "12")
        ' C empties the box and hides the keypad without any lookup.
        Press(Key(ucScreen.kKeypad, "C"))
        Assert.Equal(String.Empty, ucScreen.ktBarcode.Text)
        Assert.False(ucScreen.kKeypad.Visible)
    End Sub

    <Fact>
    Public Sub PrintSendsTheLabelToThePrinter()
        Dim ucScreen As ucScan = ShowScan()
        ' Set only after the screen is shown, but before printing, so the label's lines land in
        ' the temporary file.
        Environment.SetEnvironmentVariable("PRINTER_OUTPUT", m_strPrinterFile)
        ucScreen.OnBarcodeScanned("4021")

        ucScreen.butPrint.PerformClick()

        Dim astrLines() As String = File.ReadAllLines(m_strPrinterFile)
        ' The header is found by value because the setvar lines come before it.
        Dim intHeader As Integer = Array.IndexOf(astrLines, "! 0 200 200 190 1")
        Assert.Equal("ENCODING UTF-8", astrLines(0))
        Assert.True(intHeader > 0)
        Assert.Equal({"TONE 100", "SPEED 0", "PAGE-WIDTH 380"}, astrLines.Skip(intHeader + 1).Take(3))
        ' As in LabelTests, where a 10 by 2 bitmap gives "2 2 4 5", the fields are bytes a row,
        ' rows, x and y. So 48 bytes is 384 dots across, 190 rows high, at 0,0.
        Assert.StartsWith("EXPANDED-GRAPHICS 48 190 0 0 ", astrLines(intHeader + 4))
        Assert.Equal({"PRESENT-AT 30 0", "FORM", "PRINT"}, astrLines.Skip(intHeader + 5))
    End Sub

    <Fact>
    Public Sub OptionsAreSavedAndUsedByTheScanScreen()
        Dim ucOptionsScreen As New ucOptions
        m_frmMain = ShowScreen(ucOptionsScreen)
        Assert.True(ucOptionsScreen.chkPrintBarcode.Checked)
        Assert.False(ucOptionsScreen.chkDisablePrintButton.Checked)

        ucOptionsScreen.chkDisablePrintButton.Checked = True
        ucOptionsScreen.butClose.PerformClick()
        ' Lets the close finish and switch frmMain back to the scan screen.
        Pump(100)

        Assert.True(clsSettings.LoadSettings().PrintingDisablePrintButton)
        Dim ucScreen As ucScan = Assert.IsType(Of ucScan)(CurrentScreen(m_frmMain))
        ucScreen.OnBarcodeScanned("4021")
        Assert.Equal("Full Cream Milk 2L", ucScreen.lblDescription.Text)
        Assert.False(ucScreen.butPrint.Enabled)
    End Sub

#End Region

#Region "Rules"

    ''' <summary>
    ''' A barcode is looked up before a PLU; what neither knows, or a barcode whose PLU has no product,
    ''' fails with its own message and leaves Print off.
    ''' </summary>
    <Fact>
    Public Sub LookupTriesBarcodeThenPLUAndReportsWhatIsMissing()
        Dim ucScreen As ucScan = ShowScan()
        ' 5130 is also White Bread's product code. Getting 4021 back therefore shows the barcode
        ' table is tried first.
        DbBarcode.ImportRecords(New List(Of DbBarcode) From {NewBarcode("5130", "4021")})

        ucScreen.OnBarcodeScanned("5130")
        Assert.Equal("4021", ucScreen.lblProductCode.Text)

        ' CloseDialogs returns the texts of the dialogs it closed while the action ran.
        Dim lstShown As List(Of String) = CloseDialogs(Sub() ucScreen.OnBarcodeScanned("1234"))
        Assert.Equal({"Not Found", "Item not found. Please enter PLU or barcode, or check in Pronto."}, lstShown)
        Assert.False(ucScreen.butPrint.Enabled)
        Assert.Null(ucScreen.bdLabel.Bitmap)

        ' The barcode resolves to PLU 7777, which has no product. The code is still shown, but
        ' Print stays off.
        lstShown = CloseDialogs(Sub() ucScreen.OnBarcodeScanned("9300000000028"))
        Assert.Equal({"Not Found", "PLU not found. Please check item in Pronto."}, lstShown)
        Assert.Equal("7777", ucScreen.lblProductCode.Text)
        Assert.False(ucScreen.butPrint.Enabled)
    End Sub

    <Fact>
    Public Sub PrintWithoutPrinterReportsAndGoesOn()
        Dim ucScreen As ucScan = ShowScan()
        ucScreen.OnBarcodeScanned("4021")

        ' With no PRINTER_OUTPUT set, printing fails with one "Print" dialog, and the button stays
        ' enabled.
        Dim lstShown As List(Of String) = CloseDialogs(Sub() ucScreen.butPrint.PerformClick())

        Assert.Equal({"Print"}, lstShown)
        Assert.True(ucScreen.butPrint.Enabled)
    End Sub

#End Region

End Class
