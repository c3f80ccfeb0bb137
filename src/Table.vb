' Base for record classes that tracks whether a record is new or has unsaved edits, and raises
' PropertyChanged for bound controls.
Imports System.ComponentModel

Public MustInherit Class Table

  Implements INotifyPropertyChanged

  Private m_blnNewRecord As Boolean = True
  Private m_blnDirtyRecord As Boolean = False

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Public ReadOnly Property NewRecord As Boolean
    Get
      Return m_blnNewRecord
    End Get
  End Property

  Public ReadOnly Property DirtyRecord As Boolean
    Get
      Return m_blnDirtyRecord
    End Get
  End Property

  ''' <summary>
  ''' Records start new and clean; calling this after a load or save makes them count as stored and
  ''' unchanged.
  ''' </summary>
  Public Sub AcceptChanges()
    m_blnNewRecord = False
    m_blnDirtyRecord = False
  End Sub

  Public Sub MarkDirty()
    m_blnDirtyRecord = True
  End Sub

  Protected Sub OnChange(strProperty As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strProperty))
  End Sub

End Class
