Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The PC's side of the sync protocol and the discovery probe, over loopback, against servers on
''' ports of their own. The PC writes with BinaryWriter, the format the device reads.
''' </summary>
<Collection(ProgramCollection.NAME)>
Public Class SyncTests
    Implements IDisposable

#Region "Variables"

    ''' <summary>
    ''' The sync server under test listens here and the discovery server on the next port. These
    ''' differ from the 50120 and 50121 the fixture gives the screens' servers, so both pairs can be
    ''' bound at once.
    ''' </summary>
    Private Const SYNC_TEST_PORT As Integer = 50130
    Private Const DISCOVERY_TEST_PORT As Integer = 50131

    ''' <summary>
    ''' These are the command bytes the PC sends. The server acknowledges each one by echoing the
    ''' same byte, which Command and Batch assert, so these values must match what the server reads.
    ''' </summary>
    Private Const PREPARE_PRODUCTS As Byte = &H1
    Private Const BATCH_PRODUCTS As Byte = &H2
    Private Const PREPARE_BARCODES As Byte = &H3
    Private Const BATCH_BARCODES As Byte = &H4
    Private Const GET_CONFIGURATION As Byte = &H5
    Private Const SET_CONFIGURATION As Byte = &H6
    Private Const GET_TIMESTAMP As Byte = &H7
    Private Const SET_TIMESTAMP As Byte = &H8
    Private Const EXIT_SYNC As Byte = &HFF

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own pair of servers on the
    ''' same two ports.
    ''' </summary>
    Private m_ssServer As New SyncServer(SYNC_TEST_PORT)
    Private m_dsServer As New DiscoveryServer(DISCOVERY_TEST_PORT)

    ''' <summary>
    ''' The servers open their ports on their own threads, so the tests give them time to.
    ''' </summary>
    Public Sub New()
        ' Each test starts with fresh settings and an empty database, so uploads from one test do
        ' not carry into the next. Only the sync server is enabled here; the discovery test
        ' switches its server through Available.
        Settings = New clsSettings
        NewDatabase()
        m_ssServer.Enabled = True
        Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' Disposing both servers lets the next test's instance open the same two ports.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_ssServer.Dispose()
        m_dsServer.Dispose()
    End Sub

#End Region

