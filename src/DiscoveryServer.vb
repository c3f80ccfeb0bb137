Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.Net

''' <summary>
''' Lets a PC find this device on the network: each UDP datagram that arrives while Available is
''' answered to its sender with the device's ID and name, so the PC learns the address to sync with.
''' </summary>
Public Class DiscoveryServer : Implements IDisposable

#Region "Variables"

    Private m_intServerPort As Integer

    Private m_blnAvailable As Boolean

    Private m_tListenThread As Thread
    Private m_mreExitThread As ManualResetEvent
    Private m_mreThreadExited As ManualResetEvent

#End Region

#Region "Properties"

    ''' <summary>
    ''' Off while the device is busy, so that no PC starts a sync then.
    ''' </summary>
    Public Property Available() As Boolean
        Get
            SyncLock Me
                Return m_blnAvailable
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock Me
                m_blnAvailable = value
            End SyncLock
        End Set
    End Property

#End Region

#Region "Listener"

    Public Sub New(ByVal intPort As Integer)
        m_intServerPort = intPort

        m_mreExitThread = New ManualResetEvent(False)
        m_mreThreadExited = New ManualResetEvent(False)

        m_tListenThread = New Thread(AddressOf ListenThreadProc)
        m_tListenThread.Name = "Discovery listener thread"
        m_tListenThread.Start()
    End Sub

    Private Sub ListenThreadProc()
        Dim ucListener As UdpClient = Nothing
        Dim ipeSender As IPEndPoint = Nothing

        Try
            ucListener = New UdpClient(New IPEndPoint(IPAddress.Any, m_intServerPort))

            Do
                Try
                    If m_mreExitThread.WaitOne(0, False) = True Then
                        Exit Do
                    End If

                    ' Polling keeps the exit signal seen within half a second.
                    If ucListener.Client.Poll(500000, SelectMode.SelectRead) Then
                        ucListener.Receive(ipeSender)

                        ' While unavailable the datagram is read and dropped unanswered.
                        If Available Then SendReply(ucListener, ipeSender)
                    End If

                Catch ex As Exception
                    ' A sender that has gone away must not end the listener.

                End Try
            Loop

        Catch ex As Exception
            ' The port could not be opened; there is nothing to listen on.

        Finally
            If ucListener IsNot Nothing Then ucListener.Close()
        End Try

        m_mreThreadExited.Set()
    End Sub

    Private Sub SendReply(ByVal ucListener As UdpClient, ByVal ipeSender As IPEndPoint)
        Using msReply As New MemoryStream
            msReply.WriteString(Settings.DeviceID.ToString())
            msReply.WriteString(Settings.DeviceName)
            ucListener.Send(msReply.ToArray(), CInt(msReply.Length), ipeSender)
        End Using
    End Sub

#End Region

#Region "IDisposable Support"
    Private m_blnDisposed As Boolean ' To detect redundant calls

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_blnDisposed Then
            If disposing Then
                ' Signal the listener thread to exit and wait for it to close the port.
                m_mreExitThread.Set()
                m_mreThreadExited.WaitOne()
            End If
        End If
        Me.m_blnDisposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
