Public Class FormControlBase : Inherits UserControl

    ' The following property can be set before the control is placed on screen.
    ' This can be used to pass arguments to this UserControl.
    Public Property Parameters() As Object
        Get
            Return m_objParameters
        End Get
        Set(ByVal value As Object)
            m_objParameters = value
        End Set
    End Property
    Dim m_objParameters As Object

    ' The result of the operation can be retrieved using this property.
    Public Property Result() As Object
        Get
            Return m_objResult
        End Get
        Set(ByVal value As Object)
            m_objResult = value
        End Set
    End Property
    Dim m_objResult As Object

    ' Function is called when the control is placed on screen
    Public Overridable Sub OnScreenLoad()

    End Sub

    ' Function is called when the control is removed from screen
    Public Overridable Sub OnScreenClose()

    End Sub

    Public Overridable Sub OnBarcodeScanned(ByVal strBarcode As String)
        ' Barcode was scanned.
    End Sub

    ' Switches to a new control. The other control can access parameters of this control - it makes the other one sibling.
    Protected Sub SwitchControls(ByVal fcbNewControl As FormControlBase)
        RaiseEvent ControlSwitchRequested(Me, New ControlSwitchRequestedEventArgs(fcbNewControl))
    End Sub

    Protected Sub EnableScanner()
        RaiseEvent ScannerStateRequested(Me, New ScannerStateRequestedEventArgs(True))
    End Sub

    Protected Sub DisableScanner()
        RaiseEvent ScannerStateRequested(Me, New ScannerStateRequestedEventArgs(False))
    End Sub

    Public Event ControlSwitchRequested(ByVal sender As Object, ByVal e As ControlSwitchRequestedEventArgs)
    Public Event ScannerStateRequested(ByVal sender As Object, ByVal e As ScannerStateRequestedEventArgs)

    Public Class ControlSwitchRequestedEventArgs : Inherits EventArgs

        Public ReadOnly Property NewControl() As FormControlBase
            Get
                Return m_fcbNewControl
            End Get
        End Property
        Private m_fcbNewControl As FormControlBase

        Public Sub New(ByVal fcbNewControl As FormControlBase)
            m_fcbNewControl = fcbNewControl
        End Sub
    End Class

    Public Class ScannerStateRequestedEventArgs : Inherits EventArgs

        Public ReadOnly Property RequestedState() As Boolean
            Get
                Return m_blnRequestedState
            End Get
        End Property
        Private m_blnRequestedState As Boolean

        Public Sub New(ByVal blnRequestedState As Boolean)
            m_blnRequestedState = blnRequestedState
        End Sub
    End Class

End Class
