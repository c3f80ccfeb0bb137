' Plays optional success and failure sounds loaded from WAV files beside the executing assembly,
' and on failure also shows a modal message form. Initialize must run before either Emit method
' plays anything; if a file is missing or fails to load, that sound is skipped silently.
Imports System.Media
Imports System.Reflection
Imports System.IO

Public Class Hardware

  Private Shared m_spSuccess As SoundPlayer
  Private Shared m_spFailure As SoundPlayer

  Public Shared Sub Initialize()
    Try
      m_spSuccess = New SoundPlayer(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Success.wav"))
      m_spSuccess.Load()
    Catch
      ' Leaving the player as Nothing is what the Emit methods test to skip playback.
      m_spSuccess = Nothing
    End Try
    Try
      m_spFailure = New SoundPlayer(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Failure.wav"))
      m_spFailure.Load()
    Catch
      m_spFailure = Nothing
    End Try
  End Sub

  Public Shared Sub EmitSuccess()
    If m_spSuccess IsNot Nothing Then
      m_spSuccess.Play()
    End If
  End Sub

  Public Shared Sub EmitFailure(strMessage As String, strCaption As String)
    If m_spFailure IsNot Nothing Then
      m_spFailure.Play()
    End If

    Using frmMsgBox As New frmMessageBox()
      frmMsgBox.Text = strCaption
      frmMsgBox.Message = strMessage
      frmMsgBox.ShowDialog()
    End Using
  End Sub

End Class
