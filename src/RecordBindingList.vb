' Binding list that keeps every item taken out through Remove, RemoveAt or Clear in RemovedItems,
' so a later save can delete their rows.
Imports System.ComponentModel

Public Class RecordBindingList(Of T)

  Inherits BindingList(Of T)

  Private m_lstRemoved As New List(Of T)

  Public ReadOnly Property RemovedItems As List(Of T)
    Get
      Return m_lstRemoved
    End Get
  End Property

  Protected Overrides Sub ClearItems()

    Dim recOriginal As T

    For Each recOriginal In Me
      m_lstRemoved.Add(recOriginal)
    Next

    MyBase.ClearItems()

  End Sub

  Protected Overrides Sub RemoveItem(index As Integer)

    m_lstRemoved.Add(Me(index))
    MyBase.RemoveItem(index)

  End Sub

End Class
