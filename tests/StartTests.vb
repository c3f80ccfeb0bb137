Imports System.Data.SQLite
Imports System.Reflection

''' <summary>
''' The start: the database that Sub Main opens and ucPreload loads, and the settings it reads.
''' </summary>
<Collection(ProgramCollection.NAME)>
Public Class StartTests

#Region "Database"

    <Fact>
    Public Sub FirstStartCreatesBothTablesAndLoadsWhatIsStored()
        NewDatabase()

        DbProduct.ImportRecords(New List(Of DbProduct) From {NewProduct("4021", "Full Cream Milk 2L", 3.5D)})
        DbBarcode.ImportRecords(New List(Of DbBarcode) From {NewBarcode("9300000000011", "4021")})

        ' What ucPreload's timer does on every start.
        DbBarcode.LoadRecords()
        DbProduct.LoadRecords()

        Assert.Equal("4021", DbBarcode.TableData.Single().ProductCode)
        Assert.Equal("Full Cream Milk 2L", DbProduct.TableData.Single().Description)
        Assert.Equal(3.5D, DbProduct.TableData.Single().StandardPrice)
    End Sub

    <Fact>
    Public Sub OlderProductTableGetsTheNewColumns()
        If Database.Connection IsNot Nothing Then Database.Connection.Close()
        If File.Exists(DatabaseFile) Then File.Delete(DatabaseFile)
        SQLiteConnection.CreateFile(DatabaseFile)
        Using scConnection As New SQLiteConnection("Data Source=" & DatabaseFile)
            scConnection.Open()
            Using scCommand As New SQLiteCommand("CREATE TABLE [Products] ([ProductCode] VARCHAR(6) PRIMARY KEY, [Description] NVARCHAR(30) NOT NULL, [Price] DECIMAL(6,2) NOT NULL, [Condition] VARCHAR(1) NOT NULL, [PriceFlag] VARCHAR(1) NOT NULL)", scConnection)
                scCommand.ExecuteNonQuery()
            End Using
        End Using

        Database.Initialize()

        Assert.Subset(New HashSet(Of String)(Database.GetFieldList("Products")), New HashSet(Of String) From {"currentprice", "promoenddate", "infoflags"})
    End Sub

#End Region

#Region "Sounds"

    ''' <summary>
    ''' The sounds load from the program's folder; a sound that the player cannot read would end the
    ''' program on the player's own thread when played, so one that is missing is not kept.
    ''' </summary>
    <Fact>
    Public Sub SoundsLoadFromTheProgramFolder()
        Dim strSound As String = Path.Combine(Path.GetDirectoryName(GetType(Hardware).Assembly.Location), "Success.wav")

        Hardware.Initialize()
        Assert.NotNull(SoundPlayerOf("m_spSuccess"))
        Assert.NotNull(SoundPlayerOf("m_spFailure"))

        File.Move(strSound, strSound & ".hidden")
        Try
            Hardware.Initialize()
            Assert.Null(SoundPlayerOf("m_spSuccess"))
        Finally
            File.Move(strSound & ".hidden", strSound)
            Hardware.Initialize()
        End Try
    End Sub

    Private Function SoundPlayerOf(strField As String) As Media.SoundPlayer
        Return DirectCast(GetType(Hardware).GetField(strField, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Media.SoundPlayer)
    End Function

#End Region

#Region "Settings"

    <Fact>
    Public Sub DamagedSettingsFileFallsBackToTheBackup()
        Dim csSaved As New clsSettings With {.LabelWidthDots = 412}
        csSaved.SaveSettings()
        File.WriteAllText(SettingsFile, "<Settings><LabelWidthDots>")

        Assert.Equal(412, clsSettings.LoadSettings().LabelWidthDots)
    End Sub

#End Region

End Class
