''' <summary>
''' On-screen keyboard that types into one KeypadTextbox. Its keys come from a KeyboardData with three
''' states (lower case, upper case, digits and punctuation); a key's NewState switches between them.
''' </summary>
Public Class Keyboard

    Inherits Control

#Region "Variables"

    Private Const COMMAND_DELETE As String = "Delete"
    Private Const COMMAND_ACCEPT As String = "Accept"

    ''' <summary>
    ''' The NewState of a key that leaves the state as it is.
    ''' </summary>
    Private Const STATE_NONE As Integer = -1
    Private Const STATE_LOWER As Integer = 0
    Private Const STATE_UPPER As Integer = 1
    Private Const STATE_SYMBOLS As Integer = 2

    ''' <summary>
    ''' Layout units of a plain key. A state is ten keys wide and four rows high, so an aspect ratio
    ''' of 2.5 keeps the keys square.
    ''' </summary>
    Private Const KEY_SIZE As Integer = 10
    Private Const ASPECT_RATIO As Single = 2.5

    Public Event Accept()

    Private m_kdLayout As KeyboardData
    Private m_lstButtons As New List(Of KeypadButton)
    Private m_intState As Integer = STATE_LOWER
    Private m_ktbCurrentInput As KeypadTextbox
    Private m_cHighlightColor As Color = Color.LightGray

#End Region

#Region "Properties"

    ''' <summary>
    ''' The box that the keys type into; setting it makes that box the active one.
    ''' </summary>
    Public Property CurrentInput As KeypadTextbox
        Get
            Return m_ktbCurrentInput
        End Get
        Set(value As KeypadTextbox)
            If m_ktbCurrentInput IsNot Nothing Then m_ktbCurrentInput.Active = False
            m_ktbCurrentInput = value
            If m_ktbCurrentInput IsNot Nothing Then m_ktbCurrentInput.Active = True
        End Set
    End Property

#End Region

#Region "Control Methods"

    ''' <summary>
    ''' The buttons are made once, as many as the largest state has keys; each state shows the first
    ''' of them and hides the rest.
    ''' </summary>
    Public Sub New()
        Dim kbButton As KeypadButton

        m_kdLayout = BuildLayout()

        For intIndex As Integer = 1 To m_kdLayout.MaxCount
            kbButton = New KeypadButton
            AddHandler kbButton.ButtonClick, AddressOf Key_ButtonClick
            m_lstButtons.Add(kbButton)
            Controls.Add(kbButton)
        Next

        ShowState(STATE_LOWER)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        LayoutKeys()
    End Sub

    Private Sub ShowState(intState As Integer)
        m_intState = intState
        LayoutKeys()
    End Sub

    ''' <summary>
    ''' Scales the state's keys into the largest area of the layout's aspect ratio that the client
    ''' area holds, centred in it.
    ''' </summary>
    Private Sub LayoutKeys()
        Dim lstKeys As List(Of KeyboardKey) = m_kdLayout.State(m_intState)
        Dim sngWidth As Single = ClientSize.Width
        Dim sngHeight As Single = ClientSize.Height
        Dim sngLeft As Single
        Dim sngTop As Single
        Dim sngScaleX As Single
        Dim sngScaleY As Single
        Dim rBounds As Rectangle
        Dim intLeft As Integer
        Dim intTop As Integer

        If sngHeight <= 0 OrElse sngWidth <= 0 Then Exit Sub

        If sngWidth / sngHeight > m_kdLayout.AspectRatio Then
            sngWidth = sngHeight * m_kdLayout.AspectRatio
        Else
            sngHeight = sngWidth / m_kdLayout.AspectRatio
        End If
        sngLeft = (ClientSize.Width - sngWidth) / 2
        sngTop = (ClientSize.Height - sngHeight) / 2
        sngScaleX = sngWidth / m_kdLayout(m_intState)
        sngScaleY = sngHeight / m_kdLayout.Height(m_intState)

        For intIndex As Integer = 0 To m_lstButtons.Count - 1
            If intIndex < lstKeys.Count Then
                ' Both edges are rounded, so neighbouring keys meet without gaps.
                rBounds = lstKeys(intIndex).Bounds
                intLeft = CInt(sngLeft + rBounds.Left * sngScaleX)
                intTop = CInt(sngTop + rBounds.Top * sngScaleY)
                m_lstButtons(intIndex).Bounds = New Rectangle(intLeft, intTop, CInt(sngLeft + rBounds.Right * sngScaleX) - intLeft, CInt(sngTop + rBounds.Bottom * sngScaleY) - intTop)
                m_lstButtons(intIndex).TextLarge = lstKeys(intIndex).Display
                If lstKeys(intIndex).Highlight <> 0 Then
                    m_lstButtons(intIndex).BackColor = m_cHighlightColor
                Else
                    m_lstButtons(intIndex).ResetBackColor()
                End If
                m_lstButtons(intIndex).Visible = True
            Else
                m_lstButtons(intIndex).Visible = False
            End If
        Next
    End Sub

#End Region

