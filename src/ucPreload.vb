''' <summary>
''' Turns off the scanner, sync server and discovery, then loads barcode and product records on a
''' timer tick and opens the scan screen.
''' </summary>
Public Class ucPreload

    Inherits FormControlBase

    Public Overrides Sub OnScreenLoad()

        'Disable connectivity
        DisableScanner()
        g_ssSyncServer.Enabled = False
        g_dsDiscoveryServer.Available = False

        timKickoff.Enabled = True

    End Sub

    Private Sub timKickoff_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timKickoff.Tick

        ' Stopped first so loading runs only once.
        timKickoff.Enabled = False

        Try

            Call DbBarcode.LoadRecords()
            Call DbProduct.LoadRecords()

        Catch ex As Exception

            MsgBox(ex.GetType().Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
            Application.Exit()
            ' Skips opening the scan screen after a failed load.
            Exit Sub

        End Try

        SwitchControls(New ucScan)

    End Sub

End Class
