''' <summary>
''' The search screen: typing on its keyboard, the products it lists, and the one handed back.
''' </summary>
<Collection(ProgramCollection.NAME)>
Public Class SearchTests
    Implements IDisposable

#Region "Variables"

    Private m_frmMain As frmMain
    Private m_ucSearch As New ucSearch

    Public Sub New()
        Settings = New clsSettings
        StoreShop()
        m_frmMain = ShowScreen(m_ucSearch)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_frmMain.Close()
        m_frmMain.Dispose()
    End Sub

#End Region

#Region "Job"

    <Fact>
    Public Sub FoundProductIsShownOnTheScanScreen()
        TypeText(m_ucSearch.kKeyboard, "bread")
        Press(Key(m_ucSearch.kKeyboard, "OK"))

        Dim dpFound As DbProduct = Assert.Single(m_ucSearch.lbProducts.Items.Cast(Of DbProduct)())
        Assert.Equal("5130", dpFound.ProductCode)
        Assert.True(m_ucSearch.butAccept.Enabled)

        m_ucSearch.butAccept.PerformClick()
        Pump(100)

        Dim ucScreen As ucScan = Assert.IsType(Of ucScan)(CurrentScreen(m_frmMain))
        Assert.Equal("White Bread", ucScreen.lblDescription.Text)
        Assert.NotNull(ucScreen.bdLabel.Bitmap)
    End Sub

#End Region

#Region "Rules"

    <Fact>
    Public Sub SearchFindingNothingTurnsAcceptOff()
        TypeText(m_ucSearch.kKeyboard, "milk")
        Press(Key(m_ucSearch.kKeyboard, "OK"))
        Assert.True(m_ucSearch.butAccept.Enabled)

        ' The last search stays selected, so typing replaces it.
        TypeText(m_ucSearch.kKeyboard, "mix")
        Press(Key(m_ucSearch.kKeyboard, "OK"))

        Assert.Equal("mix", m_ucSearch.ktSearch.Text)
        Assert.Empty(m_ucSearch.lbProducts.Items)
        Assert.False(m_ucSearch.butAccept.Enabled)
    End Sub

    ''' <summary>
    ''' Shift gives one capital, then lower case again; the switch keys move between the letter and
    ''' digit states, and Del takes back the last character.
    ''' </summary>
    <Fact>
    Public Sub KeyboardStatesSwitchAndShiftHoldsForOneLetter()
        Press(Key(m_ucSearch.kKeyboard, "Shift"))
        TypeText(m_ucSearch.kKeyboard, "Wh")
        Press(Key(m_ucSearch.kKeyboard, "123"))
        TypeText(m_ucSearch.kKeyboard, "2&")
        Press(Key(m_ucSearch.kKeyboard, "Del"))
        TypeText(m_ucSearch.kKeyboard, "3")
        Press(Key(m_ucSearch.kKeyboard, "Space"))
        Press(Key(m_ucSearch.kKeyboard, "abc"))
        TypeText(m_ucSearch.kKeyboard, "x")

        Assert.Equal("Wh23 x", m_ucSearch.ktSearch.Text)
    End Sub

    ''' <summary>
    ''' The match ignores case and stops at the limit; a negative limit has none.
    ''' </summary>
    <Fact>
    Public Sub SearchIgnoresCaseAndStopsAtTheLimit()
        DbProduct.ImportRecords(Enumerable.Range(1, 60).Select(Function(intIndex) NewProduct(CStr(100000 + intIndex), "Skim MILK " & intIndex, 1D)).ToList())

        Assert.Equal(50, DbProduct.Search("milk", 50).Count)
        Assert.Equal(61, DbProduct.Search("Milk", -1).Count)
        Assert.Equal("White Bread", DbProduct.Search("WHITE b", 50).Single().Description)
    End Sub

#End Region

End Class
