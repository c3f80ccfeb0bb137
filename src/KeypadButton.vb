' Owner-drawn keypad key that shows a large label with an optional small label below it and raises
' ButtonClick when the mouse is released. Changing any display property invalidates the control so
' OnPaint redraws it, and in Numeric mode the small label is hidden. Releases that come less than
' MESSAGE_GROUPING_TIMEOUT milliseconds after the last accepted one are dropped.
Imports System.ComponentModel

Public Class KeypadButton

  Inherits Control

  Private Const WM_LBUTTONDOWN = &H201
  Private Const WM_LBUTTONUP = &H202
  Private Const WM_LBUTTONDBLCLK = &H203

  Private Const MESSAGE_GROUPING_TIMEOUT = 100

  Public Event ButtonClick(sender As Object, e As EventArgs)

  Private m_strTextLarge As String = String.Empty
  Private m_strTextSmall As String = String.Empty
  Private m_fFontLarge As Font = New Font("Tahoma", 9, FontStyle.Bold)
  Private m_fFontSmall As Font = New Font("Tahoma", 5, FontStyle.Regular)
  Private m_blnNumeric As Boolean
  ''' <summary>
  ''' Time of the last accepted release; it starts at DateTime's minimum value, so the first release
  ''' always passes.
  ''' </summary>
  Private m_dtLastMessageTime As DateTime

  <DefaultValue("")>
  Public Property TextLarge As String
    Get
      Return m_strTextLarge
    End Get
    Set(value As String)
      m_strTextLarge = value
      Invalidate()
    End Set
  End Property

  <DefaultValue("")>
  Public Property TextSmall As String
    Get
      Return m_strTextSmall
    End Get
    Set(value As String)
      m_strTextSmall = value
      Invalidate()
    End Set
  End Property

  <DefaultValue("Tahoma, 9pt, Bold")>
  Public Property FontLarge As Font
    Get
      Return m_fFontLarge
    End Get
    Set(value As Font)
      m_fFontLarge = value
      Invalidate()
    End Set
  End Property

  <DefaultValue("Tahoma, 5pt")>
  Public Property FontSmall As Font
    Get
      Return m_fFontSmall
    End Get
    Set(value As Font)
      m_fFontSmall = value
      Invalidate()
    End Set
  End Property

  Public Property Numeric As Boolean
    Get
      Return m_blnNumeric
    End Get
    Set(value As Boolean)
      m_blnNumeric = value
      Invalidate()
    End Set
  End Property

  Protected Overrides Sub OnPaint(e As PaintEventArgs)

    Dim sngLargeTop As Single
    Dim sngSmallTop As Single
    Dim szLarge As SizeF
    Dim szSmall As SizeF

    e.Graphics.Clear(BackColor)

    ' Draw border
    Using penBorder As New Pen(ForeColor)
      ' Width and height minus one keep the right and bottom edges of the border inside the client
      ' area.
      e.Graphics.DrawRectangle(penBorder, 0, 0, ClientRectangle.Width - 1, ClientRectangle.Height - 1)
    End Using

    Using sbText As New SolidBrush(ForeColor)
      Using sfFormat As New StringFormat(StringFormatFlags.NoWrap)

        sfFormat.Alignment = StringAlignment.Center
        sfFormat.LineAlignment = StringAlignment.Near

        ' Centre both lines of text vertically
        szLarge = e.Graphics.MeasureString("#", m_fFontLarge)
        szSmall = e.Graphics.MeasureString("#", m_fFontSmall)
        sngLargeTop = (ClientRectangle.Height - (szLarge.Height + szSmall.Height)) / 2
        sngSmallTop = sngLargeTop + szLarge.Height

        If m_strTextLarge IsNot Nothing AndAlso m_strTextLarge.Length > 0 Then
          e.Graphics.DrawString(m_strTextLarge, m_fFontLarge, sbText, New RectangleF(0, sngLargeTop, ClientRectangle.Width, szLarge.Height), sfFormat)
        End If

        If m_strTextSmall IsNot Nothing AndAlso m_strTextSmall.Length > 0 AndAlso Not m_blnNumeric Then
          e.Graphics.DrawString(m_strTextSmall, m_fFontSmall, sbText, New RectangleF(0, sngSmallTop, ClientRectangle.Width, szSmall.Height), sfFormat)
        End If

      End Using
    End Using

  End Sub

  Private Sub KeypadButton_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp

    Dim tsElapsed As TimeSpan = DateTime.UtcNow - m_dtLastMessageTime

    ' Ignore messages that arrive too close together
    If tsElapsed.TotalMilliseconds < MESSAGE_GROUPING_TIMEOUT Then
      Return
    End If

    m_dtLastMessageTime = DateTime.UtcNow

    RaiseEvent ButtonClick(Me, EventArgs.Empty)

  End Sub

End Class