#Region "Key Handling"

    Private Sub Key_ButtonClick(sender As Object, e As EventArgs)
        Dim kKey As KeyboardKey = m_kdLayout.State(m_intState)(m_lstButtons.IndexOf(DirectCast(sender, KeypadButton)))

        If m_ktbCurrentInput IsNot Nothing Then
            If kKey.Command = COMMAND_DELETE Then
                m_ktbCurrentInput.DeleteKeypress()
            Else
                For Each cCharacter As Char In kKey.Value
                    m_ktbCurrentInput.ImmediateKeypress(cCharacter)
                Next
            End If
        End If

        If kKey.NewState <> STATE_NONE Then ShowState(kKey.NewState)

        If kKey.Command = COMMAND_ACCEPT Then RaiseEvent Accept()
    End Sub

#End Region

#Region "Layout"

    ''' <summary>
    ''' Letters in the upper state switch back to lower case, so shift holds for one letter.
    ''' </summary>
    Private Shared Function BuildLayout() As KeyboardData
        Dim kdLayout As New KeyboardData(ASPECT_RATIO)

        AddState(kdLayout.AddNewState(), "qwertyuiop", "asdfghjkl", "zxcvbnm", STATE_NONE, "Shift", STATE_UPPER, "123", STATE_SYMBOLS)
        AddState(kdLayout.AddNewState(), "QWERTYUIOP", "ASDFGHJKL", "ZXCVBNM", STATE_LOWER, "Shift", STATE_LOWER, "123", STATE_SYMBOLS)
        AddState(kdLayout.AddNewState(), "1234567890", "-/&.,'()%", "#+*"":!?", STATE_NONE, "$", STATE_NONE, "abc", STATE_LOWER)

        Return kdLayout
    End Function

    ''' <summary>
    ''' Three rows of character keys, the middle one half a key in, with a wide key before the third
    ''' row, Del after it, and a bottom row of switch key, space and OK.
    ''' </summary>
    Private Shared Sub AddState(lstKeys As List(Of KeyboardKey), strRow1 As String, strRow2 As String, strRow3 As String, intCharacterState As Integer, strWideKey As String, intWideKeyState As Integer, strSwitchKey As String, intSwitchState As Integer)
        Dim intIndex As Integer
        Dim intHalf As Integer = KEY_SIZE \ 2

        For intIndex = 0 To strRow1.Length - 1
            AddCharacterKey(lstKeys, intIndex * KEY_SIZE, 0, strRow1(intIndex), intCharacterState)
        Next
        For intIndex = 0 To strRow2.Length - 1
            AddCharacterKey(lstKeys, intHalf + intIndex * KEY_SIZE, KEY_SIZE, strRow2(intIndex), intCharacterState)
        Next

        ' A wide key that only switches state is highlighted; one that types is not.
        If intWideKeyState = STATE_NONE Then
            lstKeys.Add(New KeyboardKey(New Rectangle(0, 2 * KEY_SIZE, KEY_SIZE + intHalf, KEY_SIZE), strWideKey, strWideKey, String.Empty, STATE_NONE, 0))
        Else
            lstKeys.Add(New KeyboardKey(New Rectangle(0, 2 * KEY_SIZE, KEY_SIZE + intHalf, KEY_SIZE), strWideKey, String.Empty, String.Empty, intWideKeyState, 1))
        End If
        For intIndex = 0 To strRow3.Length - 1
            AddCharacterKey(lstKeys, KEY_SIZE + intHalf + intIndex * KEY_SIZE, 2 * KEY_SIZE, strRow3(intIndex), intCharacterState)
        Next
        lstKeys.Add(New KeyboardKey(New Rectangle(8 * KEY_SIZE + intHalf, 2 * KEY_SIZE, KEY_SIZE + intHalf, KEY_SIZE), "Del", String.Empty, COMMAND_DELETE, STATE_NONE, 1))

        lstKeys.Add(New KeyboardKey(New Rectangle(0, 3 * KEY_SIZE, 2 * KEY_SIZE, KEY_SIZE), strSwitchKey, String.Empty, String.Empty, intSwitchState, 1))
        lstKeys.Add(New KeyboardKey(New Rectangle(2 * KEY_SIZE, 3 * KEY_SIZE, 6 * KEY_SIZE, KEY_SIZE), "Space", " ", String.Empty, STATE_NONE, 0))
        lstKeys.Add(New KeyboardKey(New Rectangle(8 * KEY_SIZE, 3 * KEY_SIZE, 2 * KEY_SIZE, KEY_SIZE), "OK", String.Empty, COMMAND_ACCEPT, STATE_NONE, 1))
    End Sub

    Private Shared Sub AddCharacterKey(lstKeys As List(Of KeyboardKey), intLeft As Integer, intTop As Integer, cCharacter As Char, intNewState As Integer)
        lstKeys.Add(New KeyboardKey(New Rectangle(intLeft, intTop, KEY_SIZE, KEY_SIZE), cCharacter, cCharacter, String.Empty, intNewState, 0))
    End Sub

#End Region

End Class
