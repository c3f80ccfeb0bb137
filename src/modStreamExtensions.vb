Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>
''' Reads and writes the sync protocol's values in BinaryReader's and BinaryWriter's format. Each
''' call reads only the bytes of its own value, so the rest of a network stream stays unread, and a
''' stream that ends early throws EndOfStreamException rather than giving a default.
''' </summary>
Public Module modStreamExtensions

#Region "Variables"

    ''' <summary>
    ''' Strings and characters travel as UTF-8 with no byte-order mark.
    ''' </summary>
    Private ReadOnly m_eEncoding As Encoding = New UTF8Encoding(False)

#End Region

#Region "Read Methods"

    <Extension()>
    Public Function ReadBoolean(sStream As Stream) As Boolean
        Using brReader As BinaryReader = GetReader(sStream)
            Return brReader.ReadBoolean()
        End Using
    End Function

    <Extension()>
    Public Function ReadInteger(sStream As Stream) As Integer
        Using brReader As BinaryReader = GetReader(sStream)
            Return brReader.ReadInt32()
        End Using
    End Function

    ''' <summary>
    ''' The string's byte count comes first, seven bits to a byte, then its UTF-8 bytes.
    ''' </summary>
    <Extension()>
    Public Function ReadString(sStream As Stream) As String
        Using brReader As BinaryReader = GetReader(sStream)
            Return brReader.ReadString()
        End Using
    End Function

    <Extension()>
    Public Function ReadChar(sStream As Stream) As Char
        Using brReader As BinaryReader = GetReader(sStream)
            Return brReader.ReadChar()
        End Using
    End Function

    <Extension()>
    Public Function ReadDecimal(sStream As Stream) As Decimal
        Using brReader As BinaryReader = GetReader(sStream)
            Return brReader.ReadDecimal()
        End Using
    End Function

    ''' <summary>
    ''' A date travels as its Ticks, so its Kind is not kept.
    ''' </summary>
    <Extension()>
    Public Function ReadDateTime(sStream As Stream) As DateTime
        Using brReader As BinaryReader = GetReader(sStream)
            Return New DateTime(brReader.ReadInt64())
        End Using
    End Function

    ''' <summary>
    ''' Reads exactly intSize bytes, over as many reads as the network needs, so the records of a
    ''' batch can be parsed without waiting on the network again.
    ''' </summary>
    <Extension()>
    Public Function GetMemoryStream(sStream As Stream, intSize As Integer) As MemoryStream
        Dim abyData() As Byte

        Using brReader As BinaryReader = GetReader(sStream)
            abyData = brReader.ReadBytes(intSize)
        End Using
        ' ReadBytes returns what it got when the stream ends, so a short payload is caught here.
        If abyData.Length < intSize Then Throw New EndOfStreamException()

        Return New MemoryStream(abyData, False)
    End Function

#End Region

#Region "Write Methods"

    <Extension()>
    Public Sub WriteString(sStream As Stream, strValue As String)
        Using bwWriter As New BinaryWriter(sStream, m_eEncoding, True)
            bwWriter.Write(strValue)
        End Using
    End Sub

    <Extension()>
    Public Sub WriteDateTime(sStream As Stream, dtValue As DateTime)
        Using bwWriter As New BinaryWriter(sStream, m_eEncoding, True)
            bwWriter.Write(dtValue.Ticks)
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' The reader leaves the stream open, so each call can make and drop its own.
    ''' </summary>
    Private Function GetReader(sStream As Stream) As BinaryReader
        Return New BinaryReader(sStream, m_eEncoding, True)
    End Function

End Module
