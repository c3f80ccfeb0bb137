Imports System.Reflection
Imports System.Threading

' The program keeps its settings, database and servers in shared globals, so no two tests may run
' at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins every test class to the one fixture that stands in for the start module.
''' </summary>
<CollectionDefinition(ProgramCollection.NAME)>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)

    Public Const NAME As String = "Program"

End Class

''' <summary>
''' Does what Sub Main does before the first screen: settings, and the two servers that the screens
''' switch on and off, on ports of their own so a running program is not disturbed. The program's
''' database and settings files are fixed paths, so the ones found there are put back afterwards.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    Private Const SCREEN_SYNC_PORT As Integer = 50120
    Private Const SCREEN_DISCOVERY_PORT As Integer = 50121
    Private Const BACKUP_SUFFIX As String = ".before-tests"

    Private m_lstSavedFiles As New List(Of String)

    Public Sub New()
        For Each strPath As String In {TestSupport.DatabaseFile, TestSupport.SettingsFile, TestSupport.SettingsBackupFile}
            If File.Exists(strPath) Then
                File.Copy(strPath, strPath & BACKUP_SUFFIX, True)
                m_lstSavedFiles.Add(strPath)
            End If
        Next

        Settings = New clsSettings
        g_ssSyncServer = New SyncServer(SCREEN_SYNC_PORT)
        g_dsDiscoveryServer = New DiscoveryServer(SCREEN_DISCOVERY_PORT)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The listener threads are foreground threads; the test run cannot end while they live.
        g_ssSyncServer.Dispose()
        g_dsDiscoveryServer.Dispose()
        If Database.Connection IsNot Nothing Then Database.Connection.Close()

        For Each strPath As String In {TestSupport.DatabaseFile, TestSupport.SettingsFile, TestSupport.SettingsBackupFile}
            If m_lstSavedFiles.Contains(strPath) Then
                File.Copy(strPath & BACKUP_SUFFIX, strPath, True)
                File.Delete(strPath & BACKUP_SUFFIX)
            ElseIf File.Exists(strPath) Then
                File.Delete(strPath)
            End If
        Next
    End Sub

End Class

''' <summary>
''' Drives the program's own pieces as the program joins them: a fresh database, screens shown in a
''' frmMain, and keys pressed the way a tap reaches them.
''' </summary>
Public Module TestSupport

#Region "Files"

    Public ReadOnly Property DatabaseFile As String
        Get
            Return ConstantOf(GetType(Database), "DATABASE_PATH")
        End Get
    End Property

    Public ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(ConstantOf(GetType(clsSettings), "SETTINGS_PATH"), ConstantOf(GetType(clsSettings), "SETTINGS_FILE"))
        End Get
    End Property

    Public ReadOnly Property SettingsBackupFile As String
        Get
            Return Path.Combine(ConstantOf(GetType(clsSettings), "SETTINGS_PATH"), ConstantOf(GetType(clsSettings), "SETTINGS_FILE_BACKUP"))
        End Get
    End Property

    ''' <summary>
    ''' The paths are private constants of the program; reading them keeps the tests on the same files.
    ''' </summary>
    Private Function ConstantOf(tType As Type, strName As String) As String
        Return CStr(tType.GetField(strName, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
    End Function

#End Region

#Region "Database"

    ''' <summary>
    ''' Starts from no database file, as the first start does, and drops both cached tables.
    ''' </summary>
    Public Sub NewDatabase()
        If Database.Connection IsNot Nothing Then Database.Connection.Close()
        If File.Exists(DatabaseFile) Then File.Delete(DatabaseFile)
        Database.Initialize()
        DbProduct.LoadRecords()
        DbBarcode.LoadRecords()
    End Sub

    Public Function NewProduct(strCode As String, strDescription As String, decPrice As Decimal) As DbProduct
        Return New DbProduct With {.ProductCode = strCode, .Description = strDescription, .StandardPrice = decPrice, .Condition = "N", .PriceFlag = "P"}
    End Function

    Public Function NewBarcode(strBarcode As String, strProductCode As String) As DbBarcode
        Return New DbBarcode With {.Barcode = strBarcode, .ProductCode = strProductCode}
    End Function

    ''' <summary>
    ''' A milk product with a barcode, a bread product without, and a barcode whose PLU has no product.
    ''' </summary>
    Public Sub StoreShop()
        NewDatabase()
        Dim dpMilk As DbProduct = NewProduct("4021", "Full Cream Milk 2L", 3.5D)
        dpMilk.CurrentPrice = 2.99D
        dpMilk.PromoEndDate = New Date(2026, 12, 31)
        dpMilk.InfoFlags = "*"
        DbProduct.ImportRecords(New List(Of DbProduct) From {dpMilk, NewProduct("5130", "White Bread", 4D)})
        DbBarcode.ImportRecords(New List(Of DbBarcode) From {NewBarcode("9300000000011", "4021"), NewBarcode("9300000000028", "7777")})
    End Sub

#End Region

#Region "Screens"

    ''' <summary>
    ''' Shows the screen as the first control of a frmMain, which loads it.
    ''' </summary>
    Public Function ShowScreen(fcbScreen As FormControlBase) As frmMain
        Dim frmForm As New frmMain With {.FirstControl = fcbScreen}

        frmForm.Show()
        Pump(100)

        Return frmForm
    End Function

    Public Function CurrentScreen(frmForm As frmMain) As FormControlBase
        Return frmForm.Controls.OfType(Of FormControlBase)().Single()
    End Function

    ''' <summary>
    ''' Lets queued BeginInvoke calls and timers run.
    ''' </summary>
    Public Sub Pump(intMilliseconds As Integer)
        Dim dtEnd As DateTime = DateTime.UtcNow.AddMilliseconds(intMilliseconds)

        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While DateTime.UtcNow < dtEnd
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A key reacts to mouse up, and drops a second press of itself within 100 ms, so each press
    ''' waits that long first.
    ''' </summary>
    Public Sub Press(kbKey As KeypadButton)
        Thread.Sleep(110)
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(kbKey, {New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)})
    End Sub

    Public Sub Tap(ctlControl As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctlControl, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' The visible key of a keypad or keyboard that shows this text.
    ''' </summary>
    Public Function Key(ctlPad As Control, strText As String) As KeypadButton
        Return ctlPad.Controls.OfType(Of KeypadButton)().Single(Function(kbKey) kbKey.Visible AndAlso kbKey.TextLarge = strText)
    End Function

    ''' <summary>
    ''' Presses one key a character, for text typed on a keyboard or digits on a numeric box.
    ''' </summary>
    Public Sub TypeText(ctlPad As Control, strText As String)
        For Each cCharacter As Char In strText
            Press(Key(ctlPad, cCharacter))
        Next
    End Sub

    ''' <summary>
    ''' Runs the action while a timer closes each modal dialog that it opens, and returns what each
    ''' showed: the caption, then the message of a frmMessageBox.
    ''' </summary>
    Public Function CloseDialogs(actAction As Action) As List(Of String)
        Dim lstShown As New List(Of String)

        Using timCloser As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler timCloser.Tick,
                Sub()
                    For Each frmDialog As Form In Application.OpenForms.OfType(Of Form)().Where(Function(frmOpen) frmOpen.Modal).ToList()
                        lstShown.Add(frmDialog.Text)
                        If TypeOf frmDialog Is frmMessageBox Then lstShown.Add(DirectCast(frmDialog, frmMessageBox).Message)
                        frmDialog.Close()
                    Next
                End Sub
            timCloser.Start()
            actAction()
        End Using

        Return lstShown
    End Function

#End Region

End Module
