' Stand-in for the PC's sync program, which cannot be had: it plays the PC's part of the device's
' sync protocol (TCP) and discovery probe (UDP), one command a run.
'   SyncClient HOST find | ping | products FILE [compress] | barcodes FILE [compress] | getconfig
'              | setconfig FILE | gettime | settime yyyy-MM-ddTHH:mm:ss | kill
' FILE is tab-separated text, a record a line. Products: code, description, price, then the optional
' condition, price flag, current price, promo end (yyyy-MM-dd) and info flags. Barcodes: barcode,
' product code.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module SyncClient

#Region "Variables"

    ''' <summary>
    ''' The device's ports, as its start module declares them.
    ''' </summary>
    Private Const SYNC_SERVER_PORT As Integer = 50100
    Private Const DISCOVERY_SERVER_PORT As Integer = 50101

    Private Const COMMAND_PING As Byte = &H0
    Private Const COMMAND_PREPARE_PRODUCTS As Byte = &H1
    Private Const COMMAND_BATCH_PRODUCTS As Byte = &H2
    Private Const COMMAND_PREPARE_BARCODES As Byte = &H3
    Private Const COMMAND_BATCH_BARCODES As Byte = &H4
    Private Const COMMAND_GET_CONFIGURATION As Byte = &H5
    Private Const COMMAND_SET_CONFIGURATION As Byte = &H6
    Private Const COMMAND_GET_TIMESTAMP As Byte = &H7
    Private Const COMMAND_SET_TIMESTAMP As Byte = &H8
    Private Const COMMAND_KILL As Byte = &HFE
    Private Const COMMAND_EXIT As Byte = &HFF

    Private Const BATCH_SIZE As Integer = 100
    Private Const TIMEOUT_MILLISECONDS As Integer = 30000
    Private Const DISCOVERY_TIMEOUT_MILLISECONDS As Integer = 3000
    Private Const DATE_FORMAT As String = "yyyy-MM-dd"
    Private Const TIMESTAMP_FORMAT As String = "yyyy-MM-ddTHH:mm:ss"

    Private ReadOnly m_eEncoding As Encoding = New UTF8Encoding(False)

#End Region

#Region "Start"

    Function Main(ByVal astrArgs() As String) As Integer
        If astrArgs.Length < 2 Then
            Console.Error.WriteLine("usage: SyncClient HOST find|ping|products FILE [compress]|barcodes FILE [compress]|getconfig|setconfig FILE|gettime|settime yyyy-MM-ddTHH:mm:ss|kill")
            Return 2
        End If

        Try
            If astrArgs(1) = "find" Then Return Find(astrArgs(0))

            Using tcClient As New TcpClient(astrArgs(0), SYNC_SERVER_PORT)
                tcClient.ReceiveTimeout = TIMEOUT_MILLISECONDS
                tcClient.SendTimeout = TIMEOUT_MILLISECONDS
                Using nsStream As NetworkStream = tcClient.GetStream()
                    RunCommand(nsStream, astrArgs)
                End Using
            End Using
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.GetType().Name & ": " & ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Runs one command and ends the session as the device expects: ExitSync, or only the kill.
    ''' </summary>
    Private Sub RunCommand(ByVal nsStream As NetworkStream, ByVal astrArgs() As String)
        Dim bwWriter As New BinaryWriter(nsStream, m_eEncoding)
        Dim brReader As New BinaryReader(nsStream, m_eEncoding)
        Dim blnCompress As Boolean = astrArgs.Length > 3 AndAlso astrArgs(3) = "compress"

        Select Case astrArgs(1)
            Case "ping"
                Send(bwWriter, brReader, COMMAND_PING)
                Console.WriteLine("pong")
            Case "products"
                Send(bwWriter, brReader, COMMAND_PREPARE_PRODUCTS)
                Console.WriteLine("{0} products sent", SendBatches(bwWriter, brReader, COMMAND_BATCH_PRODUCTS, ReadRecords(astrArgs(2)), AddressOf WriteProduct, blnCompress))
            Case "barcodes"
                Send(bwWriter, brReader, COMMAND_PREPARE_BARCODES)
                Console.WriteLine("{0} barcodes sent", SendBatches(bwWriter, brReader, COMMAND_BATCH_BARCODES, ReadRecords(astrArgs(2)), AddressOf WriteBarcode, blnCompress))
            Case "getconfig"
                bwWriter.Write(COMMAND_GET_CONFIGURATION)
                Console.WriteLine(brReader.ReadString())
                CheckReply(brReader, COMMAND_GET_CONFIGURATION)
            Case "setconfig"
                bwWriter.Write(COMMAND_SET_CONFIGURATION)
                bwWriter.Write(File.ReadAllText(astrArgs(2)))
                CheckReply(brReader, COMMAND_SET_CONFIGURATION)
                Console.WriteLine("configuration sent")
            Case "gettime"
                bwWriter.Write(COMMAND_GET_TIMESTAMP)
                Console.WriteLine(New DateTime(brReader.ReadInt64()).ToString(TIMESTAMP_FORMAT, CultureInfo.InvariantCulture))
                CheckReply(brReader, COMMAND_GET_TIMESTAMP)
            Case "settime"
                bwWriter.Write(COMMAND_SET_TIMESTAMP)
                bwWriter.Write(DateTime.ParseExact(astrArgs(2), TIMESTAMP_FORMAT, CultureInfo.InvariantCulture).Ticks)
                CheckReply(brReader, COMMAND_SET_TIMESTAMP)
                Console.WriteLine("timestamp sent")
            Case "kill"
                Send(bwWriter, brReader, COMMAND_KILL)
                Console.WriteLine("killed")
                Exit Sub
            Case Else
                Throw New ArgumentException("unknown command " & astrArgs(1))
        End Select

        Send(bwWriter, brReader, COMMAND_EXIT)
    End Sub

