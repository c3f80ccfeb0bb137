' Drives a Bluetooth label printer by sending text command lines, each encoded as UTF-8 and ended
' with CR LF. Open connects and sends setup lines. A label is then built by BeginLabel, any number
' of drawing calls, and EndLabel, which sends the print commands. Each drawing method goes through
' Command, which joins a keyword and its parameters with spaces, and then through Write, so each
' needs an open connection. DrawBitmap turns a bitmap into hex text of one-bit pixels using the
' nested BitBuffer.
Imports ZSDK_API.Comm
Imports System.Text
Public Class LabelPrinter
    Private Const PRINT_HEAD_WIDTH_DOTS As Integer = 576
    Private Const SENSE_MODE As String = "bar"

    Private m_bpcConnection As BluetoothPrinterConnection
    ''' <summary>
    ''' This encoding must agree with the ENCODING UTF-8 line that Open sends.
    ''' </summary>
    Private m_eEncoding As Encoding = New UTF8Encoding(False)
    ''' <summary>
    ''' Packs bits into bytes, most significant bit first, and appends each finished byte as two
    ''' uppercase hex digits, e.g. pushing 1, 0, 1 and then calling Align gives "A0".
    ''' m_intOutOrValue is the mask for the next bit and goes back to &amp;H80 after each byte.
    ''' </summary>
    Private Class BitBuffer
        Private m_intOutByte As Integer
        Private m_intOutOrValue As Integer = &H80
        Private m_sbOutput As New StringBuilder

        Public ReadOnly Property Data As String
            Get
                Return m_sbOutput.ToString()
            End Get
        End Property

        Public Sub PushBit(ByVal blnBit As Boolean)
            If blnBit Then m_intOutByte = m_intOutByte Or m_intOutOrValue
            m_intOutOrValue = m_intOutOrValue >> 1

            If m_intOutOrValue = 0 Then
                m_sbOutput.Append(m_intOutByte.ToString("X2"))
                m_intOutByte = 0
                m_intOutOrValue = &H80
            End If
        End Sub

        ''' <summary>
        ''' Pads a partly filled byte with zero bits and flushes it. Right after a full byte it does
        ''' nothing, so each row ends on a byte boundary.
        ''' </summary>
        Public Sub Align()
            If m_intOutOrValue < &H80 Then
                m_sbOutput.Append(m_intOutByte.ToString("X2"))
                m_intOutByte = 0
                m_intOutOrValue = &H80
            End If
        End Sub
    End Class

