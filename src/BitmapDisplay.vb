''' <summary>
''' Paints one bitmap centred over the background colour, optionally framed by a one-pixel rectangle
''' in the fore colour. Setting either property invalidates the control, so the next paint shows the
''' change. With no bitmap, only the background is painted.
''' </summary>
Public Class BitmapDisplay

    Private m_bBitmap As Bitmap
    Private m_blnBorder As Boolean


    Public Property Bitmap As Bitmap
        Get
            Return m_bBitmap
        End Get
        Set(ByVal bValue As Bitmap)
            m_bBitmap = bValue
            MyBase.Invalidate()
        End Set
    End Property

    Public Property Border As Boolean
        Get
            Return m_blnBorder
        End Get
        Set(ByVal value As Boolean)
            m_blnBorder = value
            MyBase.Invalidate()
        End Set
    End Property

    Public ReadOnly Property MaxBitmapWidth As Integer
        Get
            If m_blnBorder Then
                ' The frame takes one pixel on each side, so a framed bitmap must be two pixels
                ' narrower to fit.
                Return ClientRectangle.Width - 2
            Else
                Return ClientRectangle.Width
            End If
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim x As Integer
        Dim y As Integer

        e.Graphics.Clear(BackColor)

        If Not m_bBitmap Is Nothing Then
            ' The division gives a Double, which Visual Basic rounds to even on conversion, e.g.
            ' (100 - 51) / 2 = 24.5 becomes 24. A bitmap larger than the control gets a negative
            ' offset and is clipped on both sides.
            x = (ClientRectangle.Width - m_bBitmap.Width) / 2
            y = (ClientRectangle.Height - m_bBitmap.Height) / 2
            If m_blnBorder Then
                Using fPen As Pen = New Pen(ForeColor)
                    e.Graphics.DrawRectangle(fPen, x - 1, y - 1, m_bBitmap.Width + 1, m_bBitmap.Height + 1)
                End Using
            End If
            e.Graphics.DrawImage(m_bBitmap, x, y)
        End If
    End Sub

End Class
