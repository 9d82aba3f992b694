''' <summary>
''' Drives the new-game screen through the shared fixture. A finished start must set the player,
''' monster and starting money. Every invalid entry on 決定 must be refused with one message box. Each
''' starting bonus must leave its own counts. The fixture's NewGame answers the boxes and skips the
''' opening story, so each check starts from a freshly begun game.
''' </summary>
<Collection("game")>
Public Class NewGameTests
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    <Fact>
    Public Sub NewGameLeadsThroughTheOpeningToTheTower()
        game.NewGame(element:=2, bonus:=0, playerName:="アリス", monsterName:="プルン")
        Assert.Equal("アリス", Globals.Trophies.SaveName)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        Assert.True(id > 0)
        Assert.Equal("プルン", Globals.Items.GetPlayerName(id))
        Assert.Equal(1500, Globals.Trophies.Money)
    End Sub

    ''' <summary>
    ''' Every check of 決定 shows its message box and starts no game: empty, too long and forbidden
    ''' names for the player and the monster, and no monster chosen. Typing a forbidden character
    ''' is refused as well.
    ''' </summary>
    <Fact>
    Public Sub EachRefusalShowsItsMessageAndStartsNoGame()
        Dim form As NewGameForm = CType(game.Screen("m_cGameInit"), NewGameForm)
        Dim started As Integer = 0
        ' Counts GameStarted events so the loop can prove that none of the refused entries began a
        ' game.
        Dim count As NewGameForm.GameStartHandler = Sub() started += 1
        AddHandler form.GameStarted, count
        GameFixture.Run(form, "ShowScreen")
        ' Each row holds the player name, the monster name and the chosen monster; the last row
        ' has both names valid but 0, no monster picked.
        For Each refused As String() In {({"", "ヒノコ", "1"}), ({"アリスアリスアリス", "ヒノコ", "1"}), ({"ア/リス", "ヒノコ", "1"}),
                                          ({"アリス", "", "1"}), ({"アリス", "ヒノコヒノコヒノコ", "1"}), ({"アリス", "ヒ:ノコ", "1"}), ({"アリス", "ヒノコ", "0"})}
            CType(GameFixture.Member(form, "cName"), TextBox).Text = refused(0)
            CType(GameFixture.Member(form, "cMonName"), TextBox).Text = refused(1)
            GameFixture.SetMember(form, "select_startdice", CInt(refused(2)))
            Dim dialogs As Integer = game.Dialogs
            GameFixture.Run(form, "cFinish_Click")
            ' Each refusal must raise exactly one modal dialog, as counted by the fixture's timer,
            ' and leave the screen's picture enabled.
            Assert.Equal(dialogs + 1, game.Dialogs)
            Assert.True(CType(GameFixture.Member(form, "Disp"), PictureBox).Enabled)
        Next
        RemoveHandler form.GameStarted, count
        Assert.Equal(0, started)
        ' A backslash typed into the monster name must come back marked handled, so the text box
        ' never receives it.
        Dim key As New KeyPressEventArgs("\"c)
        GameFixture.Run(form, "cMonName_KeyPress", Nothing, key)
        Assert.True(key.Handled)
    End Sub

    ''' <summary>The four other starting bonuses: a floor, two Yellow tickets, ten マテリアル, 素材 of each element.</summary>
    <Fact>
    Public Sub EachStartingBonusIsGiven()
        game.NewGame(bonus:=1)
        Assert.Equal(3, Globals.Trophies.GetFloorCount())
        ' Bonus 1 left three floors and this one leaves two, so the extra floor comes from the
        ' first bonus alone.
        game.NewGame(bonus:=2)
        Assert.Equal(2, Globals.Trophies.GetTicketCount(GameSession.TicketColor.Yellow))
        Assert.Equal(2, Globals.Trophies.GetFloorCount())
        game.NewGame(element:=3, bonus:=3)
        Assert.Equal(10, Globals.Monsters.GetTotalCompanionCount())
        game.NewGame(bonus:=4)
        Assert.Equal(0, Globals.Monsters.GetTotalCompanionCount())
        For Each kind As GameDataStore.Element In [Enum].GetValues(GetType(GameDataStore.Element))
            Assert.Equal(25, Globals.Monsters.GetGaugeValue(kind))
        Next
    End Sub
End Class
