Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.IO.Compression
Imports System.Net

''' <summary>
''' Runs one background thread that listens on a TCP port and serves one device connection at a
''' time. For each request it reads one command byte, runs that command's handler and answers with
''' the same byte as an acknowledgement. Connections are accepted only while Enabled is True, and
''' Dispose stops the thread.
''' </summary>
Public Class SyncServer : Implements IDisposable

    ' The sync algorithm runs on each device.
    ' 1. PrepareUploadProducts command is issued
    ' 2. Repeatedly: BatchUploadProducts is issued with up to [ThreadMaxBatchSize] records until all records are uploaded.
    '
    ' Commands work like remote procedure calls. Server gets one command, does stuff, returns response.

    Private Enum SyncCommand As Byte

        ''' <summary>
        ''' Each value is also the byte a handler writes back when it finishes, so the client can
        ''' match each response to its request. Bytes not listed here fall through the dispatch
        ''' without a reply.
        ''' </summary>
        Ping = &H0

        ''' <summary>
        ''' Products and barcodes follow the same two-step upload: one Prepare command, then
        ''' repeated Batch commands.
        ''' </summary>
        PrepareUploadProducts = &H1
        BatchUploadProducts = &H2

        PrepareUploadBarcodes = &H3
        BatchUploadBarcodes = &H4

        DownloadConfiguration = &H5
        UploadConfiguration = &H6

        GetProductDataTimestamp = &H7
        SetProductDataTimestamp = &H8

        ''' <summary>
        ''' KillApplication ends the whole program after acknowledging, while ExitSync ends only the
        ''' current session.
        ''' </summary>
        KillApplication = &HFE
        ExitSync = &HFF

    End Enum

    ''' <summary>
    ''' The root element is written as Settings rather than the class name, so a client uploading
    ''' settings must use the same root.
    ''' </summary>
    <Xml.Serialization.XmlRoot("Settings")>
    Public Class DeviceSettings ' This struct helps serialize the Settings to XML
        Public DeviceName As String
        Public LabelPrinterDpiX As Integer
        Public LabelPrinterDpiY As Integer
        Public LabelWidthDots As Integer
        Public LabelHeightDots As Integer
        Public LabelTearOffDistance As Integer
        Public LabelPrinterMac As String
        Public LabelPriceFontSize As Single
        Public LabelPriceDollarDigits As Integer
        Public LabelDescriptionFontSize As Single
        Public LabelCodeFontSize As Single
        Public LabelPrinterTone As Integer
        Public LabelPrinterSpeed As Integer
        Public LabelDescriptionWidth As Integer
        Public LabelBarcodeSize As Integer
        Public LabelBarcodeMargin As Integer

        ''' <summary>
        ''' Produces indented XML with no declaration. Because of the empty prefix and namespace
        ''' pair, the default xsi and xsd namespace attributes are also left out.
        ''' </summary>
        Public Function Serialize() As String
            Dim xsSerializer As New Xml.Serialization.XmlSerializer(GetType(DeviceSettings))
            Dim xsnNamespaces As New Xml.Serialization.XmlSerializerNamespaces
            xsnNamespaces.Add("", "")
            Using sw As New StringWriter()
                Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(sw, New Xml.XmlWriterSettings() With {
                    .OmitXmlDeclaration = True,
                    .Indent = True})
                    xsSerializer.Serialize(writer, Me, xsnNamespaces)
                End Using
                Return sw.GetStringBuilder().ToString()
            End Using
        End Function

        Public Shared Function Deserialize(strSettings As String) As DeviceSettings
            Dim xsSerializer As New Xml.Serialization.XmlSerializer(GetType(DeviceSettings))
            Using sr As New StringReader(strSettings)
                ' Malformed XML or a different root element makes the serializer throw, which ends
                ' the sync session through the caller's exception handling.
                Return xsSerializer.Deserialize(sr)
            End Using
        End Function

    End Class

    ''' <summary>
    ''' Both events are raised on the listener thread, so UI handlers must marshal to their own
    ''' thread. SyncFinish is raised on normal exit and on error, but not after KillApplication.
    ''' </summary>
    Public Event SyncStart(sender As Object, e As EventArgs)
    Public Event SyncFinish(sender As Object, e As EventArgs)

    Private m_intServerPort As Integer

    ''' <summary>
    ''' Starts False, so the listener leaves incoming connections queued until Enabled is set.
    ''' </summary>
    Private m_blnEnabled As Boolean

    Private m_tListenThread As Thread
    ''' <summary>
    ''' Set by Dispose to ask the listener loop to stop.
    ''' </summary>
    Private m_mreExitThread As ManualResetEvent
    ''' <summary>
    ''' Set by the listener thread just before it returns, so Dispose can block until the port is
    ''' released.
    ''' </summary>
    Private m_mreThreadExited As ManualResetEvent

    ''' <summary>
    ''' Reads and writes lock on Me, the same lock the listener takes when it samples this flag
    ''' before accepting.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            SyncLock Me
                Return m_blnEnabled
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock Me
                m_blnEnabled = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The listener thread starts, and the port is bound, as soon as the object is built. A bind
    ''' failure is swallowed inside the thread, which then just exits.
    ''' </summary>
    Public Sub New(ByVal intPort As Integer)
        m_intServerPort = intPort

        m_mreExitThread = New ManualResetEvent(False)
        m_mreThreadExited = New ManualResetEvent(False)

        m_tListenThread = New Thread(AddressOf ListenThreadProc)
        m_tListenThread.Name = "Sync listener thread"
        m_tListenThread.Start()

    End Sub

    Private Sub ListenThreadProc()
        Dim tlListener As TcpListener = Nothing
        Dim blnEnabled As Boolean

        Try
            tlListener = New TcpListener(New IPEndPoint(IPAddress.Any, m_intServerPort))
            tlListener.Start()

            Do
                Try
                    ' Waiting on the exit event doubles as a 500 ms poll interval, so a stop
                    ' request is noticed within half a second while idle.
                    If m_mreExitThread.WaitOne(500, False) = True Then
                        Exit Do
                    End If

                    ' Pending is checked first so that AcceptTcpClient never blocks. A blocking
                    ' accept would stop the loop from seeing the exit event.
                    If tlListener.Pending Then
                        SyncLock Me
                            blnEnabled = m_blnEnabled
                        End SyncLock

                        ' While disabled, pending connections are not accepted and stay in the
                        ' listener's backlog until Enabled is turned on again.
                        If blnEnabled Then
                            Try
                                ' The session runs on this thread, so no other connection is
                                ' served, and no exit request is seen, until it returns.
                                SyncServerProc(tlListener.AcceptTcpClient())
                            Catch ex As Exception
                                ' Ignore exceptions otherwise the thread would croak if the other party broke connection.
                            End Try
                        End If
                    End If

                Catch ex As Exception
                    ' Just silence all other non-fatal exceptions.

                End Try
            Loop

        Catch ex As Exception
            ' Silence fatal exceptions
            ' We're just exiting now.

        Finally
            Try
                If tlListener IsNot Nothing Then tlListener.Stop()
            Catch ex As Exception
                ' Ignore errors
            End Try
        End Try

        ' Reached on every exit path, including a failed bind, so a Dispose waiting on this event
        ' does not hang.
        m_mreThreadExited.Set()

    End Sub

    Private Sub SyncServerProc(ByVal tcClient As TcpClient)
        Dim ntwStream As NetworkStream

        RaiseEvent SyncStart(Me, EventArgs.Empty)

        Try
            ntwStream = tcClient.GetStream()

            Dim scCommand As SyncCommand

            Try
                Do
                    ' Each handler consumes its own arguments from the stream before the loop
                    ' reads the next command byte.
                    scCommand = ntwStream.ReadByte()

                    ' Dispatch the command to corresponding handlers within this thread.
                    Select Case scCommand

                        Case SyncCommand.Ping
                            HandlePing(ntwStream)

                        Case SyncCommand.PrepareUploadProducts
                            HandlePrepareUploadProducts(ntwStream)

                        Case SyncCommand.BatchUploadProducts
                            HandleBatchUploadProducts(ntwStream)

                        Case SyncCommand.PrepareUploadBarcodes
                            HandlePrepareUploadBarcodes(ntwStream)

                        Case SyncCommand.BatchUploadBarcodes
                            HandleBatchUploadBarcodes(ntwStream)

                        Case SyncCommand.DownloadConfiguration
                            HandleDownloadConfiguration(ntwStream)

                        Case SyncCommand.UploadConfiguration
                            HandleUploadConfiguration(ntwStream)

                        Case SyncCommand.GetProductDataTimestamp
                            HandleGetProductDataTimestamp(ntwStream)

                        Case SyncCommand.SetProductDataTimestamp
                            HandleSetProductDataTimestamp(ntwStream)

                        ' The acknowledgement is sent and the client closed before the program
                        ' exits. Return skips the SyncFinish at the end of this method.
                        Case SyncCommand.KillApplication
                            ntwStream.WriteByte(SyncCommand.KillApplication)
                            tcClient.Close()

                            Application.Exit()

                            Return

                        ' The only normal way out of the loop. SyncFinish is then raised after the
                        ' stream is disposed.
                        Case SyncCommand.ExitSync
                            ntwStream.WriteByte(SyncCommand.ExitSync)
                            Exit Do

                    End Select
                Loop
            Finally
                If ntwStream IsNot Nothing Then
                    ntwStream.Dispose()
                End If
            End Try

        Catch ex As Exception
            ' On any error SyncFinish is still raised and the client closed. The exception is then
            ' rethrown to the listener loop, which ignores it.
            Try
                RaiseEvent SyncFinish(Me, EventArgs.Empty)
            Catch
                ' Ignore errors, throw original exception
            End Try

            Try
                tcClient.Close()
            Catch
                ' Ignore errors, throw original exception
            End Try

            Throw

        End Try

        RaiseEvent SyncFinish(Me, EventArgs.Empty)

    End Sub

    Private Sub HandlePing(nsStream As NetworkStream)
        nsStream.WriteByte(SyncCommand.Ping)
    End Sub

    Private Sub HandlePrepareUploadProducts(ByVal nsStream As NetworkStream)
        ' Runs before any batch in the upload sequence described at the top of the class. Batches
        ' do not call Truncate themselves.
        DbProduct.Truncate()
        nsStream.WriteByte(SyncCommand.PrepareUploadProducts)
    End Sub

    Private Sub HandleBatchUploadProducts(nsStream As NetworkStream)
        Dim lstProducts As New List(Of DbProduct)
        ' Batch header order on the wire is the compression flag, then the record count, then the
        ' byte length of the payload that follows.
        Dim blnCompression As Boolean = nsStream.ReadBoolean()
        Dim intRecordCount As Integer = nsStream.ReadInteger()
        Dim intPayloadSize As Integer = nsStream.ReadInteger()

        ' The whole payload is read into memory before any record is parsed. For example, a count
        ' of 3 with a payload size of 120 buffers 120 bytes, then calls FromStream three times on
        ' that buffer.
        Using msRecords As MemoryStream = nsStream.GetMemoryStream(intPayloadSize)
            If blnCompression Then
                ' When flagged, the buffer holds raw Deflate data, and records are parsed from the
                ' decompressed view instead.
                Using dsDecompressedStream As New DeflateStream(msRecords, CompressionMode.Decompress)
                    For i As Integer = 0 To intRecordCount - 1
                        lstProducts.Add(DbProduct.FromStream(dsDecompressedStream))
                    Next
                End Using
            Else
                For i As Integer = 0 To intRecordCount - 1
                    lstProducts.Add(DbProduct.FromStream(msRecords))
                Next
            End If
        End Using

        ' Records are imported only after the whole batch has parsed. If parsing throws, none of
        ' the batch is imported and no acknowledgement is sent.
        DbProduct.ImportRecords(lstProducts)

        ' The reply byte tells the client it can send the next batch.
        nsStream.WriteByte(SyncCommand.BatchUploadProducts)
    End Sub

    Private Sub HandlePrepareUploadBarcodes(ByVal nsStream As NetworkStream)
        DbBarcode.Truncate()
        nsStream.WriteByte(SyncCommand.PrepareUploadBarcodes)
    End Sub

    ''' <summary>
    ''' Same wire format and parsing steps as HandleBatchUploadProducts, but for barcode records.
    ''' </summary>
    Private Sub HandleBatchUploadBarcodes(nsStream As NetworkStream)
        Dim lstBarcodes As New List(Of DbBarcode)
        Dim blnCompression As Boolean = nsStream.ReadBoolean()
        Dim intRecordCount As Integer = nsStream.ReadInteger()
        Dim intPayloadSize As Integer = nsStream.ReadInteger()

        Using msRecords As MemoryStream = nsStream.GetMemoryStream(intPayloadSize)
            If blnCompression Then
                Using dsDecompressedStream As New DeflateStream(msRecords, CompressionMode.Decompress)
                    For i As Integer = 0 To intRecordCount - 1
                        lstBarcodes.Add(DbBarcode.FromStream(dsDecompressedStream))
                    Next
                End Using
            Else
                For i As Integer = 0 To intRecordCount - 1
                    lstBarcodes.Add(DbBarcode.FromStream(msRecords))
                Next
            End If
        End Using

        DbBarcode.ImportRecords(lstBarcodes)

        nsStream.WriteByte(SyncCommand.BatchUploadBarcodes)
    End Sub

    Private Sub HandleDownloadConfiguration(ByVal nsStream As NetworkStream)
        ' Each field copied here must also exist in DeviceSettings and be copied back in
        ' HandleUploadConfiguration, or it is silently left out of the round trip.
        Dim dsSettings As New DeviceSettings

        dsSettings.DeviceName = Settings.DeviceName
        dsSettings.LabelPrinterDpiX = Settings.LabelPrinterDpiX
        dsSettings.LabelPrinterDpiY = Settings.LabelPrinterDpiY
        dsSettings.LabelWidthDots = Settings.LabelWidthDots
        dsSettings.LabelHeightDots = Settings.LabelHeightDots
        dsSettings.LabelTearOffDistance = Settings.LabelTearOffDistance
        dsSettings.LabelPrinterMac = Settings.LabelPrinterMac
        dsSettings.LabelPriceFontSize = Settings.LabelPriceFontSize
        dsSettings.LabelPriceDollarDigits = Settings.LabelPriceDollarDigits
        dsSettings.LabelDescriptionFontSize = Settings.LabelDescriptionFontSize
        dsSettings.LabelCodeFontSize = Settings.LabelCodeFontSize
        dsSettings.LabelPrinterTone = Settings.LabelPrinterTone
        dsSettings.LabelPrinterSpeed = Settings.LabelPrinterSpeed
        dsSettings.LabelDescriptionWidth = Settings.LabelDescriptionWidth
        dsSettings.LabelBarcodeSize = Settings.LabelBarcodeSize
        dsSettings.LabelBarcodeMargin = Settings.LabelBarcodeMargin

        nsStream.WriteString(dsSettings.Serialize())

        ' The XML string is sent before the acknowledgement byte, so the client reads the string
        ' first.
        nsStream.WriteByte(SyncCommand.DownloadConfiguration)
    End Sub

    Private Sub HandleUploadConfiguration(nsStream As NetworkStream)
        Dim dsSettings As DeviceSettings

        dsSettings = DeviceSettings.Deserialize(nsStream.ReadString())

        Settings.DeviceName = dsSettings.DeviceName
        Settings.LabelPrinterDpiX = dsSettings.LabelPrinterDpiX
        Settings.LabelPrinterDpiY = dsSettings.LabelPrinterDpiY
        Settings.LabelWidthDots = dsSettings.LabelWidthDots
        Settings.LabelHeightDots = dsSettings.LabelHeightDots
        Settings.LabelTearOffDistance = dsSettings.LabelTearOffDistance
        Settings.LabelPrinterMac = dsSettings.LabelPrinterMac
        Settings.LabelPriceFontSize = dsSettings.LabelPriceFontSize
        Settings.LabelPriceDollarDigits = dsSettings.LabelPriceDollarDigits
        Settings.LabelDescriptionFontSize = dsSettings.LabelDescriptionFontSize
        Settings.LabelCodeFontSize = dsSettings.LabelCodeFontSize
        Settings.LabelPrinterTone = dsSettings.LabelPrinterTone
        Settings.LabelPrinterSpeed = dsSettings.LabelPrinterSpeed
        Settings.LabelDescriptionWidth = dsSettings.LabelDescriptionWidth
        Settings.LabelBarcodeSize = dsSettings.LabelBarcodeSize
        Settings.LabelBarcodeMargin = dsSettings.LabelBarcodeMargin
        ' Settings are saved once, after every field has been assigned.
        Settings.SaveSettings()

        nsStream.WriteByte(SyncCommand.UploadConfiguration)
    End Sub

    Private Sub HandleGetProductDataTimestamp(ByVal nsStream As NetworkStream)
        ' The timestamp comes before the acknowledgement byte in the reply.
        nsStream.WriteDateTime(Settings.ProductDataTimestamp)
        nsStream.WriteByte(SyncCommand.GetProductDataTimestamp)
    End Sub

    Private Sub HandleSetProductDataTimestamp(ByVal nsStream As NetworkStream)
        Settings.ProductDataTimestamp = nsStream.ReadDateTime
        ' Saved right away rather than waiting for a later command.
        Settings.SaveSettings()
        nsStream.WriteByte(SyncCommand.SetProductDataTimestamp)
    End Sub

#Region "IDisposable Support"
    Private m_blnDisposed As Boolean ' To detect redundant calls

    ' IDisposable 
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Later calls skip the shutdown, since the flag is set after the first call.
        If Not Me.m_blnDisposed Then
            ' Disposal blocks until the listener thread exits. That takes up to about 500 ms when
            ' idle, or until a running sync session ends, since the exit event is only checked
            ' between sessions.
            If disposing Then
                ' Dispose managed resources.

                ' Signal the listener thread to exit ...
                m_mreExitThread.Set()
                ' .. and wait for it to terminate
                m_mreThreadExited.WaitOne()
            End If

        End If
        Me.m_blnDisposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the dispose pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
