' Stand-in for the Bluetooth label printer's connection (ZSDK_API.Comm.BluetoothPrinterConnection).
' What the program sends is appended to the file named by the environment variable PRINTER_OUTPUT;
' with it unset, no printer answers and Open fails as it does out of range.
Imports System.IO

Namespace ZSDK_API.Comm

    Public Class BluetoothPrinterConnection

#Region "Variables"

        Private Const OUTPUT_VARIABLE As String = "PRINTER_OUTPUT"

        Private m_strMacAddress As String
        Private m_fsOutput As FileStream

#End Region

#Region "Connection Methods"

        Public Sub New(ByVal strMacAddress As String)
            m_strMacAddress = strMacAddress
        End Sub

        Public Sub Open()
            Dim strOutputPath As String = Environment.GetEnvironmentVariable(OUTPUT_VARIABLE)

            If String.IsNullOrEmpty(strOutputPath) Then
                Throw New IOException("No printer answers at " & m_strMacAddress & ".")
            End If

            m_fsOutput = New FileStream(strOutputPath, FileMode.Append, FileAccess.Write, FileShare.Read)
        End Sub

        Public Sub Close()
            If m_fsOutput IsNot Nothing Then
                m_fsOutput.Dispose()
                m_fsOutput = Nothing
            End If
        End Sub

        Public Sub Write(ByVal abyData() As Byte)
            m_fsOutput.Write(abyData, 0, abyData.Length)
        End Sub

        ''' <summary>
        ''' The file sends nothing back, so a read gets no bytes.
        ''' </summary>
        Public Function Read() As Byte()
            Return New Byte() {}
        End Function

#End Region

    End Class

End Namespace