#Region "Jobs"

    <Fact>
    Public Sub UploadsReplaceProductsAndBarcodes()
        ' Products go in an uncompressed batch and barcodes in a compressed one, so both payload
        ' forms are read. Each batch follows its PREPARE command.
        Session(Sub(bwWriter, brReader)
                    Command(bwWriter, brReader, PREPARE_PRODUCTS)
                    ' Milk sets every optional field, so its flag byte is &H1 Or &H2 Or &H4 Or &H8
                    ' Or &H10 = &H1F. Bread sets none, so its flag byte is 0 and no optional field
                    ' follows it.
                    Batch(bwWriter, brReader, BATCH_PRODUCTS, False,
                          Sub(bw) WriteProduct(bw, "4021", "Full Cream Milk 2L", 3.5D, "N", "P", 2.99D, New Date(2026, 12, 31), "*"),
                          Sub(bw) WriteProduct(bw, "5130", "White Bread", 4D))
                    Command(bwWriter, brReader, PREPARE_BARCODES)
                    Batch(bwWriter, brReader, BATCH_BARCODES, True, Sub(bw) WriteBarcode(bw, "9300000000011", "4021"))
                End Sub)

        ' What ucPreload does once the sync has finished.
        DbBarcode.LoadRecords()
        DbProduct.LoadRecords()
        Dim dpMilk As DbProduct = DbProduct.GetRecord("4021")
        Assert.Equal({"Full Cream Milk 2L", "N", "P", "*"}, {dpMilk.Description, dpMilk.Condition, dpMilk.PriceFlag, dpMilk.InfoFlags})
        Assert.Equal(3.5D, dpMilk.StandardPrice)
        Assert.Equal(2.99D, dpMilk.CurrentPrice)
        Assert.Equal(New Date(2026, 12, 31), dpMilk.PromoEndDate.Value)
        ' Bread was sent without a current price, so it must come back as Nothing rather than
        ' zero.
        Assert.Null(DbProduct.GetRecord("5130").CurrentPrice)
        Assert.Equal("4021", DbBarcode.GetRecord("9300000000011").ProductCode)

        ' This second upload swaps which batch is compressed. The Single() checks below throw if
        ' any earlier row survived, showing that an upload replaces the tables rather than adding
        ' to them.
        Session(Sub(bwWriter, brReader)
                    Command(bwWriter, brReader, PREPARE_PRODUCTS)
                    Batch(bwWriter, brReader, BATCH_PRODUCTS, True, Sub(bw) WriteProduct(bw, "6200", "Tasty Cheese 500g", 8.25D))
                    Command(bwWriter, brReader, PREPARE_BARCODES)
                    Batch(bwWriter, brReader, BATCH_BARCODES, False, Sub(bw) WriteBarcode(bw, "9300000000035", "6200"))
                End Sub)

        DbBarcode.LoadRecords()
        DbProduct.LoadRecords()
        Assert.Equal("Tasty Cheese 500g", DbProduct.TableData.Single().Description)
        Assert.Equal("9300000000035", DbBarcode.TableData.Single().Barcode)
    End Sub

    <Fact>
    Public Sub ConfigurationAndTimestampRoundTripIntoSettings()
        ' This is filled inside the session lambda and checked after the connection has closed.
        Dim strConfiguration As String = Nothing
        Dim dtStamp As New DateTime(2026, 12, 1, 8, 30, 0)
        Dim lngTicks As Long

        ' These commands are written directly rather than through Command because each carries
        ' data around its echo. GET_CONFIGURATION returns a string before the echo,
        ' SET_CONFIGURATION sends one, SET_TIMESTAMP sends an Int64 of ticks, and GET_TIMESTAMP
        ' returns one.
        Session(Sub(bwWriter, brReader)
                    bwWriter.Write(GET_CONFIGURATION)
                    strConfiguration = brReader.ReadString()
                    Assert.Equal(GET_CONFIGURATION, brReader.ReadByte())

                    bwWriter.Write(SET_CONFIGURATION)
                    ' The XML text is edited in place. The Replace only changes something if the
                    ' configuration holds 380, and the assert of 500 below fails otherwise.
                    bwWriter.Write(strConfiguration.Replace("<LabelWidthDots>380<", "<LabelWidthDots>500<"))
                    Assert.Equal(SET_CONFIGURATION, brReader.ReadByte())

                    bwWriter.Write(SET_TIMESTAMP)
                    bwWriter.Write(dtStamp.Ticks)
                    Assert.Equal(SET_TIMESTAMP, brReader.ReadByte())

                    bwWriter.Write(GET_TIMESTAMP)
                    lngTicks = brReader.ReadInt64()
                    Assert.Equal(GET_TIMESTAMP, brReader.ReadByte())
                End Sub)

        Assert.Equal("Settings", Xml.Linq.XDocument.Parse(strConfiguration).Root.Name.LocalName)
        Assert.Equal(500, Settings.LabelWidthDots)
        ' Reading the settings back from disk shows that SET_CONFIGURATION saved the file as well
        ' as the in-memory Settings.
        Assert.Equal(500, clsSettings.LoadSettings().LabelWidthDots)
        Assert.Equal(dtStamp, Settings.ProductDataTimestamp)
        Assert.Equal(dtStamp.Ticks, lngTicks)
    End Sub

    <Fact>
    Public Sub DiscoveryAnswersOnlyWhileAvailable()
        Settings.DeviceName = "shelf-7"

        m_dsServer.Available = True
        ' The reply holds two BinaryWriter strings: the device ID, then the device name.
        Using brReply As New BinaryReader(New MemoryStream(Probe()))
            Assert.Equal(Settings.DeviceID.ToString(), brReply.ReadString())
            Assert.Equal("shelf-7", brReply.ReadString())
        End Using

        ' While unavailable, the server sends no reply, so Receive reaches its two-second timeout
        ' and throws SocketException.
        m_dsServer.Available = False
        Assert.Throws(Of SocketException)(Function() Probe())
    End Sub

