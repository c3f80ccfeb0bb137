Imports System.ComponentModel

Public Class frmMain

#Region "Variables"

    ''' <summary>
    ''' These delegates let the work be queued through BeginInvoke onto the UI thread.
    ''' </summary>
    Private Delegate Sub SetCurrentControlDelegate(fcbControl As FormControlBase)
    Private Delegate Sub DisposeControlDelegate(fcbOldControl As FormControlBase)
    Private Delegate Sub LoadControlDelegate(fcbNewControl As FormControlBase)
    Private Delegate Sub HandleBarcodeDelegate(strBarcode As String)

    Private m_fcbFirstControl As FormControlBase

    Private WithEvents m_fcbCurrentControl As FormControlBase
    Private WithEvents m_sScanner As Scanner

#End Region

#Region "Properties"

    ''' <summary>
    ''' Shown once when the form loads and then cleared.
    ''' </summary>
    Public Property FirstControl As FormControlBase
        Get
            Return m_fcbFirstControl
        End Get
        Set(value As FormControlBase)
            m_fcbFirstControl = value
        End Set
    End Property

#End Region

#Region "Form Methods"

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' resize this form to be the full screen
        Size = New Size(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)

        ' spin up scanner class
        m_sScanner = New Scanner(Me)

        ' load the first control
        If m_fcbFirstControl IsNot Nothing Then
            ' The scanner already exists at this point, so scanner requests from the first screen
            ' are not ignored.
            SetCurrentControl(m_fcbFirstControl)
            m_fcbFirstControl = Nothing
        End If
    End Sub

    Private Sub frmMain_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        ' this function will be called even if the application doesn't "really" exit
        ' so let's do some clean-up here
        m_sScanner.Dispose()
        ' With this set to Nothing, the ScannerStateRequested handler ignores later requests.
        m_sScanner = Nothing
    End Sub

    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' resize current control
        If m_fcbCurrentControl IsNot Nothing Then
            ' Keeps the current screen filling the whole client area.
            m_fcbCurrentControl.Bounds = New Rectangle(0, 0, ClientSize.Width, ClientSize.Height)
        End If
    End Sub

#End Region ' Form Methods


#Region "Scanner Methods"

    Private Sub m_fcbCurrentControl_ScannerStateRequested(sender As Object, e As FormControlBase.ScannerStateRequestedEventArgs) Handles m_fcbCurrentControl.ScannerStateRequested
        If m_sScanner Is Nothing Then Exit Sub

        If e.RequestedState Then
            m_sScanner.EnableScanner()
        Else
            m_sScanner.DisableScanner()
        End If
    End Sub


    Private Sub m_sScanner_BarcodeScanned(sender As Object, e As Scanner.BarcodeScannedEventArgs) Handles m_sScanner.BarcodeScanned
        HandleBarcode(e.Barcode)
    End Sub


    Private Sub HandleBarcode(strBarcode As String)
        If InvokeRequired Then  ' if we are invoking across threads, run this again via an invoke
            ' The scan event may arrive on another thread. BeginInvoke queues the call without
            ' blocking that thread.
            BeginInvoke(New HandleBarcodeDelegate(AddressOf HandleBarcode), strBarcode)
        Else   ' invoke complete; handle normally
            ' A scan is dropped when no screen is shown.
            If m_fcbCurrentControl IsNot Nothing Then m_fcbCurrentControl.OnBarcodeScanned(strBarcode)
        End If
    End Sub

#End Region ' Scanner Methods


#Region "Control Methods"

    Private Sub m_fcbCurrentControl_ControlSwitchRequested(sender As Object, e As FormControlBase.ControlSwitchRequestedEventArgs) Handles m_fcbCurrentControl.ControlSwitchRequested
        ' With Nothing, the old screen is removed and disposed before the form closes.
        SetCurrentControl(e.NewControl)

        ' if no new control is specified, exit the application
        If e.NewControl Is Nothing Then Me.Close()
    End Sub


    Public Sub SetCurrentControl(fcbControl As FormControlBase)
        If InvokeRequired Then  ' if we are invoking across threads, run this again via an invoke
            BeginInvoke(New SetCurrentControlDelegate(AddressOf SetCurrentControl), fcbControl)
        Else  ' invoke complete; handle normally
            ' destroy the current control if it exists
            If m_fcbCurrentControl IsNot Nothing Then
                m_fcbCurrentControl.Visible = False
                Controls.Remove(m_fcbCurrentControl)

                ' Disposal is queued so that it runs after the current handler returns. That
                ' handler may still be inside the old control that raised the switch event.
                BeginInvoke(New DisposeControlDelegate(AddressOf DisposeControl), m_fcbCurrentControl)
            End If

            'replace with the new control and load it
            m_fcbCurrentControl = fcbControl
            If m_fcbCurrentControl Is Nothing Then Exit Sub

            m_fcbCurrentControl.BackColor = Color.White
            Controls.Add(m_fcbCurrentControl)
            m_fcbCurrentControl.Bounds = New Rectangle(0, 0, ClientSize.Width, ClientSize.Height)

            ' Loading is queued after disposal, so the old screen's OnScreenClose runs before the
            ' new screen's OnScreenLoad. By then the new control is also added and sized.
            BeginInvoke(New LoadControlDelegate(AddressOf LoadControl), m_fcbCurrentControl)
        End If
    End Sub


    Private Sub DisposeControl(fcbOldControl As FormControlBase)
        ' OnScreenClose runs before Dispose, while the control is still usable.
        fcbOldControl.OnScreenClose()
        fcbOldControl.Dispose()
    End Sub


    Private Sub LoadControl(fcbNewControl As FormControlBase)
        fcbNewControl.OnScreenLoad()
    End Sub

#End Region ' Control Methods

End Class
