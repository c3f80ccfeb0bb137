''' <summary>
''' On-screen phone keypad that types into the registered KeypadTextbox in use. Numeric boxes take a
''' digit per press; other boxes multi-tap through a key's digit and letters, as on a phone.
''' </summary>
Public Class Keypad

  Inherits Control

#Region "Variables"

  ''' <summary>
  ''' In milliseconds. A pause this long after a multi-tap press commits its character.
  ''' </summary>
  Private Const MULTITAP_TIMEOUT As Integer = 1000

  Private Const GRID_COLUMNS As Integer = 4
  Private Const GRID_ROWS As Integer = 4

  ''' <summary>
  ''' Indexed by digit: the letters that multi-tap steps through after the digit itself.
  ''' </summary>
  Private Shared ReadOnly ms_astrLetters() As String = {"", "", "ABC", "DEF", "GHI", "JKL", "MNO", "PQRS", "TUV", "WXYZ"}

  Public Event Accept()
  Public Event Cancel()

  Private m_akbDigits(9) As KeypadButton
  Private WithEvents m_kbDelete As KeypadButton
  Private WithEvents m_kbCancel As KeypadButton
  Private WithEvents m_kbOK As KeypadButton
  Private WithEvents m_timCommit As Timer

  Private m_ktbCurrentInput As KeypadTextbox
  Private m_strCancelText As String = "Cancel"

  ''' <summary>
  ''' The digit key whose character is shown but not yet committed, or Nothing.
  ''' </summary>
  Private m_kbPendingKey As KeypadButton
  Private m_intPendingIndex As Integer

#End Region

#Region "Properties"

  Public Property CancelText As String
    Get
      Return m_strCancelText
    End Get
    Set(value As String)
      m_strCancelText = value
      m_kbCancel.TextLarge = value
    End Set
  End Property

  ''' <summary>
  ''' Setting a box makes it the active one and shows the keypad; Nothing hides the keypad. A pending
  ''' character is committed to the old box first.
  ''' </summary>
  Public Property CurrentInput As KeypadTextbox
    Get
      Return m_ktbCurrentInput
    End Get
    Set(value As KeypadTextbox)
      CommitPending()
      If m_ktbCurrentInput IsNot Nothing Then m_ktbCurrentInput.Active = False

      m_ktbCurrentInput = value

      If m_ktbCurrentInput IsNot Nothing Then
        m_ktbCurrentInput.Active = True
        For Each kbKey As KeypadButton In Controls
          kbKey.Numeric = m_ktbCurrentInput.Numeric
        Next
        Visible = True
      Else
        Visible = False
      End If
    End Set
  End Property

#End Region

#Region "Control Methods"

  Public Sub New()
    Dim intDigit As Integer

    For intDigit = 0 To 9
      m_akbDigits(intDigit) = CreateKey(CStr(intDigit), ms_astrLetters(intDigit))
      AddHandler m_akbDigits(intDigit).ButtonClick, AddressOf DigitKey_ButtonClick
    Next
    m_kbDelete = CreateKey("Del", String.Empty)
    m_kbCancel = CreateKey(m_strCancelText, String.Empty)
    m_kbOK = CreateKey("OK", String.Empty)

    m_timCommit = New Timer
    m_timCommit.Interval = MULTITAP_TIMEOUT

    LayoutKeys()
  End Sub

  ''' <summary>
  ''' Lets a tap on the box start entry into it.
  ''' </summary>
  Public Sub RegisterTextbox(ktbTextbox As KeypadTextbox)
    AddHandler ktbTextbox.BeginEntry, AddressOf Textbox_BeginEntry
  End Sub

  Protected Overrides Sub OnResize(e As EventArgs)
    MyBase.OnResize(e)
    LayoutKeys()
  End Sub

  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then m_timCommit.Dispose()
    MyBase.Dispose(disposing)
  End Sub

  Private Function CreateKey(strTextLarge As String, strTextSmall As String) As KeypadButton
    Dim kbKey As New KeypadButton

    kbKey.TextLarge = strTextLarge
    kbKey.TextSmall = strTextSmall
    Controls.Add(kbKey)

    Return kbKey
  End Function

  ''' <summary>
  ''' Four columns and four rows fill the client area: the digits as on a phone, with 0 under 8, and
  ''' Del, the cancel key and a two-row OK on the right.
  ''' </summary>
  Private Sub LayoutKeys()
    Dim intDigit As Integer

    For intDigit = 1 To 9
      PlaceKey(m_akbDigits(intDigit), (intDigit - 1) Mod 3, (intDigit - 1) \ 3, 1)
    Next
    PlaceKey(m_akbDigits(0), 1, 3, 1)
    PlaceKey(m_kbDelete, 3, 0, 1)
    PlaceKey(m_kbCancel, 3, 1, 1)
    PlaceKey(m_kbOK, 3, 2, 2)
  End Sub

  ''' <summary>
  ''' Cell edges are rounded separately, so neighbouring keys meet without gaps.
  ''' </summary>
  Private Sub PlaceKey(kbKey As KeypadButton, intColumn As Integer, intRow As Integer, intRowSpan As Integer)
    Dim intLeft As Integer = CInt(intColumn * ClientSize.Width / GRID_COLUMNS)
    Dim intTop As Integer = CInt(intRow * ClientSize.Height / GRID_ROWS)
    Dim intRight As Integer = CInt((intColumn + 1) * ClientSize.Width / GRID_COLUMNS)
    Dim intBottom As Integer = CInt((intRow + intRowSpan) * ClientSize.Height / GRID_ROWS)

    kbKey.Bounds = New Rectangle(intLeft, intTop, intRight - intLeft, intBottom - intTop)
  End Sub

#End Region

#Region "Key Handling"

  Private Sub Textbox_BeginEntry(sender As Object, e As EventArgs)
    CurrentInput = DirectCast(sender, KeypadTextbox)
  End Sub

  Private Sub DigitKey_ButtonClick(sender As Object, e As EventArgs)
    Dim kbKey As KeypadButton = DirectCast(sender, KeypadButton)
    Dim strCharacters As String = kbKey.TextLarge & kbKey.TextSmall

    If m_ktbCurrentInput Is Nothing Then Exit Sub

    If m_ktbCurrentInput.Numeric Then
      If m_ktbCurrentInput.Text.Length < m_ktbCurrentInput.MaxLength Then
        m_ktbCurrentInput.ImmediateKeypress(kbKey.TextLarge(0))
      End If
      Exit Sub
    End If

    ' Another press of the pending key steps to its next character; the pending character stays
    ' selected, so the preview replaces it without adding to the length.
    If kbKey Is m_kbPendingKey Then
      m_intPendingIndex = (m_intPendingIndex + 1) Mod strCharacters.Length
    Else
      CommitPending()
      If m_ktbCurrentInput.Text.Length >= m_ktbCurrentInput.MaxLength Then Exit Sub
      m_kbPendingKey = kbKey
      m_intPendingIndex = 0
    End If

    m_ktbCurrentInput.PreviewKeypress(strCharacters(m_intPendingIndex))

    ' Restarting the timer gives each press its own full pause.
    m_timCommit.Stop()
    m_timCommit.Start()
  End Sub

  Private Sub m_kbDelete_ButtonClick(sender As Object, e As EventArgs) Handles m_kbDelete.ButtonClick
    If m_ktbCurrentInput Is Nothing Then Exit Sub

    CommitPending()
    m_ktbCurrentInput.DeleteKeypress()
  End Sub

  Private Sub m_kbCancel_ButtonClick(sender As Object, e As EventArgs) Handles m_kbCancel.ButtonClick
    CommitPending()
    RaiseEvent Cancel()
  End Sub

  Private Sub m_kbOK_ButtonClick(sender As Object, e As EventArgs) Handles m_kbOK.ButtonClick
    CommitPending()
    RaiseEvent Accept()
  End Sub

  Private Sub m_timCommit_Tick(sender As Object, e As EventArgs) Handles m_timCommit.Tick
    CommitPending()
  End Sub

  ''' <summary>
  ''' Moves the cursor past the pending character, if there is one, and ends the multi-tap.
  ''' </summary>
  Private Sub CommitPending()
    m_timCommit.Stop()
    If m_kbPendingKey Is Nothing Then Exit Sub

    m_kbPendingKey = Nothing
    If m_ktbCurrentInput IsNot Nothing Then m_ktbCurrentInput.AcceptKeypress()
  End Sub

#End Region

End Class
