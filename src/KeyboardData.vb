''' <summary>
''' Holds a keyboard layout as an aspect ratio plus a list of states, each a list of keys indexed in
''' the order AddNewState was called. Callers fill a state through the list AddNewState returns. The
''' size properties scan that list on every read, so they follow keys added later.
''' </summary>
Public Class KeyboardData
    Private m_sngAspectRatio As Single
    Private m_lstStates As New List(Of List(Of KeyboardKey))

    Public ReadOnly Property AspectRatio() As Single
        Get
            Return m_sngAspectRatio
        End Get
    End Property

    ''' <summary>
    ''' This is the default property: the largest right edge among the state's keys, e.g. a key at
    ''' Left 0 with Width 40 and another at Left 40 with Width 60 give 100. An empty state gives 0,
    ''' and an index past the added states throws.
    ''' </summary>
    Default Public ReadOnly Property Width(ByVal intState As Integer) As Integer
        Get
            Dim intWidth As Integer

            For Each kKey As KeyboardKey In m_lstStates(intState)
                If kKey.Bounds.Left + kKey.Bounds.Width > intWidth Then
                    intWidth = kKey.Bounds.Left + kKey.Bounds.Width
                End If
            Next

            Return intWidth
        End Get
    End Property

    Public ReadOnly Property Height(ByVal intState As Integer) As Integer
        Get
            Dim intHeight As Integer

            For Each kKey As KeyboardKey In m_lstStates(intState)
                If kKey.Bounds.Top + kKey.Bounds.Height > intHeight Then
                    intHeight = kKey.Bounds.Top + kKey.Bounds.Height
                End If
            Next

            Return intHeight
        End Get
    End Property

    Public ReadOnly Property MaxCount() As Integer
        Get
            Dim intCount As Integer

            ' Gives the largest key count over all states, or 0 when no state has been added.
            For Each lstState As List(Of KeyboardKey) In m_lstStates
                If lstState.Count > intCount Then intCount = lstState.Count
            Next lstState

            Return intCount
        End Get
    End Property

    Public ReadOnly Property State(ByVal intState As Integer) As List(Of KeyboardKey)
        Get
            Return m_lstStates(intState)
        End Get
    End Property

    Public Sub New(ByVal sngAspectRatio As Single)
        m_sngAspectRatio = sngAspectRatio
    End Sub

    Public Function AddNewState() As List(Of KeyboardKey)
        Dim lstList As New List(Of KeyboardKey)

        m_lstStates.Add(lstList)

        Return lstList
    End Function

End Class
