''' <summary>
''' Maintenance screen that, when shown, disables the scanner and stops sync and discovery servers.
''' </summary>
Public Class ucMaintenance : Inherits FormControlBase

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub OnScreenLoad()
        DisableScanner()

        ' Shut down auxiliary servers
        g_ssSyncServer.Enabled = False
        g_dsDiscoveryServer.Available = False
    End Sub

End Class
