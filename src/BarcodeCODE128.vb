' Turns a text string into a Code 128 barcode, either as raw module data or as a 24-bit bitmap
' drawn horizontally or vertically. Text flows from GetCode128Symbols, which builds the symbol
' values with start, set switches, checksum and stop, through GetCode128Widths, which maps them to
' bar and space widths from the shared table, to CompileBarcode, which expands the widths into one
' byte per module. The two bitmap builders then paint those modules into locked bitmap memory one
' row at a time. The only shared state is the read-only symbol table and the start, switch and
' stop values, all set up once when the class is first used.
Option Explicit On
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class BarcodeCODE128

    ''' <summary>
    ''' Holds one symbol's pattern as alternating bar and space widths in modules, starting with a
    ''' bar.
    ''' </summary>
    Private Class Code128Data
        Private m_abytWidthData() As Byte
        Public ReadOnly Property WidthData() As Byte()
            Get
                Return m_abytWidthData
            End Get
        End Property

        ''' <summary>
        ''' The ParamArray array is kept as given and handed out by WidthData; callers copy from it
        ''' with AddRange, so the table itself is never changed.
        ''' </summary>
        Public Sub New(ByVal ParamArray abytWidthData() As Byte)
            m_abytWidthData = abytWidthData
        End Sub
    End Class

    ''' <summary>
    ''' The position in this array is the symbol value: GetCode128Widths indexes it directly, so the
    ''' entries must stay in this exact order.
    ''' </summary>
    Private Shared ReadOnly m_cdChars() As Code128Data = BuildBarcodeData()

    'Barcode Sets
    Private Shared ReadOnly m_intStart() As Integer = {103, 104, 105}
    ''' <summary>
    ''' Row is the current set and column the set to switch to; each cell holds the symbol that
    ''' makes the switch, and -1 on the diagonal marks a switch to the set already in use.
    ''' </summary>
    Private Shared ReadOnly m_intCodeSwitch(,) As Integer = {{-1, 100, 99}, {101, -1, 99}, {101, 100, -1}}
    Private Shared ReadOnly m_intStop As Integer = 106

    Public Shared Function CompileBarcodeBitmapHorizontal(ByVal strData As String, ByVal intHeight As Integer) As Bitmap
        Dim abytRawBarcodeData() As Byte = CompileBarcode(strData)
        Dim bdata As BitmapData

        'Create the bitmap for the barcode
        Dim bmpBarcode As New Bitmap(abytRawBarcodeData.Length, intHeight, PixelFormat.Format24bppRgb)
        ' The bitmap is one pixel wide per module, so a bar of width 2 is two pixels wide.
        bdata = bmpBarcode.LockBits(New Rectangle(0, 0, bmpBarcode.Width, bmpBarcode.Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)

        'Build the data for one line of the barcode
        Dim ab24bitData() As Byte
        Dim bytColor As Byte
        Dim intLoop1 As Integer
        Dim intLoop2 As Integer
        Dim intIndex As Integer

        ' A 24-bit row needs three bytes per pixel; the same gray value goes into all three so
        ' each pixel is pure black or white.
        ReDim ab24bitData(bdata.Width * 3 - 1)
        'Convert one line of the barcode into 24bit data
        intIndex = 0
        For intLoop1 = 0 To bdata.Width - 1
            ' Module bytes are &HFF for a bar and &H00 for a space, and any nonzero byte converts
            ' to True here.
            If abytRawBarcodeData(intLoop1) Then
                bytColor = &H0 'Black
            Else
                bytColor = &HFF 'White
            End If
            ab24bitData(intIndex + 0) = bytColor
            ab24bitData(intIndex + 1) = bytColor
            ab24bitData(intIndex + 2) = bytColor
            intIndex += 3
        Next

        'Set all lines in the bitmap to the line of barcode
        For intLoop2 = 0 To bdata.Height - 1
            ' Rows are addressed through Stride rather than Width * 3 because GDI+ can pad each
            ' row; only the Width * 3 pixel bytes are written and any padding is left alone.
            Marshal.Copy(ab24bitData, 0, New IntPtr(bdata.Scan0.ToInt64 + (bdata.Stride * intLoop2)), ab24bitData.Length)
        Next

        'Unlock the bitmap
        bmpBarcode.UnlockBits(bdata)

        'Return the barcode bitmap
        Return bmpBarcode
    End Function
    ''' <summary>
    ''' Draws the barcode with its bars running across the bitmap, so the modules are stacked as
    ''' rows and the pattern is read from top to bottom.
    ''' </summary>
    Public Shared Function CompileBarcodeBitmapVertical(ByVal strData As String, ByVal intWidth As Integer, ByVal intAvailableHeight As Integer) As Bitmap
        Dim abytRawBarcodeData() As Byte = CompileBarcode(strData)
        Dim intBarcodeHeight As Integer
        Dim bmpBarcode As Bitmap
        Dim bdata As BitmapData
        Dim ab24bitDataHigh() As Byte
        Dim ab24bitDataLow() As Byte
        Dim intLoop1 As Integer
        Dim intLoop2 As Integer
        Dim intLoop3 As Integer

        'Get the max number of lines the barcode can be stretched to
        Dim intHeightMultiplier As Integer = Int(intAvailableHeight / abytRawBarcodeData.Length)
        ' One line a module is the least a barcode can have, even where it is taller than the room.
        If intHeightMultiplier < 1 Then intHeightMultiplier = 1
        ' Example: 90 modules and 200 rows available give Int(2.22) = 2, so each module is two
        ' rows and the bitmap is 180 rows tall, leaving the rest of the room unused.
        intBarcodeHeight = abytRawBarcodeData.Length * intHeightMultiplier

        'Reverse the barcode data
        Array.Reverse(abytRawBarcodeData)

        'Create the bitmap for the barcode
        bmpBarcode = New Bitmap(intWidth, intBarcodeHeight, PixelFormat.Format24bppRgb)
        ' The reversal above puts the first module in the bottom row and the stop pattern at the
        ' top.
        bdata = bmpBarcode.LockBits(New Rectangle(0, 0, bmpBarcode.Width, bmpBarcode.Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)

        'Setup the one large line and one small line bitmap data
        ReDim ab24bitDataHigh(bdata.Width * 3 - 1)
        ReDim ab24bitDataLow(bdata.Width * 3 - 1)
        ' Two ready-made full rows, one all black and one all white, so drawing a module only
        ' needs a block copy rather than a per-pixel loop.
        For intLoop1 = 0 To ab24bitDataHigh.Length - 1
            ab24bitDataHigh(intLoop1) = &H0 'Black
        Next
        For intLoop1 = 0 To ab24bitDataLow.Length - 1
            ab24bitDataLow(intLoop1) = &HFF 'White
        Next

        Dim bytCurrentColor As Byte
        'Apply the high and low data to the bitmap
        For intLoop1 = 0 To abytRawBarcodeData.Length - 1
            'Get the color for this bar
            bytCurrentColor = abytRawBarcodeData(intLoop1)

            'Apply the color lines to the bitmap
            For intLoop2 = 0 To intHeightMultiplier - 1
                ' intLoop3 starts at zero and counts bitmap rows across all modules; it reaches
                ' intBarcodeHeight exactly when the last module is done, so it never runs past the
                ' locked area.
                If bytCurrentColor Then
                    'Black
                    Marshal.Copy(ab24bitDataHigh, 0, New IntPtr(bdata.Scan0.ToInt64 + (bdata.Stride * intLoop3)), ab24bitDataHigh.Length)
                Else
                    'White
                    Marshal.Copy(ab24bitDataLow, 0, New IntPtr(bdata.Scan0.ToInt64 + (bdata.Stride * intLoop3)), ab24bitDataLow.Length)
                End If
                intLoop3 += 1
            Next
        Next

        'Unlock the bitmap
        bmpBarcode.UnlockBits(bdata)

        'Return the barcode bitmap
        Return bmpBarcode
    End Function

    ''' <summary>
    ''' Returns the module count, which equals the width of the horizontal bitmap and the row count
    ''' of the vertical one before its multiplier; it builds the whole barcode to find this.
    ''' </summary>
    Public Shared Function MeasureBarcodeBitmap(ByVal strData As String) As Integer
        Return CompileBarcode(strData).Length
    End Function


    Public Shared Function CompileBarcode(ByVal strData As String) As Byte()
        Dim lstBarcodeLine As New List(Of Byte)
        Dim intLoop1 As Integer
        Dim intLoop2 As Integer
        Dim abytBarcodeWidths() As Byte
        ' Colors begin at &HFF because each pattern starts with a bar, and Not flips between &HFF
        ' and &H00 after each width.
        Dim bytNextColor As Byte = &HFF

        abytBarcodeWidths = CompileCode128BarcodeWidths(strData)

        For intLoop1 = 0 To abytBarcodeWidths.Length - 1
            ' Example: widths 2,1,2 produce FF FF 00 FF FF.
            For intLoop2 = 0 To abytBarcodeWidths(intLoop1) - 1
                lstBarcodeLine.Add(bytNextColor)
            Next
            bytNextColor = Not bytNextColor
        Next

        Return lstBarcodeLine.ToArray
    End Function
    Private Shared Function CompileCode128BarcodeWidths(ByVal strData As String) As Byte()
        Return GetCode128Widths(GetCode128Symbols(strData))
    End Function

    ''' <summary>
    ''' Example: "AB1234" gives 104, 33, 34, 99, 12, 34, then checksum 102 and stop 106. An empty
    ''' string gives only the start symbol 104, the checksum 1 and the stop symbol.
    ''' </summary>
    Private Shared Function GetCode128Symbols(ByVal strData As String) As List(Of Integer)
        Dim lstChars As New List(Of Char)
        Dim intSet As Integer
        Dim intLoop1 As Integer
        Dim lstSymbols As New List(Of Integer)
        For intLoop1 = 0 To strData.Length - 1
            lstChars.Add(strData(intLoop1))
        Next
        ' Two leading digits start straight in the digit-pair set and save a switch symbol.
        If lstChars.Count > 1 AndAlso IsNumber(lstChars(0)) AndAlso IsNumber(lstChars(1)) Then
            lstSymbols.Add(m_intStart(2))
            intSet = 2
        Else
            lstSymbols.Add(m_intStart(1))
            intSet = 1
        End If
        For intLoop1 = 0 To lstChars.Count - 1
            If intSet = 1 Then 'Character
                ' A switch into digit pairs happens only when three digits lie ahead, since a
                ' single pair would cost as many symbols as encoding its two characters one by
                ' one.
                If lstChars.Count > intLoop1 + 2 AndAlso IsNumber(lstChars(intLoop1)) AndAlso IsNumber(lstChars(intLoop1 + 1)) AndAlso IsNumber(lstChars(intLoop1 + 2)) Then
                    lstSymbols.Add(m_intCodeSwitch(1, 2))
                    intSet = 2
                    lstSymbols.Add(EncodeCodeC(lstChars(intLoop1), lstChars(intLoop1 + 1)))
                    ' The pair uses two characters, so the index is advanced once here and again
                    ' by Next.
                    intLoop1 += 1
                Else
                    lstSymbols.Add(EncodeCodeB(lstChars(intLoop1)))
                End If
            ElseIf intSet = 2 Then 'Number
                ' An odd digit left at the end cannot form a pair, so it is switched back and sent
                ' as a character. Example: "123" gives start 105, 12, switch 100, then 19 for "3".
                If lstChars.Count <= intLoop1 + 1 Then
                    lstSymbols.Add(m_intCodeSwitch(2, 1))
                    intSet = 1
                    lstSymbols.Add(EncodeCodeB(lstChars(intLoop1)))
                ElseIf Not IsNumber(lstChars(intLoop1)) OrElse Not IsNumber(lstChars(intLoop1 + 1)) Then
                    lstSymbols.Add(m_intCodeSwitch(2, 1))
                    intSet = 1
                    lstSymbols.Add(EncodeCodeB(lstChars(intLoop1)))
                Else
                    lstSymbols.Add(EncodeCodeC(lstChars(intLoop1), lstChars(intLoop1 + 1)))
                    intLoop1 += 1
                End If
            End If
        Next
        ' The checksum is worked out over everything added so far, start and switch symbols
        ' included, and before the stop symbol, which it does not cover.
        lstSymbols.Add(CalculateCode128Checksum(lstSymbols))
        lstSymbols.Add(m_intStop)
        Return lstSymbols
    End Function

    ''' <summary>
    ''' Example: "4" and "7" give 4 * 10 + 7 = 47; both characters must be ASCII digits for the
    ''' value to fall in 0 to 99.
    ''' </summary>
    Private Shared Function EncodeCodeC(ByVal chrChar1 As Char, ByVal chrChar2 As Char) As Integer
        Dim intValue As Integer = Asc(chrChar1) - 48
        intValue = intValue * 10 + (Asc(chrChar2) - 48)
        Return intValue
    End Function
    ''' <summary>
    ''' The space character maps to 0, so "A" (65) maps to 33; the result is used directly as an
    ''' index into m_cdChars and must land inside that table.
    ''' </summary>
    Private Shared Function EncodeCodeB(ByVal chrChar As Char) As Integer
        Return Asc(chrChar) - 32
    End Function

    ''' <summary>
    ''' Checks only the ASCII digits 0 to 9, unlike Char.IsDigit, which also accepts other Unicode
    ''' digits.
    ''' </summary>
    Private Shared Function IsNumber(ByVal chrChar As Char) As Boolean
        If chrChar < "0"c OrElse chrChar > "9"c Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The start symbol counts with weight 1, and each later symbol is weighted by its position.
    ''' Example: 104, 33, 34 gives 104 + 33 + 68 = 205, and 205 Mod 103 = 102.
    ''' </summary>
    Private Shared Function CalculateCode128Checksum(ByVal lstValues As List(Of Integer)) As Byte
        Dim intValue As Integer
        Dim intLoop As Integer
        intValue = lstValues(0)
        For intLoop = 1 To lstValues.Count - 1
            intValue += lstValues(intLoop) * intLoop
        Next
        Return intValue Mod 103
    End Function

    Private Shared Function GetCode128Widths(ByVal lstValues As List(Of Integer)) As Byte()
        Dim intValue As Integer
        Dim lstBarcodeWidths As New List(Of Byte)
        For Each intValue In lstValues
            ' Six-width patterns end on a space, so the next symbol's pattern starts again on a
            ' bar and the color alternation in CompileBarcode stays in step.
            lstBarcodeWidths.AddRange(m_cdChars(intValue).WidthData)
        Next
        Return lstBarcodeWidths.ToArray
    End Function

    Private Shared Function BuildBarcodeData() As Code128Data()
        Dim lstData As New List(Of Code128Data)

        ' Each entry lists bar, space, bar, space and so on in modules; this first one,
        ' 2,1,2,2,2,2, spans 11 modules.
        lstData.Add(New Code128Data(2, 1, 2, 2, 2, 2))
        lstData.Add(New Code128Data(2, 2, 2, 1, 2, 2))
        lstData.Add(New Code128Data(2, 2, 2, 2, 2, 1))
        lstData.Add(New Code128Data(1, 2, 1, 2, 2, 3))
        lstData.Add(New Code128Data(1, 2, 1, 3, 2, 2))
        lstData.Add(New Code128Data(1, 3, 1, 2, 2, 2))
        lstData.Add(New Code128Data(1, 2, 2, 2, 1, 3))
        lstData.Add(New Code128Data(1, 2, 2, 3, 1, 2))
        lstData.Add(New Code128Data(1, 3, 2, 2, 1, 2))
        lstData.Add(New Code128Data(2, 2, 1, 2, 1, 3))
        lstData.Add(New Code128Data(2, 2, 1, 3, 1, 2))
        lstData.Add(New Code128Data(2, 3, 1, 2, 1, 2))
        lstData.Add(New Code128Data(1, 1, 2, 2, 3, 2))
        lstData.Add(New Code128Data(1, 2, 2, 1, 3, 2))
        lstData.Add(New Code128Data(1, 2, 2, 2, 3, 1))
        lstData.Add(New Code128Data(1, 1, 3, 2, 2, 2))
        lstData.Add(New Code128Data(1, 2, 3, 1, 2, 2))
        lstData.Add(New Code128Data(1, 2, 3, 2, 2, 1))
        lstData.Add(New Code128Data(2, 2, 3, 2, 1, 1))
        lstData.Add(New Code128Data(2, 2, 1, 1, 3, 2))
        lstData.Add(New Code128Data(2, 2, 1, 2, 3, 1))
        lstData.Add(New Code128Data(2, 1, 3, 2, 1, 2))
        lstData.Add(New Code128Data(2, 2, 3, 1, 1, 2))
        lstData.Add(New Code128Data(3, 1, 2, 1, 3, 1))
        lstData.Add(New Code128Data(3, 1, 1, 2, 2, 2))
        lstData.Add(New Code128Data(3, 2, 1, 1, 2, 2))
        lstData.Add(New Code128Data(3, 2, 1, 2, 2, 1))
        lstData.Add(New Code128Data(3, 1, 2, 2, 1, 2))
        lstData.Add(New Code128Data(3, 2, 2, 1, 1, 2))
        lstData.Add(New Code128Data(3, 2, 2, 2, 1, 1))
        lstData.Add(New Code128Data(2, 1, 2, 1, 2, 3))
        lstData.Add(New Code128Data(2, 1, 2, 3, 2, 1))
        lstData.Add(New Code128Data(2, 3, 2, 1, 2, 1))
        lstData.Add(New Code128Data(1, 1, 1, 3, 2, 3))
        lstData.Add(New Code128Data(1, 3, 1, 1, 2, 3))
        lstData.Add(New Code128Data(1, 3, 1, 3, 2, 1))
        lstData.Add(New Code128Data(1, 1, 2, 3, 1, 3))
        lstData.Add(New Code128Data(1, 3, 2, 1, 1, 3))
        lstData.Add(New Code128Data(1, 3, 2, 3, 1, 1))
        lstData.Add(New Code128Data(2, 1, 1, 3, 1, 3))
        lstData.Add(New Code128Data(2, 3, 1, 1, 1, 3))
        lstData.Add(New Code128Data(2, 3, 1, 3, 1, 1))
        lstData.Add(New Code128Data(1, 1, 2, 1, 3, 3))
        lstData.Add(New Code128Data(1, 1, 2, 3, 3, 1))
        lstData.Add(New Code128Data(1, 3, 2, 1, 3, 1))
        lstData.Add(New Code128Data(1, 1, 3, 1, 2, 3))
        lstData.Add(New Code128Data(1, 1, 3, 3, 2, 1))
        lstData.Add(New Code128Data(1, 3, 3, 1, 2, 1))
        lstData.Add(New Code128Data(3, 1, 3, 1, 2, 1))
        lstData.Add(New Code128Data(2, 1, 1, 3, 3, 1))
        lstData.Add(New Code128Data(2, 3, 1, 1, 3, 1))
        lstData.Add(New Code128Data(2, 1, 3, 1, 1, 3))
        lstData.Add(New Code128Data(2, 1, 3, 3, 1, 1))
        lstData.Add(New Code128Data(2, 1, 3, 1, 3, 1))
        lstData.Add(New Code128Data(3, 1, 1, 1, 2, 3))
        lstData.Add(New Code128Data(3, 1, 1, 3, 2, 1))
        lstData.Add(New Code128Data(3, 3, 1, 1, 2, 1))
        lstData.Add(New Code128Data(3, 1, 2, 1, 1, 3))
        lstData.Add(New Code128Data(3, 1, 2, 3, 1, 1))
        lstData.Add(New Code128Data(3, 3, 2, 1, 1, 1))
        lstData.Add(New Code128Data(3, 1, 4, 1, 1, 1))
        lstData.Add(New Code128Data(2, 2, 1, 4, 1, 1))
        lstData.Add(New Code128Data(4, 3, 1, 1, 1, 1))
        lstData.Add(New Code128Data(1, 1, 1, 2, 2, 4))
        lstData.Add(New Code128Data(1, 1, 1, 4, 2, 2))
        lstData.Add(New Code128Data(1, 2, 1, 1, 2, 4))
        lstData.Add(New Code128Data(1, 2, 1, 4, 2, 1))
        lstData.Add(New Code128Data(1, 4, 1, 1, 2, 2))
        lstData.Add(New Code128Data(1, 4, 1, 2, 2, 1))
        lstData.Add(New Code128Data(1, 1, 2, 2, 1, 4))
        lstData.Add(New Code128Data(1, 1, 2, 4, 1, 2))
        lstData.Add(New Code128Data(1, 2, 2, 1, 1, 4))
        lstData.Add(New Code128Data(1, 2, 2, 4, 1, 1))
        lstData.Add(New Code128Data(1, 4, 2, 1, 1, 2))
        lstData.Add(New Code128Data(1, 4, 2, 2, 1, 1))
        lstData.Add(New Code128Data(2, 4, 1, 2, 1, 1))
        lstData.Add(New Code128Data(2, 2, 1, 1, 1, 4))
        lstData.Add(New Code128Data(4, 1, 3, 1, 1, 1))
        lstData.Add(New Code128Data(2, 4, 1, 1, 1, 2))
        lstData.Add(New Code128Data(1, 3, 4, 1, 1, 1))
        lstData.Add(New Code128Data(1, 1, 1, 2, 4, 2))
        lstData.Add(New Code128Data(1, 2, 1, 1, 4, 2))
        lstData.Add(New Code128Data(1, 2, 1, 2, 4, 1))
        lstData.Add(New Code128Data(1, 1, 4, 2, 1, 2))
        lstData.Add(New Code128Data(1, 2, 4, 1, 1, 2))
        lstData.Add(New Code128Data(1, 2, 4, 2, 1, 1))
        lstData.Add(New Code128Data(4, 1, 1, 2, 1, 2))
        lstData.Add(New Code128Data(4, 2, 1, 1, 1, 2))
        lstData.Add(New Code128Data(4, 2, 1, 2, 1, 1))
        lstData.Add(New Code128Data(2, 1, 2, 1, 4, 1))
        lstData.Add(New Code128Data(2, 1, 4, 1, 2, 1))
        lstData.Add(New Code128Data(4, 1, 2, 1, 2, 1))
        lstData.Add(New Code128Data(1, 1, 1, 1, 4, 3))
        lstData.Add(New Code128Data(1, 1, 1, 3, 4, 1))
        lstData.Add(New Code128Data(1, 3, 1, 1, 4, 1))
        lstData.Add(New Code128Data(1, 1, 4, 1, 1, 3))
        lstData.Add(New Code128Data(1, 1, 4, 3, 1, 1))
        lstData.Add(New Code128Data(4, 1, 1, 1, 1, 3))
        lstData.Add(New Code128Data(4, 1, 1, 3, 1, 1))
        lstData.Add(New Code128Data(1, 1, 3, 1, 4, 1))
        lstData.Add(New Code128Data(1, 1, 4, 1, 3, 1))
        lstData.Add(New Code128Data(3, 1, 1, 1, 4, 1))
        lstData.Add(New Code128Data(4, 1, 1, 1, 3, 1))
        lstData.Add(New Code128Data(2, 1, 1, 4, 1, 2))
        lstData.Add(New Code128Data(2, 1, 1, 2, 1, 4))
        lstData.Add(New Code128Data(2, 1, 1, 2, 3, 2))
        ' This entry sits at index 106, the stop value, and has seven widths, so the barcode ends
        ' on a bar and this pattern is 13 modules wide.
        lstData.Add(New Code128Data(2, 3, 3, 1, 1, 1, 2))
        lstData.Add(New Code128Data(2, 1, 1, 1, 3, 3))

        Return lstData.ToArray
    End Function

End Class
