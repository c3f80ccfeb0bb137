' Describes one key: its bounds, display text, value, command string and two integers for a new
' state and a highlight. All are fixed by the constructor and exposed only through read-only
' properties.
Imports System.Drawing

Public Class KeyboardKey
    Private m_rBounds As Rectangle
    Private m_strDisplay As String
    Private m_strValue As String
    Private m_strCommand As String
    Private m_intNewState As Integer
    Private m_intHighlight As Integer

    ''' <summary>
    ''' A key never changes once built, so every value is given here.
    ''' </summary>
    Public Sub New(ByVal rBounds As Rectangle, ByVal strDisplay As String, ByVal strValue As String, ByVal strCommand As String, ByVal intNewState As Integer, ByVal intHighlight As Integer)
        m_rBounds = rBounds
        m_strDisplay = strDisplay
        m_strValue = strValue
        m_strCommand = strCommand
        m_intNewState = intNewState
        m_intHighlight = intHighlight
    End Sub

    ''' <summary>
    ''' KeyboardData reads Left + Width and Top + Height from these bounds to size a state.
    ''' </summary>
    Public ReadOnly Property Bounds() As Rectangle
        Get
            Return m_rBounds
        End Get
    End Property

    Public ReadOnly Property Display() As String
        Get
            Return m_strDisplay
        End Get
    End Property

    Public ReadOnly Property Value() As String
        Get
            Return m_strValue
        End Get
    End Property

    Public ReadOnly Property Command() As String
        Get
            Return m_strCommand
        End Get
    End Property

    Public ReadOnly Property NewState() As Integer
        Get
            Return m_intNewState
        End Get
    End Property

    Public ReadOnly Property Highlight() As Integer
        Get
            Return m_intHighlight
        End Get
    End Property

End Class
