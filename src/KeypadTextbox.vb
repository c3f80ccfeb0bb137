' Owner-drawn text box that is edited through method calls rather than keyboard input: a click
' only raises BeginEntry, and the caller then feeds characters in. PreviewKeypress inserts a
' character and leaves it selected so the next preview replaces it. AcceptKeypress moves the
' cursor past that character, ImmediateKeypress inserts a character and advances at once, and
' DeleteKeypress removes the selection or the character before the cursor. Selection start and
' length double as the cursor position and are drawn only while Active is set.
Imports System.ComponentModel

Public Class KeypadTextbox

  Private m_blnNumeric As Boolean = False
  Private m_intMaxLength As Integer = 32767
  Private m_intSelectionStart As Integer = 0
  Private m_intSelectionLength As Integer = 0
  Private m_blnActive As Boolean = False

  Public Event BeginEntry(sender As Object, e As EventArgs)

  <DefaultValue("")>
  Public Overrides Property Text As String
    Get
      Return MyBase.Text
    End Get
    Set(value As String)
      ' Clamping keeps the selection inside the new text, since OnPaint and the keypress methods
      ' take substrings from it; a selection of 3 and 2 with the text set to "ab" becomes 2 and 0.
      If m_intSelectionStart > value.Length Then
        m_intSelectionStart = value.Length
      End If
      If m_intSelectionStart + m_intSelectionLength > value.Length Then
        m_intSelectionLength = value.Length - m_intSelectionStart
      End If
      MyBase.Text = value
      Invalidate()
    End Set
  End Property

  <DefaultValue(False)>
  Public Property Numeric As Boolean
    Get
      Return m_blnNumeric
    End Get
    Set(value As Boolean)
      m_blnNumeric = value
    End Set
  End Property

  <DefaultValue(32767)>
  Public Property MaxLength As Integer
    Get
      Return m_intMaxLength
    End Get
    Set(value As Integer)
      m_intMaxLength = value
    End Set
  End Property

  <DefaultValue(0)>
  Public Property SelectionStart As Integer
    Get
      Return m_intSelectionStart
    End Get
    Set(value As Integer)
      m_intSelectionStart = value
      Invalidate()
    End Set
  End Property

  <DefaultValue(0)>
  Public Property SelectionLength As Integer
    Get
      Return m_intSelectionLength
    End Get
    Set(value As Integer)
      m_intSelectionLength = value
      Invalidate()
    End Set
  End Property

  <DefaultValue(False)>
  Public Property Active As Boolean
    Get
      Return m_blnActive
    End Get
    Set(value As Boolean)
      m_blnActive = value
      Invalidate()
    End Set
  End Property

  Protected Overrides Sub OnPaint(e As PaintEventArgs)

    Dim sngCursor As Single
    Dim sngLeft As Single
    Dim szText As SizeF
    Dim strText As String

    e.Graphics.Clear(BackColor)

    ' Draw border
    Using penBorder As New Pen(ForeColor)
      e.Graphics.DrawRectangle(penBorder, 0, 0, ClientRectangle.Width - 1, ClientRectangle.Height - 1)
    End Using

    Using sbText As New SolidBrush(ForeColor)
      Using sbHighlightText As New SolidBrush(SystemColors.HighlightText)
        Using sbHighlight As New SolidBrush(SystemColors.Highlight)
          Using penCursor As New Pen(Color.Black)

            ' The clip keeps long text from drawing over the one-pixel border.
            e.Graphics.SetClip(New Rectangle(1, 1, ClientRectangle.Width - 2, ClientRectangle.Height - 2))

            sngLeft = 1

            If m_blnActive Then

              ' Text before the selection
              strText = Text.Substring(0, m_intSelectionStart)
              If strText.Length > 0 Then
                szText = e.Graphics.MeasureString(strText, Font)
                e.Graphics.DrawString(strText, Font, sbText, sngLeft, 1)
                sngLeft += szText.Width
              End If

              ' The cursor sits at the start of the selection, so it is drawn even when text is
              ' selected.
              sngCursor = sngLeft

              ' Selected text
              strText = Text.Substring(m_intSelectionStart, m_intSelectionLength)
              If strText.Length > 0 Then
                szText = e.Graphics.MeasureString(strText, Font)
                e.Graphics.FillRectangle(sbHighlight, CInt(sngLeft), 1, CInt(szText.Width), CInt(szText.Height))
                e.Graphics.DrawString(strText, Font, sbHighlightText, sngLeft, 1)
                sngLeft += szText.Width
              End If

              ' Text after the selection
              strText = Text.Substring(m_intSelectionStart + m_intSelectionLength)
              If strText.Length > 0 Then
                szText = e.Graphics.MeasureString(strText, Font)
                e.Graphics.DrawString(strText, Font, sbText, sngLeft, 1)
                sngLeft += szText.Width
              End If

              ' Cursor
              szText = e.Graphics.MeasureString(" ", Font)
              e.Graphics.DrawLine(penCursor, CInt(sngCursor), 1, CInt(sngCursor), CInt(szText.Height))

            Else

              ' Inactive boxes show plain text with no highlight or cursor.
              If Text.Length > 0 Then
                e.Graphics.DrawString(Text, Font, sbText, sngLeft, 1)
              End If

            End If

          End Using
        End Using
      End Using
    End Using

  End Sub

  ''' <summary>
  ''' MyBase.OnClick is not called, so Click subscribers are not notified; BeginEntry is the only
  ''' signal.
  ''' </summary>
  Protected Overrides Sub OnClick(e As EventArgs)
    RaiseEvent BeginEntry(Me, EventArgs.Empty)
  End Sub

  ''' <summary>
  ''' No clamping happens here, so callers must pass a range that lies within Text.
  ''' </summary>
  Public Overloads Sub [Select](intSelectionStart As Integer, intSelectionLength As Integer)
    m_intSelectionStart = intSelectionStart
    m_intSelectionLength = intSelectionLength
    Invalidate()
  End Sub

  Public Sub SelectAll()
    m_intSelectionStart = 0
    m_intSelectionLength = Text.Length
    Invalidate()
  End Sub

  Public Sub PreviewKeypress(cCharacter As Char)

    Dim strAfter As String
    Dim strBefore As String

    ' With a start of 0 the split matches the general case: nothing before, and the text after the
    ' selection.
    If m_intSelectionStart = 0 Then
      strBefore = ""
      If m_intSelectionLength = 0 Then
        strAfter = Text
      Else
        strAfter = Text.Substring(m_intSelectionLength)
      End If
    Else
      strBefore = Text.Substring(0, m_intSelectionStart)
      strAfter = Text.Substring(m_intSelectionStart + m_intSelectionLength)
    End If

    ' The character replaces the selection, so a full box still takes one in place of a selection.
    If strBefore.Length + 1 + strAfter.Length > m_intMaxLength Then Exit Sub

    ' The new character becomes the selection, so a second preview overwrites it: with "AB" and
    ' the cursor at 2, previews of c then d give "ABd" with start 2 and length 1 selected, and
    ' AcceptKeypress then moves the cursor to 3.
    m_intSelectionStart = strBefore.Length
    m_intSelectionLength = 1
    Text = strBefore & cCharacter & strAfter
    Invalidate()

  End Sub

  ''' <summary>
  ''' Commits a preview by moving the cursor to just after the selected character and clearing the
  ''' selection.
  ''' </summary>
  Public Sub AcceptKeypress()
    m_intSelectionStart = m_intSelectionStart + m_intSelectionLength
    m_intSelectionLength = 0
    Invalidate()
  End Sub

  Public Sub ImmediateKeypress(cCharacter As Char)

    Dim strAfter As String
    Dim strBefore As String

    If m_intSelectionStart = 0 Then
      strBefore = ""
      If m_intSelectionLength = 0 Then
        strAfter = Text
      Else
        strAfter = Text.Substring(m_intSelectionLength)
      End If
    Else
      strBefore = Text.Substring(0, m_intSelectionStart)
      strAfter = Text.Substring(m_intSelectionStart + m_intSelectionLength)
    End If

    ' At the limit with nothing selected, the key is dropped: with a limit of 4, "abcd" and the
    ' cursor at 4, 4 + 1 + 0 exceeds 4.
    If strBefore.Length + 1 + strAfter.Length > m_intMaxLength Then Exit Sub

    m_intSelectionStart = strBefore.Length + 1
    m_intSelectionLength = 0
    Text = strBefore & cCharacter & strAfter
    Invalidate()

  End Sub

  Public Sub DeleteKeypress()

    Dim strAfter As String
    Dim strBefore As String

    If m_intSelectionStart = 0 Then
      strBefore = ""
      If m_intSelectionLength = 0 Then
        strAfter = Text
      Else
        strAfter = Text.Substring(m_intSelectionLength)
      End If
    Else
      strBefore = Text.Substring(0, m_intSelectionStart)
      strAfter = Text.Substring(m_intSelectionStart + m_intSelectionLength)
    End If

    ' With nothing selected this acts as backspace: "abc" with the cursor at 2 becomes "ac" with
    ' the cursor at 1; at the very start nothing changes.
    If m_intSelectionLength > 0 Then
      ' Delete the selection
      m_intSelectionStart = strBefore.Length
      m_intSelectionLength = 0
      Text = strBefore & strAfter
    ElseIf strBefore.Length > 0 Then
      ' Delete the character before the cursor
      m_intSelectionStart = strBefore.Length - 1
      m_intSelectionLength = 0
      Text = strBefore.Substring(0, strBefore.Length - 1) & strAfter
    End If

    Invalidate()

  End Sub

End Class
