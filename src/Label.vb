' Renders a price label into a 24-bit bitmap and sends it to a LabelPrinter. Each property setter
' discards the cached bitmap when its value actually changes. GetLabelBitmap then redraws lazily
' from the current fields and the layout values in Settings, so Print, which calls it, sends the
' current image. CreateLabelBitmap lays out the price from right to left, a stock line along the
' bottom, a wrapped description and a vertical barcode, with MeasureStringWrapped supplying the
' wrapped description height. Dispose releases the cached bitmap.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Public Class Label
  Implements IDisposable

  Private Const PRICE_CHAR_WIDTH As Single = 0.24

  ''' <summary>
  ''' Splits a price into whole dollars and two-digit cents so the parts can be drawn in different
  ''' font sizes; zero cents are left out of the text.
  ''' </summary>
  Private Class PriceDetails
    Public Price As Decimal
    Public Dollars As Integer
    Public Cents As Integer

    Public Sub New(decPrice As Decimal)
      ' Decimal.Round uses banker's rounding by default, so 2.345 becomes 2.34 and 2.355 becomes
      ' 2.36. For 999.99, Dollars is 999 and Cents is Int(0.99 * 100) = 99.
      Price = Decimal.Round(decPrice, 2)
      Dollars = CInt(Int(Price))
      Cents = CInt(Int((Price - Dollars) * 100))
    End Sub

    Public ReadOnly Property DollarsText() As String
      Get
        ' Cents is tested as a Boolean, true for any nonzero value, so 999.99 gives "999." here
        ' while 12.00 gives "12" with no trailing point.
        If Cents Then Return Dollars.ToString() & "."
        Return Dollars.ToString()
      End Get
    End Property

    Public ReadOnly Property CentsText() As String
      Get
        ' The "00" format pads single digits, so 4.05 yields "05"; an empty result tells
        ' CreateLabelBitmap to skip drawing cents.
        If Cents Then Return Cents.ToString("00")
        Return String.Empty
      End Get
    End Property
  End Class


  ''' <summary>
  ''' These initial values let a new Label render a complete bitmap before any property is set.
  ''' </summary>
  Private m_strStockCode As String = "123456"
  Private m_strDescription As String = "Product description goes here."
  Private m_strConditionCode As String = "O"
  Private m_decPrice As Decimal = 999.99D
  Private m_strInfoFlags As String = "*"
  Private m_dtPrintDate As Date = DateTime.Now.Date
  Private m_intStockLineSeparatorWidth As Integer = 20
  ''' <summary>
  ''' Cached rendering owned by this Label; it is disposed and cleared whenever a property changes
  ''' or the Label is disposed, so a bitmap obtained earlier from GetLabelBitmap becomes unusable
  ''' after that.
  ''' </summary>
  Private m_bLabelBitmap As Bitmap
  Private m_blnDisposed As Boolean

  Public Property StockCode() As String
    Get
      Return m_strStockCode
    End Get
    Set(value As String)
      ' The cache is invalidated only when the value differs, so reassigning the same stock code
      ' keeps the existing bitmap; the other setters follow the same pattern.
      If m_strStockCode <> value Then
        m_strStockCode = value
        If m_bLabelBitmap IsNot Nothing Then
          m_bLabelBitmap.Dispose()
          m_bLabelBitmap = Nothing
        End If
      End If
    End Set
  End Property

  Public Property Description() As String
    Get
      Return m_strDescription
    End Get
    Set(value As String)
      If m_strDescription <> value Then
        m_strDescription = value
        If m_bLabelBitmap IsNot Nothing Then
          m_bLabelBitmap.Dispose()
          m_bLabelBitmap = Nothing
        End If
      End If
    End Set
  End Property

  Public Property ConditionCode() As String
    Get
      Return m_strConditionCode
    End Get
    Set(value As String)
      If m_strConditionCode <> value Then
        m_strConditionCode = value
        If m_bLabelBitmap IsNot Nothing Then
          m_bLabelBitmap.Dispose()
          m_bLabelBitmap = Nothing
        End If
      End If
    End Set
  End Property

  Public Property Price() As Decimal
    Get
      Return m_decPrice
    End Get
    Set(value As Decimal)
      If m_decPrice <> value Then
        m_decPrice = value
        If m_bLabelBitmap IsNot Nothing Then
          m_bLabelBitmap.Dispose()
          m_bLabelBitmap = Nothing
        End If
      End If
    End Set
  End Property

  Public Property InfoFlags() As String
    Get
      Return m_strInfoFlags
    End Get
    Set(value As String)
      If m_strInfoFlags <> value Then
        m_strInfoFlags = value
        If m_bLabelBitmap IsNot Nothing Then
          m_bLabelBitmap.Dispose()
          m_bLabelBitmap = Nothing
        End If
      End If
    End Set
  End Property

  Public Property PrintDate() As DateTime
    Get
      Return m_dtPrintDate
    End Get
    Set(value As DateTime)
      ' Only the date part is stored and compared, so setting a different time on the same day
      ' leaves the cached bitmap in place.
      If m_dtPrintDate <> value.Date Then
        m_dtPrintDate = value.Date
        If m_bLabelBitmap IsNot Nothing Then
          m_bLabelBitmap.Dispose()
          m_bLabelBitmap = Nothing
        End If
      End If
    End Set
  End Property

  Public Property StockLineSeparatorWidth() As Integer
    Get
      Return m_intStockLineSeparatorWidth
    End Get
    Set(value As Integer)
      If m_intStockLineSeparatorWidth <> value Then
        m_intStockLineSeparatorWidth = value
        If m_bLabelBitmap IsNot Nothing Then
          m_bLabelBitmap.Dispose()
          m_bLabelBitmap = Nothing
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Each call creates and opens a new LabelPrinter and sends one label holding the whole bitmap at
  ''' the origin, in the order Open, BeginLabel, DrawBitmap, EndLabel, Close.
  ''' </summary>
  Public Sub Print()
    Dim lpPrinter As New LabelPrinter()
    lpPrinter.Open()
    lpPrinter.BeginLabel()
    lpPrinter.DrawBitmap(GetLabelBitmap(), 0, 0)
    lpPrinter.EndLabel()
    lpPrinter.Close()
  End Sub

  ''' <summary>
  ''' Builds the bitmap at the label size from Settings only when no cached one exists; the returned
  ''' instance stays owned by this Label, and disposing it would leave a disposed bitmap in the
  ''' cache.
  ''' </summary>
  Public Function GetLabelBitmap() As Bitmap
    If m_bLabelBitmap Is Nothing Then
      m_bLabelBitmap = CreateLabelBitmap(Settings.LabelWidthDots, Settings.LabelHeightDots)
    End If
    Return m_bLabelBitmap
  End Function

  Private Function CreateLabelBitmap(intWidth As Integer, intHeight As Integer) As Bitmap
    Dim bBitmap As New Bitmap(intWidth, intHeight, PixelFormat.Format24bppRgb)

    Dim pdPrice As New PriceDetails(m_decPrice)

    Dim sngWidth As Single = intWidth
    Dim sngHeight As Single = intHeight

    Dim dRectF As RectangleF
    Dim sngPriceLineHeight As Single
    Dim szSize As SizeF
    Dim intLeft As Integer
    Dim intTop As Integer

    Using gGraphics As Graphics = Graphics.FromImage(bBitmap)
      Using penBlack As New Pen(Color.Black)
        Using sbBlack As New SolidBrush(Color.Black)
          Using fStockCodeFont As New Font(FontFamily.GenericSansSerif, Settings.LabelCodeFontSize, FontStyle.Regular)
            Using fDescriptionFont As New Font(FontFamily.GenericSansSerif, Settings.LabelDescriptionFontSize, FontStyle.Regular)
              Using fPriceFont As New Font(FontFamily.GenericSansSerif, Settings.LabelPriceFontSize, FontStyle.Bold)
                Using fCentsFont As New Font(FontFamily.GenericSansSerif, CSng(Settings.LabelPriceFontSize * 0.5), FontStyle.Bold)
                  ' One line height in the price font serves as the top offset for cents, dollars
                  ' and the dollar sign, so all three share a top edge centred on the label, and
                  ' the half-size cents and sign sit raised beside the dollars.
                  sngPriceLineHeight = gGraphics.MeasureString("#", fPriceFont).Height

                  gGraphics.Clear(Color.White)

                  ' The price is laid out from the right edge leftward: each part is drawn ending
                  ' at sngWidth, then sngWidth shrinks by the part's measured width. Length is
                  ' tested as a Boolean, so a nonzero length draws cents.
                  If pdPrice.CentsText.Length Then
                    szSize = gGraphics.MeasureString(pdPrice.CentsText, fCentsFont)
                    gGraphics.DrawString(pdPrice.CentsText, fCentsFont, sbBlack, sngWidth - szSize.Width, (intHeight - sngPriceLineHeight) / 2)
                    sngWidth -= szSize.Width
                  End If

                  szSize = gGraphics.MeasureString(pdPrice.DollarsText, fPriceFont)
                  gGraphics.DrawString(pdPrice.DollarsText, fPriceFont, sbBlack, sngWidth - szSize.Width, (intHeight - sngPriceLineHeight) / 2)
                  sngWidth -= szSize.Width

                  szSize = gGraphics.MeasureString("$", fCentsFont)
                  gGraphics.DrawString("$", fCentsFont, sbBlack, sngWidth - szSize.Width, (intHeight - sngPriceLineHeight) / 2)
                  sngWidth -= szSize.Width

                  ' Removes the barcode strip and its margin on the left, leaving sngWidth as the
                  ' free width between barcode and price; with the default 20-dot barcode and
                  ' 5-dot margin, 25 dots are removed.
                  sngWidth -= Settings.LabelBarcodeSize + Settings.LabelBarcodeMargin

                  ' One line of the stock-code font is reserved at the bottom, so sngHeight then
                  ' covers only the area above the stock line, where the description is centred.
                  szSize = gGraphics.MeasureString("M", fStockCodeFont)
                  sngHeight -= szSize.Height

                  ' The stock line starts just right of the barcode, at 25 dots with the default
                  ' settings.
                  intLeft = Settings.LabelBarcodeSize + Settings.LabelBarcodeMargin
                  intTop = CInt(intHeight - szSize.Height)

                  ' Each stock-line field gets a fixed slot sized by a run of M characters (six
                  ' for the stock code, one for the condition code, eight for the yyyyMMdd date)
                  ' plus the separator width. intLeft advances even when a field is not printed,
                  ' so later fields keep their positions whichever options are on. Adding a Single
                  ' to the Integer intLeft rounds the result.
                  szSize = gGraphics.MeasureString("MMMMMM", fStockCodeFont)
                  If Settings.PrintingPrintDetails Then
                    dRectF = New RectangleF(intLeft, intTop, sngWidth, szSize.Height)
                    gGraphics.DrawString(m_strStockCode, fStockCodeFont, sbBlack, dRectF)
                  End If
                  intLeft += szSize.Width + m_intStockLineSeparatorWidth

                  szSize = gGraphics.MeasureString("M", fStockCodeFont)
                  If Settings.PrintingPrintDetails Then
                    dRectF = New RectangleF(intLeft, intTop, sngWidth, szSize.Height)
                    gGraphics.DrawString(m_strConditionCode, fStockCodeFont, sbBlack, dRectF)
                  End If
                  intLeft += szSize.Width + m_intStockLineSeparatorWidth

                  szSize = gGraphics.MeasureString("MMMMMMMM", fStockCodeFont)
                  If Settings.PrintingPrintDate Then
                    dRectF = New RectangleF(intLeft, intTop, sngWidth, szSize.Height)
                    gGraphics.DrawString(m_dtPrintDate.ToString("yyyyMMdd"), fStockCodeFont, sbBlack, dRectF)
                  End If
                  intLeft += szSize.Width + m_intStockLineSeparatorWidth

                  ' The info flags take the last slot; szSize still holds the date-slot
                  ' measurement, whose height is the line height of the same font.
                  If Settings.PrintingPrintDetails Then
                    dRectF = New RectangleF(intLeft, intTop, sngWidth, szSize.Height)
                    gGraphics.DrawString(m_strInfoFlags, fStockCodeFont, sbBlack, dRectF)
                  End If

                  ' The description wraps at the smaller of the free width and
                  ' LabelDescriptionWidth, which is 296 dots by default.
                  If sngWidth > Settings.LabelDescriptionWidth Then sngWidth = Settings.LabelDescriptionWidth
                  ' The full wrapped height is needed so that multi-line descriptions are centred
                  ' vertically rather than only their first line.
                  szSize = MeasureStringWrapped.Measure(gGraphics, m_strDescription, fDescriptionFont, sngWidth)
                  Using sfFormat As New StringFormat()
                    sfFormat.Alignment = StringAlignment.Center
                    ' The rectangle starts right of the barcode, is as wide as the measured text,
                    ' and is centred vertically in the area above the stock line, with each
                    ' wrapped line centred horizontally within it.
                    dRectF = New RectangleF(Settings.LabelBarcodeSize + Settings.LabelBarcodeMargin, (sngHeight - szSize.Height) / 2, szSize.Width, szSize.Height)
                    gGraphics.DrawString(m_strDescription, fDescriptionFont, sbBlack, dRectF, sfFormat)
                  End Using

                  If Settings.PrintingPrintBarcode Then
                    ' The barcode is built from the stock code at the configured width and drawn
                    ' at the left edge, centred vertically; Int truncates a half-dot offset.
                    Using bcBitmap As Bitmap = BarcodeCODE128.CompileBarcodeBitmapVertical(m_strStockCode, Settings.LabelBarcodeSize, intHeight)
                      gGraphics.DrawImage(bcBitmap, 0, CInt(Int((intHeight - bcBitmap.Height) / 2)))
                    End Using
                  End If
                End Using
              End Using
            End Using
          End Using
        End Using
      End Using
    End Using

    ' GetLabelBitmap stores this new bitmap as the cache.
    Return bBitmap
  End Function

  ''' <summary>
  ''' Private class used to measure strings that wrap (when there is not enough horizontal space to draw the full string).
  ''' </summary>
  Private Class MeasureStringWrapped
    ' draw text uses rect and returns rect
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure CFRect
      ''' <summary>
      ''' Sequential layout matches the Win32 RECT structure so it can be marshalled by reference
      ''' into DrawText.
      ''' </summary>
      Public Left As Int32
      Public Top As Int32
      Public Right As Int32
      Public Bottom As Int32
    End Structure

    ' draw string parameters
    Private Const DT_CALCRECT As Int32 = &H400
    Private Const DT_WORDBREAK As Int32 = &H10

    ' API declares
    <DllImport("coredll", EntryPoint:="DrawText")> _
    Private Shared Function DrawText(ByVal hdc As IntPtr, ByVal lpStr As String, _
      ByVal nCount As Int32, ByRef lpRect As CFRect, _
      ByVal wFormat As Int32) As Int32
    End Function

    <DllImport("coredll", EntryPoint:="SelectObject")> _
    Private Shared Function SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Measures the dimensions of a string when drawn limited at the specified width. 
    ''' This is useful because Compact Framework does not actually measure the height 
    ''' correctly, ignoring the height when a string needs to be wrapped to meet the width 
    ''' constrant and only measuring one line even if the string is wrapped. 
    ''' </summary>
    Public Shared Function Measure(gGraphics As Graphics, strString As String, fFont As Font, sngWidth As Single) As SizeF
      ' Only the Compact Framework lacks a wrapping MeasureString, and only Windows CE has coredll.
      If Environment.OSVersion.Platform <> PlatformID.WinCE Then Return gGraphics.MeasureString(strString, fFont, CInt(sngWidth))

      ' constant params
      Const UnlimitedHeight As Int32 = Int32.MaxValue

      ' draw rectangle
      Dim lpRect As New CFRect()

      ' formatting
      Dim dwFormat As Int32 = DT_WORDBREAK Or DT_CALCRECT

      ' set width and height
      ' the height could also realisitically be used to limit 
      lpRect.Left = 0
      lpRect.Top = 0
      ' The width is fixed and the bottom set to Int32.MaxValue so that DrawText with DT_CALCRECT
      ' wraps lines at that width, draws nothing, and lowers Bottom to the height the wrapped text
      ' needs.
      lpRect.Right = CInt(sngWidth)
      lpRect.Bottom = UnlimitedHeight

      ' create a new hdc and hfont from GDI (per documentation for DrawString)
      Dim hDC As IntPtr = gGraphics.GetHdc()
      ' SelectObject returns the font previously selected in the DC, which is kept so it can be
      ' selected back after measuring; GetHdc must be matched by ReleaseHdc before the Graphics
      ' object is used again.
      Dim hFont As IntPtr = SelectObject(hDC, fFont.ToHfont())

      ' draw the text (using the GDI directly for word wrapping), measuring the height
      DrawText(hDC, strString, strString.Length, lpRect, dwFormat)

      ' remove the new hFont
      SelectObject(hDC, hFont)

      ' release the hDC back to use by GDI+
      gGraphics.ReleaseHdc(hDC)

      ' size this object is to be returned
      Return New SizeF(lpRect.Right - lpRect.Left, lpRect.Bottom - lpRect.Top)
    End Function


  End Class

  ''' <summary>
  ''' The cached bitmap is released only when called from Dispose(); the flag is set on either path,
  ''' so repeated calls do nothing further.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not m_blnDisposed Then
      If disposing Then
        ' Dispose managed resources here
        If m_bLabelBitmap IsNot Nothing Then
          m_bLabelBitmap.Dispose()
          m_bLabelBitmap = Nothing
        End If
      End If
    End If
    m_blnDisposed = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    ' Instruct the Garbage collector that the object has been already Dispose of and that its finalize need not be called.
    GC.SuppressFinalize(Me)
  End Sub

End Class
