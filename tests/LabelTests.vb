Imports System.Reflection

''' <summary>
''' The rules behind a printed ticket: the price text, the Code 128 strip and the printer's lines.
''' </summary>
<Collection(ProgramCollection.NAME)>
Public Class LabelTests
    Implements IDisposable

#Region "Variables"

    Private m_strPrinterFile As String = Path.GetTempFileName()

    Public Sub New()
        Settings = New clsSettings
        Environment.SetEnvironmentVariable("PRINTER_OUTPUT", m_strPrinterFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("PRINTER_OUTPUT", Nothing)
        File.Delete(m_strPrinterFile)
    End Sub

#End Region

#Region "Price"

    ''' <summary>
    ''' Cents print only when there are some, so a whole-dollar price has no decimal point.
    ''' </summary>
    <Theory>
    <InlineData("12.5", "12.", "50")>
    <InlineData("7", "7", "")>
    <InlineData("0.05", "0.", "05")>
    Public Sub PriceTextSplitsDollarsAndCents(strPrice As String, strDollars As String, strCents As String)
        Dim tDetails As Type = GetType(Label).GetNestedType("PriceDetails", BindingFlags.NonPublic)
        Dim objDetails As Object = Activator.CreateInstance(tDetails, Decimal.Parse(strPrice, Globalization.CultureInfo.InvariantCulture))

        Assert.Equal(strDollars, tDetails.GetProperty("DollarsText").GetValue(objDetails))
        Assert.Equal(strCents, tDetails.GetProperty("CentsText").GetValue(objDetails))
    End Sub

    ''' <summary>
    ''' Without Print Barcode the strip at the left edge stays white; a label lower than the code's
    ''' 57 modules still gets its strip.
    ''' </summary>
    <Fact>
    Public Sub BarcodeStripFollowsTheSetting()
        Using lLabel As New Label With {.StockCode = "4021"}
            Assert.True(CountDark(lLabel.GetLabelBitmap(), Settings.LabelBarcodeSize) > 0)
        End Using

        Settings.LabelHeightDots = 50
        Using lLabel As New Label With {.StockCode = "4021"}
            Assert.True(CountDark(lLabel.GetLabelBitmap(), Settings.LabelBarcodeSize) > 0)
        End Using

        Settings.PrintingPrintBarcode = False
        Using lLabel As New Label With {.StockCode = "4021"}
            Assert.Equal(0, CountDark(lLabel.GetLabelBitmap(), Settings.LabelBarcodeSize))
        End Using
    End Sub

    Private Function CountDark(bBitmap As Bitmap, intWidth As Integer) As Integer
        Dim intCount As Integer

        For intX As Integer = 0 To intWidth - 1
            For intY As Integer = 0 To bBitmap.Height - 1
                If bBitmap.GetPixel(intX, intY).GetBrightness() < 0.5 Then intCount += 1
            Next
        Next

        Return intCount
    End Function

#End Region

#Region "Code 128"

    ''' <summary>
    ''' Bar and space widths from the Code 128 symbol table, by symbol value.
    ''' </summary>
    Private Shared ReadOnly ms_dicPatterns As New Dictionary(Of Integer, String) From {
        {12, "112232"}, {14, "122231"}, {19, "221132"}, {33, "111323"}, {34, "131123"}, {65, "121124"},
        {99, "113141"}, {100, "114131"}, {102, "411131"}, {104, "211214"}, {105, "211232"}, {106, "2331112"}}

    ''' <summary>
    ''' Digit pairs go in Code C, letters in Code B; the checksum weighs each symbol by its position.
    ''' </summary>
    <Theory>
    <InlineData("12", New Integer() {105, 12, 14, 106})>
    <InlineData("AB1234", New Integer() {104, 33, 34, 99, 12, 34, 102, 106})>
    <InlineData("123", New Integer() {105, 12, 100, 19, 65, 106})>
    Public Sub CodeIsEncodedWithItsChecksum(strCode As String, aintSymbols() As Integer)
        Dim sbExpected As New Text.StringBuilder
        Dim blnBar As Boolean = True

        For Each intSymbol As Integer In aintSymbols
            For Each cWidth As Char In ms_dicPatterns(intSymbol)
                sbExpected.Append(If(blnBar, "1"c, "0"c), CInt(Val(cWidth)))
                blnBar = Not blnBar
            Next
        Next

        Assert.Equal(sbExpected.ToString(), String.Concat(BarcodeCODE128.CompileBarcode(strCode).Select(Function(bytModule) If(bytModule <> 0, "1", "0"))))
    End Sub

#End Region

#Region "Printer"

    <Fact>
    Public Sub CommandLinesJoinTheirValuesWithSpaces()
        Dim lpPrinter As New LabelPrinter
        lpPrinter.Open()
        lpPrinter.BeginLabel()
        lpPrinter.EndLabel()
        lpPrinter.Close()

        Assert.Equal({"ENCODING UTF-8", "! U1 setvar ""media.sense_mode"" ""bar""", "! U1 setvar ""media.type"" ""label""", "! U1 setvar ""power.inactivity_timeout"" ""0""",
                      "IN-DOTS", "! 0 200 200 190 1", "TONE 100", "SPEED 0", "PAGE-WIDTH 380", "PRESENT-AT 30 0", "FORM", "PRINT"}, File.ReadAllLines(m_strPrinterFile))
    End Sub

    ''' <summary>
    ''' Each row is padded to whole bytes, first pixel in the top bit, dark pixels set.
    ''' </summary>
    <Fact>
    Public Sub BitmapRowsBecomeHexBytes()
        Dim lpPrinter As New LabelPrinter

        Using bBitmap As New Bitmap(10, 2)
            Using gGraphics As Graphics = Graphics.FromImage(bBitmap)
                gGraphics.Clear(Color.White)
            End Using
            For Each intX As Integer In {0, 2, 3, 9}
                bBitmap.SetPixel(intX, 0, Color.Black)
            Next
            bBitmap.SetPixel(7, 1, Color.Black)

            lpPrinter.Open()
            lpPrinter.DrawBitmap(bBitmap, 4, 5)
            lpPrinter.Close()
        End Using

        Assert.Equal("EXPANDED-GRAPHICS 2 2 4 5 B0400100", File.ReadAllLines(m_strPrinterFile).Last())
    End Sub

#End Region

End Class
