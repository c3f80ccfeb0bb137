''' <summary>
''' The program's start: it holds the objects that every screen reads, and joins the sync server's
''' events to the screens.
''' </summary>
Module modMain

#Region "Variables"

    ''' <summary>
    ''' TCP port that the PC's sync program connects to.
    ''' </summary>
    Public Const SYNC_SERVER_PORT As Integer = 50100
    ''' <summary>
    ''' UDP port that the PC's discovery probe is sent to.
    ''' </summary>
    Public Const DISCOVERY_SERVER_PORT As Integer = 50101

    Public Settings As clsSettings
    Public WithEvents g_ssSyncServer As SyncServer
    Public g_dsDiscoveryServer As DiscoveryServer

    ''' <summary>
    ''' The one form; the sync events switch its screens from the sync thread.
    ''' </summary>
    Private m_frmMain As frmMain

#End Region

#Region "Start"

    Public Sub Main()
        ' LoadSettings falls back to the backup file itself; only when neither can be read is a new
        ' set of defaults used.
        Try
            Settings = clsSettings.LoadSettings()
        Catch ex As Exception
            Settings = New clsSettings
        End Try

        Hardware.Initialize()
        Database.Initialize()

        g_ssSyncServer = New SyncServer(SYNC_SERVER_PORT)
        g_dsDiscoveryServer = New DiscoveryServer(DISCOVERY_SERVER_PORT)

        m_frmMain = New frmMain
        m_frmMain.FirstControl = New ucPreload
        Application.Run(m_frmMain)

        ' The listener threads are foreground threads, so the process lasts until they end.
        g_ssSyncServer.Dispose()
        g_dsDiscoveryServer.Dispose()
    End Sub

#End Region

#Region "Sync Events"

    Private Sub g_ssSyncServer_SyncStart(sender As Object, e As EventArgs) Handles g_ssSyncServer.SyncStart
        m_frmMain.SetCurrentControl(New ucMaintenance)
    End Sub

    ''' <summary>
    ''' The preload screen reloads both tables that the sync replaced, then returns to scanning.
    ''' </summary>
    Private Sub g_ssSyncServer_SyncFinish(sender As Object, e As EventArgs) Handles g_ssSyncServer.SyncFinish
        m_frmMain.SetCurrentControl(New ucPreload)
    End Sub

#End Region

End Module
