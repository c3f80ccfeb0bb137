' Stand-in for the handheld's barcode decoder (HSM.Embedded.Decoding.DecodeAssembly), which exists
' only on the device. The text file named by the environment variable SCANNER_INPUT is its trigger:
' each line appended to that file after Connect is raised as one successful decode.
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace HSM.Embedded.Decoding

    Public Class DecodeAssembly
        Implements IDisposable

#Region "Types"

        Public Enum RetailCodes
            EAN13
            EAN13_ADDENDA
            EAN8
            EAN8_ADDENDA
            UPCE0
            UPCE0_ADDENDA
            UPCA
            UPCA_ADDENDA
            UPCA_CHECKDIGIT
        End Enum

        Public Enum LinearCodes
            CODE39
        End Enum

        Public Enum DecodeSetting
            TriggerMode
        End Enum

        Public Enum ResultCodes
            NoError
        End Enum

        Public Class DecodeEventArgs
            Inherits EventArgs

            Private m_rcResultCode As ResultCodes
            Private m_strMessage As String

            Public ReadOnly Property ResultCode As ResultCodes
                Get
                    Return m_rcResultCode
                End Get
            End Property

            Public ReadOnly Property Message As String
                Get
                    Return m_strMessage
                End Get
            End Property

            Public Sub New(ByVal rcResultCode As ResultCodes, ByVal strMessage As String)
                m_rcResultCode = rcResultCode
                m_strMessage = strMessage
            End Sub
        End Class

#End Region

#Region "Variables"

        Private Const INPUT_VARIABLE As String = "SCANNER_INPUT"
        Private Const POLL_INTERVAL As Integer = 100

        Public Event DecodeEvent(ByVal sender As Object, ByVal e As DecodeEventArgs)

        ''' <summary>
        ''' Keyed by the boxed enum value, so settings of different enum types never collide.
        ''' </summary>
        Private m_dicProperties As New Dictionary(Of [Enum], Integer)
        Private m_strInputPath As String
        Private m_lngPosition As Long
        Private m_tWatchThread As Thread
        Private m_mreExitThread As ManualResetEvent

#End Region

#Region "Decoder Methods"

        ''' <summary>
        ''' Throws when SCANNER_INPUT is unset, as a device without a decoder does. Only lines written
        ''' after this call count, so an old file replays nothing.
        ''' </summary>
        Public Sub Connect()
            m_strInputPath = Environment.GetEnvironmentVariable(INPUT_VARIABLE)
            If String.IsNullOrEmpty(m_strInputPath) Then
                Throw New InvalidOperationException("No decoder: " & INPUT_VARIABLE & " is not set.")
            End If

            If File.Exists(m_strInputPath) Then m_lngPosition = New FileInfo(m_strInputPath).Length

            m_mreExitThread = New ManualResetEvent(False)
            m_tWatchThread = New Thread(AddressOf WatchThreadProc)
            m_tWatchThread.Name = "Decoder input thread"
            m_tWatchThread.IsBackground = True
            m_tWatchThread.Start()
        End Sub

        Public Sub Disconnect()
            If m_tWatchThread IsNot Nothing Then
                m_mreExitThread.Set()
                m_tWatchThread.Join()
                m_tWatchThread = Nothing
            End If
        End Sub

        Public Sub SetDecoderProperty(ByVal eProperty As [Enum], ByVal intValue As Integer)
            m_dicProperties(eProperty) = intValue
        End Sub

        Public Function GetDecoderProperty(ByVal eProperty As [Enum]) As Integer
            Dim intValue As Integer
            m_dicProperties.TryGetValue(eProperty, intValue)
            Return intValue
        End Function

        ''' <summary>
        ''' The input file is read all the time while connected, so a scan has nothing more to start.
        ''' </summary>
        Public Sub ScanBarcode()
        End Sub

        Public Sub CancelScanBarcode()
        End Sub

#End Region

#Region "Input Thread"

        ''' <summary>
        ''' Polls the file for complete new lines; a line still being written waits for its line end.
        ''' </summary>
        Private Sub WatchThreadProc()
            Dim lstPending As New List(Of Byte)
            Dim abyBuffer(4095) As Byte
            Dim intRead As Integer
            Dim intEnd As Integer
            Dim strLine As String

            Do Until m_mreExitThread.WaitOne(POLL_INTERVAL, False)
                Try
                    If File.Exists(m_strInputPath) Then
                        Using fsInput As New FileStream(m_strInputPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                            ' A file that shrank was replaced, so it is read again from its start.
                            If fsInput.Length < m_lngPosition Then m_lngPosition = 0
                            fsInput.Position = m_lngPosition
                            intRead = fsInput.Read(abyBuffer, 0, abyBuffer.Length)
                            Do While intRead > 0
                                lstPending.AddRange(abyBuffer.Take(intRead))
                                m_lngPosition += intRead
                                intRead = fsInput.Read(abyBuffer, 0, abyBuffer.Length)
                            Loop
                        End Using
                    End If
                Catch ex As IOException
                    ' The file may be replaced while it is read; the next poll tries again.
                End Try

                intEnd = lstPending.IndexOf(10)
                Do While intEnd >= 0
                    strLine = Encoding.UTF8.GetString(lstPending.ToArray(), 0, intEnd).TrimEnd(ChrW(13))
                    lstPending.RemoveRange(0, intEnd + 1)
                    If strLine.Length > 0 Then
                        RaiseEvent DecodeEvent(Me, New DecodeEventArgs(ResultCodes.NoError, strLine))
                    End If
                    intEnd = lstPending.IndexOf(10)
                Loop
            Loop
        End Sub

#End Region

#Region "IDisposable Support"

        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
        End Sub

#End Region

    End Class

End Namespace