#End Region

#Region "Protocol"

    Private Sub Send(ByVal bwWriter As BinaryWriter, ByVal brReader As BinaryReader, ByVal bytCommand As Byte)
        bwWriter.Write(bytCommand)
        CheckReply(brReader, bytCommand)
    End Sub

    ''' <summary>
    ''' The device answers each command with its own command byte once the command has been done.
    ''' </summary>
    Private Sub CheckReply(ByVal brReader As BinaryReader, ByVal bytCommand As Byte)
        Dim bytReply As Byte = brReader.ReadByte()

        If bytReply <> bytCommand Then
            Throw New InvalidDataException(String.Format("the device answered {0:X2} to command {1:X2}", bytReply, bytCommand))
        End If
    End Sub

    ''' <summary>
    ''' Each batch is the compression flag, the record count, the payload size and the payload, which
    ''' is deflated when compressed. Returns the number of records sent.
    ''' </summary>
    Private Function SendBatches(ByVal bwWriter As BinaryWriter, ByVal brReader As BinaryReader, ByVal bytCommand As Byte, ByVal lstRecords As List(Of String()), ByVal dlgWriteRecord As Action(Of BinaryWriter, String()), ByVal blnCompress As Boolean) As Integer
        Dim intStart As Integer
        Dim intCount As Integer
        Dim abyPayload() As Byte

        For intStart = 0 To lstRecords.Count - 1 Step BATCH_SIZE
            intCount = Math.Min(BATCH_SIZE, lstRecords.Count - intStart)

            Using msPayload As New MemoryStream
                If blnCompress Then
                    Using dsCompressed As New DeflateStream(msPayload, CompressionMode.Compress, True)
                        Using bwRecords As New BinaryWriter(dsCompressed, m_eEncoding)
                            For intIndex As Integer = intStart To intStart + intCount - 1
                                dlgWriteRecord(bwRecords, lstRecords(intIndex))
                            Next
                        End Using
                    End Using
                Else
                    Using bwRecords As New BinaryWriter(msPayload, m_eEncoding, True)
                        For intIndex As Integer = intStart To intStart + intCount - 1
                            dlgWriteRecord(bwRecords, lstRecords(intIndex))
                        Next
                    End Using
                End If
                abyPayload = msPayload.ToArray()
            End Using

            bwWriter.Write(bytCommand)
            bwWriter.Write(blnCompress)
            bwWriter.Write(intCount)
            bwWriter.Write(abyPayload.Length)
            bwWriter.Write(abyPayload)
            CheckReply(brReader, bytCommand)
        Next

        Return lstRecords.Count
    End Function

    ''' <summary>
    ''' Code, description and price, then a flag byte with a bit for each optional field that follows:
    ''' &amp;H1 condition, &amp;H2 price flag, &amp;H4 current price, &amp;H8 promo end, &amp;H10 info flags.
    ''' </summary>
    Private Sub WriteProduct(ByVal bwWriter As BinaryWriter, ByVal astrFields() As String)
        Dim bytFlags As Byte

        bwWriter.Write(astrFields(0))
        bwWriter.Write(astrFields(1))
        bwWriter.Write(Decimal.Parse(astrFields(2), CultureInfo.InvariantCulture))

        For intField As Integer = 3 To 7
            If HasField(astrFields, intField) Then bytFlags = bytFlags Or CByte(1 << (intField - 3))
        Next
        bwWriter.Write(bytFlags)

        If HasField(astrFields, 3) Then bwWriter.Write(astrFields(3)(0))
        If HasField(astrFields, 4) Then bwWriter.Write(astrFields(4)(0))
        If HasField(astrFields, 5) Then bwWriter.Write(Decimal.Parse(astrFields(5), CultureInfo.InvariantCulture))
        If HasField(astrFields, 6) Then bwWriter.Write(DateTime.ParseExact(astrFields(6), DATE_FORMAT, CultureInfo.InvariantCulture).Ticks)
        If HasField(astrFields, 7) Then bwWriter.Write(astrFields(7))
    End Sub

    Private Sub WriteBarcode(ByVal bwWriter As BinaryWriter, ByVal astrFields() As String)
        bwWriter.Write(astrFields(0))
        bwWriter.Write(astrFields(1))
    End Sub

    Private Function HasField(ByVal astrFields() As String, ByVal intField As Integer) As Boolean
        Return astrFields.Length > intField AndAlso astrFields(intField).Length > 0
    End Function

    ''' <summary>
    ''' One record a non-blank line, its fields split at tabs.
    ''' </summary>
    Private Function ReadRecords(ByVal strPath As String) As List(Of String())
        Dim lstRecords As New List(Of String())

        For Each strLine As String In File.ReadAllLines(strPath, m_eEncoding)
            If strLine.Trim().Length > 0 Then lstRecords.Add(strLine.Split(ControlChars.Tab))
        Next

        Return lstRecords
    End Function

#End Region

#Region "Discovery"

    ''' <summary>
    ''' The device answers a datagram with its ID and name, two length-prefixed strings.
    ''' </summary>
    Private Function Find(ByVal strHost As String) As Integer
        Dim ipeDevice As New IPEndPoint(Dns.GetHostAddresses(strHost)(0), DISCOVERY_SERVER_PORT)
        Dim ipeSender As IPEndPoint = Nothing
        Dim abyReply() As Byte

        Using ucClient As New UdpClient(ipeDevice.AddressFamily)
            ucClient.Client.ReceiveTimeout = DISCOVERY_TIMEOUT_MILLISECONDS
            ucClient.Send(New Byte() {0}, 1, ipeDevice)
            Try
                abyReply = ucClient.Receive(ipeSender)
            Catch ex As SocketException
                Console.WriteLine("no answer")
                Return 1
            End Try
        End Using

        Using brReader As New BinaryReader(New MemoryStream(abyReply), m_eEncoding)
            Console.WriteLine("{0} {1} {2}", ipeSender.Address, brReader.ReadString(), brReader.ReadString())
        End Using
        Return 0
    End Function

#End Region

End Module