#Region "Printer Control Functions"
    Public Sub Open()
        If m_bpcConnection Is Nothing Then
            ' The field is set only once the connection is open, so an Open that failed is tried
            ' again in full.
            Dim bpcConnection As New BluetoothPrinterConnection(Settings.LabelPrinterMac)
            bpcConnection.Open()
            m_bpcConnection = bpcConnection

            ' These setup lines are sent only when a connection is made, not on later calls while
            ' it stays open.
            Me.Write("ENCODING UTF-8")
            Me.Write("! U1 setvar ""media.sense_mode"" """ & SENSE_MODE & """")
            Me.Write("! U1 setvar ""media.type"" ""label""")
            Me.Write("! U1 setvar ""power.inactivity_timeout"" ""0""")
        End If

    End Sub

    ''' <summary>
    ''' Clearing the field lets a later Open reconnect and resend the setup lines.
    ''' </summary>
    Public Sub Close()
        If Not m_bpcConnection Is Nothing Then
            m_bpcConnection.Close()
            m_bpcConnection = Nothing
        End If
    End Sub

    Public Sub Calibrate()
        ' This is sent as one raw line, outside the BeginLabel and EndLabel framing.
        Me.Write("~jc^xa^jus^xz")
    End Sub

    Public Sub BeginLabel()
        Me.Command("IN-DOTS")

        ' The label header carries offset 0, the two resolutions, the label height in dots and a
        ' count of 1, all taken from Settings.
        Me.Command("!", "0", CStr(Settings.LabelPrinterDpiX), CStr(Settings.LabelPrinterDpiY), CStr(Settings.LabelHeightDots), "1")
        Me.Command("TONE", CStr(Settings.LabelPrinterTone))
        Me.Command("SPEED", CStr(Settings.LabelPrinterSpeed))
        Me.Command("PAGE-WIDTH", CStr(Settings.LabelWidthDots))
    End Sub

    ''' <summary>
    ''' This must follow BeginLabel and the drawing calls, since PRINT ends the label that the
    ''' header started.
    ''' </summary>
    Public Sub EndLabel()
        Me.Command("PRESENT-AT", CStr(Settings.LabelTearOffDistance), "0")
        Me.Command("FORM")
        Me.Command("PRINT")
    End Sub
#End Region

#Region "Drawing Functions"
    Public Sub DrawText(ByVal strText As String, ByVal intX As Integer, ByVal intY As Integer, ByVal intFont As Integer, ByVal intSize As Integer)
        Me.Command("TEXT", CStr(intFont), CStr(intSize), CStr(intX), CStr(intY), strText)
    End Sub

    Public Sub DrawTextMultiline(ByVal lstLines As List(Of String), ByVal intX As Integer, ByVal intY As Integer, ByVal intFont As Integer, ByVal intSize As Integer, ByVal intLineHeight As Integer)
        Dim strLine As String

        ' Each list item is written as its own line between the MULTILINE header and ENDMULTILINE,
        ' without joining or escaping.
        Me.Command("MULTILINE", CStr(intLineHeight))
        Me.Command("TEXT", CStr(intFont), CStr(intSize), CStr(intX), CStr(intY))

        For Each strLine In lstLines
            Me.Write(strLine)
        Next strLine

        Me.Command("ENDMULTILINE")
    End Sub

    Public Sub DrawTextToLeft(ByVal strText As String, ByVal intX As Integer, ByVal intY As Integer, ByVal intFont As Integer, ByVal intSize As Integer)
        ' RIGHT stays in force until LEFT is sent, so the closing LEFT restores the default for
        ' later commands.
        Me.Command("RIGHT")
        Me.Command("TEXT", CStr(intFont), CStr(intSize), CStr(intX), CStr(intY), strText)
        Me.Command("LEFT")
    End Sub

    Public Sub DrawTextFit(ByVal strText As String, ByVal rRect As Rectangle)
        Me.Command("STF", "PLL_LAT.CSF", CStr(rRect.Width), CStr(rRect.Height), CStr(rRect.Left), CStr(rRect.Top), strText)
    End Sub

    Public Sub DrawBarcode(ByVal strBarcode As String, ByVal strType As String, ByVal rRect As Rectangle, ByVal intRatio As Integer)
        ' Each barcode method sets BARCODE-TEXT itself, so its output does not depend on the
        ' setting left by an earlier call.
        Me.Command("BARCODE-TEXT", "OFF")
        Me.Command("BARCODE", strType, CStr(rRect.Width), CStr(intRatio), CStr(rRect.Height), CStr(rRect.Left), CStr(rRect.Top), strBarcode)
    End Sub

    Public Sub DrawBarcodeWithText(ByVal strBarcode As String, ByVal strType As String, ByVal rRect As Rectangle, ByVal intRatio As Integer)
        Me.Command("BARCODE-TEXT", "7", "0", "5")
        Me.Command("BARCODE", strType, CStr(rRect.Width), CStr(intRatio), CStr(rRect.Height), CStr(rRect.Left), CStr(rRect.Top), strBarcode)
    End Sub


    Public Sub DrawRectangle(ByVal rRect As Rectangle, ByVal intLineWidth As Integer)
        ' Right and Bottom are Left + Width and Top + Height, e.g. a rectangle of (10, 20, 100,
        ' 50) sends BOX 10 20 110 70.
        Me.Command("BOX", CStr(rRect.Left), CStr(rRect.Top), CStr(rRect.Right), CStr(rRect.Bottom), CStr(intLineWidth))
    End Sub

    Public Sub DrawLine(ByVal pPoint1 As Point, ByVal pPoint2 As Point)
        Me.Command("LINE", CStr(pPoint1.X), CStr(pPoint1.Y), CStr(pPoint2.X), CStr(pPoint2.Y))
    End Sub

    Public Sub InvertRegion(ByVal rRect As Rectangle)
        Me.Command("INVERSE-LINE", CStr(rRect.Left), CStr(rRect.Top), CStr(rRect.Right), CStr(rRect.Bottom))
    End Sub

    Public Sub UnderLineOn()
        Me.Command("UNDERLINE", "ON")
    End Sub

    Public Sub UnderLineOff()
        Me.Command("UNDERLINE", "OFF")
    End Sub

    Public Sub BeginDrawConcatText(ByVal intX As Integer, ByVal intY As Integer)
        Me.Command("CONCAT", CStr(intX), CStr(intY))
    End Sub

    Public Sub BeginDrawConcatTextToLeft(ByVal intX As Integer, ByVal intY As Integer)
        ' This pairs with EndDrawConcatText, which sends LEFT after ENDCONCAT in either case.
        Me.Command("RIGHT")
        Me.Command("CONCAT", CStr(intX), CStr(intY))
    End Sub

    Public Sub ContinueDrawConcatText(ByVal strText As String, ByVal intFont As Integer, ByVal intSize As Integer, ByVal intOffset As Integer)
        ' A CONCAT body line has no keyword, so the font is its first token. Call this only
        ' between a Begin call and EndDrawConcatText.
        Me.Command(CStr(intFont), CStr(intSize), CStr(intOffset), strText)
    End Sub

    Public Sub EndDrawConcatText()
        Me.Command("ENDCONCAT")
        Me.Command("LEFT")
    End Sub
#End Region

    Public Sub DrawBitmap(ByVal bBitmap As Bitmap, ByVal intX As Integer, ByVal intY As Integer)
        Dim intByteCount As Integer
        Dim abyBytes() As Byte
        Dim abyLine() As Byte
        Dim intRow As Integer
        Dim intColumn As Integer
        Dim biTarget As BitBuffer
        Dim bdLockData As System.Drawing.Imaging.BitmapData
        Dim intLineOffset As Integer
        Dim iptrLineStart As IntPtr

        ' This is the number of bytes per row, rounded up, e.g. width 10 gives Int(17 / 8) = 2, so
        ' the last six bits of each row are padding.
        intByteCount = Int((bBitmap.Width + 7) / 8)

        ReDim abyBytes(intByteCount * bBitmap.Height - 1)
        biTarget = New BitBuffer

        ' Locking as 24 bits per pixel gives three bytes per pixel whatever the source format, and
        ' the column loop steps by three on that basis.
        bdLockData = bBitmap.LockBits(New Rectangle(0, 0, bBitmap.Width, bBitmap.Height), System.Drawing.Imaging.ImageLockMode.[ReadOnly], System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        ReDim abyLine(bdLockData.Stride - 1)

        For intRow = 0 To bdLockData.Height - 1
            iptrLineStart = bdLockData.Scan0
            iptrLineStart = New IntPtr(iptrLineStart.ToInt64() + intRow * bdLockData.Stride)
            ' Stride can include padding past Width * 3 bytes, but the loop reads only the pixel
            ' bytes.
            System.Runtime.InteropServices.Marshal.Copy(iptrLineStart, abyLine, 0, bdLockData.Stride)

            intLineOffset = 0
            ' A pixel becomes a set bit when its three channel bytes sum below 384, e.g. 100 + 100
            ' + 100 = 300 is dark. Channel order does not change the sum.
            For intColumn = 0 To bdLockData.Width - 1
                'Black box
                biTarget.PushBit(CInt(abyLine(intLineOffset)) + abyLine(intLineOffset + 1) + abyLine(intLineOffset + 2) < 128 * 3)
                intLineOffset += 3
            Next intColumn

            ' Aligning after each row makes every row exactly intByteCount bytes, which matches
            ' the width sent with EXPANDED-GRAPHICS.
            biTarget.Align()
        Next intRow

        bBitmap.UnlockBits(bdLockData)

        ' The data is hex text, two characters per byte, with height times intByteCount bytes in
        ' all.
        Me.Command("EXPANDED-GRAPHICS", CStr(intByteCount), CStr(bBitmap.Height), CStr(intX), CStr(intY), biTarget.Data)
    End Sub


    ''' <summary>
    ''' For example, Command("TEXT", "4", "0", "10", "20", "Hi") writes TEXT 4 0 10 20 Hi. With no
    ''' parameters, only the keyword is written, with no trailing space.
    ''' </summary>
    Private Sub Command(ByVal strCommand As String, ByVal ParamArray astrParams() As String)
        If astrParams.Length > 0 Then
            Dim strParams As String = String.Join(" ", astrParams)
            Me.Write(strCommand & " " & strParams)
        Else
            Me.Write(strCommand)
        End If
    End Sub

    Private Sub Write(ByVal strLine As String)
        ' This needs an open connection: before Open or after Close the field is Nothing, and this
        ' call throws.
        m_bpcConnection.Write(m_eEncoding.GetBytes(strLine & vbCrLf))
    End Sub

    Private Function Read() As String
        Dim abyReceiveBuffer() As Byte
        abyReceiveBuffer = m_bpcConnection.Read()
        Return m_eEncoding.GetString(abyReceiveBuffer, 0, abyReceiveBuffer.Length)
    End Function
End Class
