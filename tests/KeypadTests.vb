''' <summary>
''' The keypad's entry rules: multi-tap on a text box, and MaxLength on both kinds of box and
''' from the keyboard.
''' </summary>
<Collection(ProgramCollection.NAME)>
Public Class KeypadTests
    Implements IDisposable

#Region "Variables"

    Private m_frmHost As New Form
    Private m_kKeypad As New Keypad With {.Size = New Size(234, 187)}
    Private m_ktbInput As New KeypadTextbox

    Public Sub New()
        m_frmHost.Controls.Add(m_kKeypad)
        m_frmHost.Controls.Add(m_ktbInput)
        m_frmHost.Show()
        m_kKeypad.CurrentInput = m_ktbInput
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_frmHost.Close()
        m_frmHost.Dispose()
    End Sub

#End Region

#Region "Rules"

    ''' <summary>
    ''' Presses of one key step through its digit and letters in place; another key, or a pause,
    ''' commits the character.
    ''' </summary>
    <Fact>
    Public Sub MultiTapStepsThroughTheKeyAndCommitsOnAnotherKeyOrAPause()
        For intPress As Integer = 1 To 3
            Press(Key(m_kKeypad, "2"))
        Next
        Assert.Equal("B", m_ktbInput.Text)
        Assert.Equal(1, m_ktbInput.SelectionLength)

        Press(Key(m_kKeypad, "3"))
        Assert.Equal("B3", m_ktbInput.Text)
        Assert.Equal(1, m_ktbInput.SelectionStart)

        Pump(1300)
        Assert.Equal(2, m_ktbInput.SelectionStart)
        Assert.Equal(0, m_ktbInput.SelectionLength)

        Press(Key(m_kKeypad, "3"))
        Assert.Equal("B33", m_ktbInput.Text)
    End Sub

    <Fact>
    Public Sub FullBoxTakesNoNewCharacter()
        m_ktbInput.MaxLength = 2
        Press(Key(m_kKeypad, "7"))
        Press(Key(m_kKeypad, "8"))
        Press(Key(m_kKeypad, "8"))
        Press(Key(m_kKeypad, "9"))
        Assert.Equal("7T", m_ktbInput.Text)

        m_ktbInput.Numeric = True
        m_kKeypad.CurrentInput = m_ktbInput
        m_ktbInput.Text = "1"
        m_ktbInput.SelectionStart = 1
        TypeText(m_kKeypad, "234")
        Assert.Equal("12", m_ktbInput.Text)

        ' The search keyboard types straight into the box, which keeps to MaxLength itself.
        Using kKeyboard As New Keyboard With {.Size = New Size(234, 94)}
            m_frmHost.Controls.Add(kKeyboard)
            kKeyboard.CurrentInput = m_ktbInput
            TypeText(kKeyboard, "ab")
        End Using
        Assert.Equal("12", m_ktbInput.Text)
    End Sub

#End Region

End Class
