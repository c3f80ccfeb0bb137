''' <summary>
''' Connects to a barcode decoder, turns on the listed retail symbologies and Code 39, and raises
''' BarcodeScanned with the decoded text after each successful decode while enabled. The parent
''' form's key events drive the hardware: the Print key starts or cancels a scan, depending on the
''' decoder's trigger mode. Scanning starts disabled, so EnableScanner must be called first. If any
''' step of construction throws, the decoder field is cleared, and the key handlers and Dispose then
''' skip it.
''' </summary>
Public Class Scanner
    Implements IDisposable

    Public Class BarcodeScannedEventArgs
        Inherits EventArgs

        Private m_strBarcode As String

        Public ReadOnly Property Barcode As String
            Get
                Return m_strBarcode
            End Get
        End Property

        Public Sub New(ByVal strBarcode As String)
            m_strBarcode = strBarcode
        End Sub
    End Class
    Public Event BarcodeScanned(ByVal sender As Object, ByVal e As BarcodeScannedEventArgs)
    Private WithEvents m_daHoneywellScanner As HSM.Embedded.Decoding.DecodeAssembly
    Private WithEvents m_frmParent As Form
    Private m_blnEnabled As Boolean

    Private m_blnDisposed As Boolean

    Public Sub New(ByVal frmParent As Form)
        m_frmParent = frmParent

        Try
            ' KeyPreview lets the form see key presses before the focused control, so the Print
            ' key reaches the handlers below.
            frmParent.KeyPreview = True
            m_daHoneywellScanner = New HSM.Embedded.Decoding.DecodeAssembly
            m_daHoneywellScanner.Connect()

            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.RetailCodes.EAN13, 1)
            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.RetailCodes.EAN13_ADDENDA, 1)
            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.RetailCodes.EAN8, 1)
            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.RetailCodes.EAN8_ADDENDA, 1)
            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.RetailCodes.UPCE0, 1)
            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.RetailCodes.UPCE0_ADDENDA, 1)
            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.RetailCodes.UPCA, 1)
            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.RetailCodes.UPCA_ADDENDA, 1)
            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.RetailCodes.UPCA_CHECKDIGIT, 1)
            m_daHoneywellScanner.SetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.LinearCodes.CODE39, 1)

        Catch ex As Exception
            m_daHoneywellScanner = Nothing
        End Try
    End Sub

    Public Sub EnableScanner()
        m_blnEnabled = True
    End Sub

    Public Sub DisableScanner()
        m_blnEnabled = False
    End Sub

    Private Sub m_daHoneywellScanner_DecodeEvent(ByVal sender As Object, ByVal e As HSM.Embedded.Decoding.DecodeAssembly.DecodeEventArgs) Handles m_daHoneywellScanner.DecodeEvent
        ' Failed decodes, and decodes that arrive while disabled, are dropped without notice.
        If m_blnEnabled AndAlso e.ResultCode = HSM.Embedded.Decoding.DecodeAssembly.ResultCodes.NoError Then
            RaiseEvent BarcodeScanned(Me, New BarcodeScannedEventArgs(e.Message))
        End If
    End Sub

    Private Sub m_frmParent_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_frmParent.KeyDown
        ' A scan starts on key down only while enabled and only in trigger mode 0. Any exception
        ' from the decoder is swallowed.
        If m_blnEnabled AndAlso e.KeyCode = Keys.Print AndAlso Not m_daHoneywellScanner Is Nothing AndAlso m_daHoneywellScanner.GetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.DecodeSetting.TriggerMode) = 0 Then
            Try
                m_daHoneywellScanner.ScanBarcode()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub m_frmParent_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_frmParent.KeyUp
        ' A cancel is sent on key up only in trigger mode 1. Unlike key down, this does not check
        ' the enabled flag.
        If e.KeyCode = Keys.Print AndAlso Not m_daHoneywellScanner Is Nothing AndAlso m_daHoneywellScanner.GetDecoderProperty(HSM.Embedded.Decoding.DecodeAssembly.DecodeSetting.TriggerMode) = 1 Then
            Try
                m_daHoneywellScanner.CancelScanBarcode()
            Catch ex As Exception
            End Try
        End If
    End Sub

#Region "IDisposable Support"
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing. The decoder is disconnected before it
        ' is disposed, and errors are ignored so disposal always completes.
        If Not Me.m_blnDisposed Then
            If disposing Then
                Try
                    If Not m_daHoneywellScanner Is Nothing Then
                        m_daHoneywellScanner.Disconnect()
                        m_daHoneywellScanner.Dispose()
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
        Me.m_blnDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
