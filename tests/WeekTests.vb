''' <summary>
''' Tests the tower screen by calling its private event handlers by name through GameFixture.Run,
''' reading its private members through GameFixture.Member, and checking the results against the
''' screen's controls and the Globals state. Every test begins with game.NewGame(), and all of them
''' share one fixture through the "game" xUnit collection, so they do not run in parallel. Turns are
''' advanced through PressTurn, and TitleShown reports whether the game has dropped back to the
''' title.
''' </summary>
<Collection("game")>
Public Class WeekTests
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    ''' <summary>
    ''' Looks up a member of the tower screen by name and casts it to T, so a wrong T fails with a
    ''' cast error instead of a failed assert.
    ''' </summary>
    Private Function Control(Of T)(ByVal name As String) As T
        Return CType(GameFixture.Member(game.Tower, name), T)
    End Function

    Private Sub PressTurn()
        GameFixture.Run(game.Tower, "cTurn_Pressed")
        ' Pumps pending window messages so work the handler posted is applied before the caller
        ' asserts.
        Application.DoEvents()
    End Sub

    Private Function TitleShown() As Boolean
        ' In a WinForms Controls collection, child index 0 is the front of the z-order, so this is
        ' true only while the title's display sits in front of the main form's other children.
        Return game.Main.Controls.GetChildIndex(CType(GameFixture.Member(game.Screen("m_cTitle"), "Disp"), Control)) = 0
    End Function

    <Fact>
    Public Sub TowerScreenShowsPopupsAndScrolls()
        game.NewGame()
        Assert.True(Control(Of PictureBox)("Disp").Visible)
        GameFixture.Run(game.Tower, "id_Disp_Monster_Enter", Control(Of PictureBox())("panDisp_Monsters")(0), EventArgs.Empty)
        Assert.True(Control(Of PictureBox)("infoMonster").Visible)
        Assert.Contains("歳(", Control(Of Label())("cLine_TowerOwnDataValue")(0).Text)
        Assert.Contains("(", Control(Of Label())("cLine_TowerParameterValue")(0).Text)
        Dim towerBox As PictureBox = Control(Of PictureBox)("Tower")
        ' the first floor's first slot, with the view at the tower's foot
        GameFixture.Run(game.Tower, "Id_Tower_MouseMove", towerBox, New MouseEventArgs(MouseButtons.None, 0, 60, 430, 0))
        Assert.True(Control(Of PictureBox)("infoTower").Visible)
        Dim bottom As Integer = CInt(GameFixture.Member(game.Tower, "SelectF"))
        GameFixture.Run(game.Tower, "Id_Tower_MouseWheel", towerBox, New MouseEventArgs(MouseButtons.None, 0, 60, 430, 120))
        ' A wheel delta of 120 is one notch, and the test expects one notch to move SelectF down
        ' by 10 floors.
        Assert.Equal(bottom - 10, CInt(GameFixture.Member(game.Tower, "SelectF")))
        GameFixture.Run(game.Tower, "Id_Panorama_MouseClick", Control(Of PictureBox)("Panorama"), New MouseEventArgs(MouseButtons.Left, 1, 50, 0, 0))
        Assert.Equal(0, CInt(GameFixture.Member(game.Tower, "SelectF")))
    End Sub

    <Fact>
    Public Sub WeeksRunThroughTheTrialYearToItsLimit()
        game.NewGame()
        ' One week's upkeep is the items' total cost plus the craft cost, and the first turn must
        ' take exactly this sum.
        Dim cost As Integer = Globals.Items.CalcTotalCost() + Globals.Trophies.GetCraftCost()
        Dim money As Integer = Globals.Trophies.Money
        PressTurn()
        Assert.Equal(1, Globals.Trophies.TurnIndex)
        Assert.Equal(money - cost, Globals.Trophies.Money)
        Assert.Contains("今週開催される大会です", CStr(GameFixture.Member(game.Tower, "WorkingMsg")))
        Dim seasons As New List(Of String)
        ' Presses turns while TurnIndex has not passed Localizer.ReadValue(), which the final
        ' asserts treat as the trial's last week.
        Do While Globals.Trophies.TurnIndex <= Globals.Localizer.ReadValue()
            PressTurn()
            Dim playing As String = {"春", "夏", "秋", "冬"}.FirstOrDefault(Function(s) Globals.Sounds.IsPlaying(s))
            ' Adds a sound name only when it differs from the last one recorded, so the list holds
            ' the order in which the playing sound changed.
            If seasons.LastOrDefault() <> playing Then seasons.Add(playing)
            If Globals.Trophies.TurnIndex = 13 Then
                Assert.Equal(4, Globals.Trophies.Month)
                Assert.Equal(2, Globals.Trophies.Week)
            End If
        Loop
        Assert.Equal({"春", "夏", "秋", "冬"}, seasons)
        Assert.False(TitleShown())
        ' past the trial's last week the game ends, and the week does not move on
        Dim dialogs As Integer = game.Dialogs
        PressTurn()
        Assert.True(game.Dialogs > dialogs)
        Assert.True(TitleShown())
        Assert.Equal(Globals.Localizer.ReadValue() + 1, Globals.Trophies.TurnIndex)
    End Sub

    <Fact>
    Public Sub GameEndsWhenTheUpkeepCannotBePaid()
        game.NewGame()
        Dim cost As Integer = Globals.Items.CalcTotalCost() + Globals.Trophies.GetCraftCost()
        ' After this call, the turn is expected to leave exactly 0, so money equals one week's
        ' upkeep.
        Globals.Trophies.AdjustMoney(Globals.Trophies.Money - cost)
        PressTurn()
        Assert.Equal(0, Globals.Trophies.Money)
        Assert.False(TitleShown())
        ' Money is one short of the upkeep, so the turn must end the game without advancing
        ' TurnIndex or charging anything.
        Globals.Trophies.SetMoney(cost - 1)
        PressTurn()
        Assert.True(TitleShown())
        Assert.Equal(1, Globals.Trophies.TurnIndex)
        Assert.Equal(cost - 1, Globals.Trophies.Money)
    End Sub

    <Fact>
    Public Sub TrophyShowsItsBannerAndIsListed()
        game.NewGame()
        Globals.Trophies.SetMoney(Globals.Trophies.GetBuildCost())
        GameFixture.Run(game.Tower, "ExecManageJob", "フロア建設")
        Assert.Equal(3, Globals.Trophies.GetFloorCount())
        Assert.True(Control(Of PictureBox)("ShadowBox").Visible)
        Assert.True(Globals.Sounds.IsPlaying("トロフィ"))
        Dim listed As String = ""
        ' Reads cell (0, 1) of the info dialog's list, then sets DialogResult to OK so the modal
        ' dialog closes and the ExecManageJob call returns.
        game.OnDialog = Sub(f)
                            Dim grid As GridControl = CType(GameFixture.Member(f, "cList"), GridControl)
                            listed = grid(0, 1)
                            f.DialogResult = DialogResult.OK
                        End Sub
        GameFixture.Run(game.Tower, "ExecManageJob", "情報")
        Assert.Equal("三階建ての塔", listed)
    End Sub
End Class