#End Region

#Region "Rules"

    ''' <summary>
    ''' A duplicate code fails the whole batch; batches already committed stay.
    ''' </summary>
    <Fact>
    Public Sub BatchWithARepeatedCodeCommitsNoneOfIt()
        ' The session is run with blnExit False. Reading the failed batch's echo raises an
        ' IOException, meaning no echo arrives, so ExitSync cannot be exchanged on this
        ' connection.
        Session(Sub(bwWriter, brReader)
                    Command(bwWriter, brReader, PREPARE_PRODUCTS)
                    Batch(bwWriter, brReader, BATCH_PRODUCTS, False, Sub(bw) WriteProduct(bw, "4021", "Full Cream Milk 2L", 3.5D))
                    Assert.ThrowsAny(Of IOException)(
                        Sub() Batch(bwWriter, brReader, BATCH_PRODUCTS, False,
                                    Sub(bw) WriteProduct(bw, "5130", "White Bread", 4D),
                                    Sub(bw) WriteProduct(bw, "5130", "White Bread", 4D)))
                End Sub, False)

        DbProduct.LoadRecords()
        ' Only 4021 from the first batch remains; neither 5130 row from the failed batch was
        ' stored.
        Assert.Equal("4021", DbProduct.TableData.Single().ProductCode)
    End Sub

    <Fact>
    Public Sub StreamEndingEarlyThrows()
        ' These Stream extension methods read the sync format. Each must throw
        ' EndOfStreamException when the bytes run out; for example, ReadInteger here gets two
        ' bytes and GetMemoryStream(4) gets three of the four it asks for.
        Assert.Throws(Of EndOfStreamException)(Function() New MemoryStream().ReadBoolean())
        Assert.Throws(Of EndOfStreamException)(Function() New MemoryStream({1, 2}).ReadInteger())
        Assert.Throws(Of EndOfStreamException)(Function() New MemoryStream({5, 65}).ReadString())
        Assert.Throws(Of EndOfStreamException)(Function() New MemoryStream({1, 2, 3}).GetMemoryStream(4))
    End Sub

#End Region

#Region "PC Side"

    ''' <summary>
    ''' One connection: the commands, then ExitSync as the PC ends every session.
    ''' </summary>
    Private Sub Session(actCommands As Action(Of BinaryWriter, BinaryReader), Optional blnExit As Boolean = True)
        ' The ten-second receive timeout makes a server that never echoes fail the test instead of
        ' hanging it.
        Using tcClient As New TcpClient("127.0.0.1", SYNC_TEST_PORT) With {.ReceiveTimeout = 10000}
            Using nsStream As NetworkStream = tcClient.GetStream()
                ' The writer and reader are left undisposed; the Using on the stream closes the
                ' connection.
                Dim bwWriter As New BinaryWriter(nsStream)
                Dim brReader As New BinaryReader(nsStream)
                actCommands(bwWriter, brReader)
                ' ExitSync is acknowledged with its echo like any other command.
                If blnExit Then Command(bwWriter, brReader, EXIT_SYNC)
            End Using
        End Using
    End Sub

    Private Sub Command(bwWriter As BinaryWriter, brReader As BinaryReader, bytCommand As Byte)
        bwWriter.Write(bytCommand)
        ' The server's echo of the same byte is the acknowledgement; any other byte fails the
        ' test.
        Assert.Equal(bytCommand, brReader.ReadByte())
    End Sub

    ''' <summary>
    ''' The frame is the command byte, the compressed flag, the record count, the payload length and
    ''' the payload, followed by the echo. For example, two uncompressed records of 20 and 15 bytes
    ''' give a count of 2 and a length of 35.
    ''' </summary>
    Private Sub Batch(bwWriter As BinaryWriter, brReader As BinaryReader, bytCommand As Byte, blnCompress As Boolean, ParamArray aactRecords() As Action(Of BinaryWriter))
        Dim abyPayload() As Byte

        Using msPayload As New MemoryStream
            Dim sRecords As Stream = msPayload
            ' The deflater is created with leaveOpen True so msPayload can still be read after the
            ' deflater is closed.
            If blnCompress Then sRecords = New DeflateStream(msPayload, CompressionMode.Compress, True)
            ' Closing the writer flushes the deflater; the payload itself stays open to be read.
            Using bwRecords As New BinaryWriter(sRecords, Encoding.UTF8, Not blnCompress)
                For Each actRecord As Action(Of BinaryWriter) In aactRecords
                    actRecord(bwRecords)
                Next
            End Using
            ' The payload is taken only after the writer is closed, so a compressed payload
            ' includes the deflater's final block.
            abyPayload = msPayload.ToArray()
        End Using

        bwWriter.Write(bytCommand)
        bwWriter.Write(blnCompress)
        ' This is a count of records, not bytes; a batch with no records sends 0 and an empty
        ' payload.
        bwWriter.Write(aactRecords.Length)
        bwWriter.Write(abyPayload.Length)
        bwWriter.Write(abyPayload)
        Assert.Equal(bytCommand, brReader.ReadByte())
    End Sub

    ''' <summary>
    ''' Code, description and price, then a flag bit for each optional field that follows.
    ''' </summary>
    Private Sub WriteProduct(bwWriter As BinaryWriter, strCode As String, strDescription As String, decPrice As Decimal, Optional strCondition As String = Nothing, Optional strPriceFlag As String = Nothing, Optional decCurrentPrice As Decimal? = Nothing, Optional dtPromoEnd As Date? = Nothing, Optional strInfoFlags As String = Nothing)
        bwWriter.Write(strCode)
        bwWriter.Write(strDescription)
        bwWriter.Write(decPrice)
        ' The bits are &H1 condition, &H2 price flag, &H4 current price, &H8 promo end and &H10
        ' info flags. The fields follow in that same order, so the reader must take them in this
        ' order.
        bwWriter.Write(CByte(If(strCondition Is Nothing, 0, &H1) Or If(strPriceFlag Is Nothing, 0, &H2) Or If(decCurrentPrice.HasValue, &H4, 0) Or If(dtPromoEnd.HasValue, &H8, 0) Or If(strInfoFlags Is Nothing, 0, &H10)))
        ' Only the first character of the condition and price flag is sent, as a single Char in
        ' the writer's UTF-8.
        If strCondition IsNot Nothing Then bwWriter.Write(strCondition(0))
        If strPriceFlag IsNot Nothing Then bwWriter.Write(strPriceFlag(0))
        If decCurrentPrice.HasValue Then bwWriter.Write(decCurrentPrice.Value)
        ' The promo end date is sent as its Ticks, a Long, the same form the timestamp commands
        ' use.
        If dtPromoEnd.HasValue Then bwWriter.Write(dtPromoEnd.Value.Ticks)
        If strInfoFlags IsNot Nothing Then bwWriter.Write(strInfoFlags)
    End Sub

    Private Sub WriteBarcode(bwWriter As BinaryWriter, strBarcode As String, strProductCode As String)
        ' Both are length-prefixed strings: the barcode, then the product code it points to.
        bwWriter.Write(strBarcode)
        bwWriter.Write(strProductCode)
    End Sub

    ''' <summary>
    ''' Sends one discovery datagram and returns the answer; no answer within two seconds throws.
    ''' </summary>
    Private Function Probe() As Byte()
        ' Receive fills this with the answering endpoint, which is not used further.
        Dim ipeSender As IPEndPoint = Nothing

        Using ucClient As New UdpClient
            ucClient.Client.ReceiveTimeout = 2000
            ' The whole probe is a single zero byte.
            ucClient.Send({0}, 1, "127.0.0.1", DISCOVERY_TEST_PORT)
            Return ucClient.Receive(ipeSender)
        End Using
    End Function

#End Region

End Class
