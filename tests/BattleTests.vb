''' <summary>
''' Tournaments and battles: a monster is dropped on the 大会 icon, the rounds are
''' fought at the week's end in BattleForm2, whose action rows are pointed at and clicked as a player does.
''' </summary>
<Collection("game")>
Public Class BattleTests
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
        ' The program's rolls start from a fixed seed, so each battle is fought the same way every run.
        GetType(Helpers).GetField("Randomization", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, New Random(2))
    End Sub

    ''' <summary>Drags a monster over the 大会 icon and drops it there when the icon accepts it.</summary>
    Private Function DropOnTournament(ByVal monsterId As Integer) As DragDropEffects
        Dim icon As PictureBox = CType(GameFixture.Member(game.Tower, "panConstruction"), PictureBox()).First(Function(p) CStr(p.Tag) = "大会")
        Dim e As New DragEventArgs(New DataObject("魔術師の塔:" & monsterId), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
        GameFixture.Run(game.Tower, "id_ConstructionMonsterMinute_DragOver", icon, e)
        If e.Effect <> DragDropEffects.None Then GameFixture.Run(game.Tower, "id_ConstructionMonsterMinute_DragDrop", icon, e)
        Return e.Effect
    End Function

    ''' <summary>Presses 進行 and returns the week's log.</summary>
    Private Function AdvanceWeek() As String
        GameFixture.Run(game.Tower, "cTurn_Pressed")
        Return Plain(CStr(GameFixture.Member(game.Tower, "WorkingMsg")))
    End Function

    Private Shared Function Side(ByVal battle As BattleForm2, ByVal name As String) As Formation
        Return CType(GameFixture.Member(battle, name), Formation)
    End Function

    ''' <summary>Text without its &lt;color&gt; tags.</summary>
    Private Shared Function Plain(ByVal s As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(If(s, ""), "<[^>]*>", "")
    End Function

    ''' <summary>The battle's message lines so far.</summary>
    Private Shared Function BattleLog(ByVal battle As BattleForm2) As String
        Dim lines() As String = CType(GameFixture.Member(GameFixture.Member(battle, "_action_cursor"), "lines"), String())
        Return If(lines Is Nothing, "", Plain(String.Join(vbLf, lines)))
    End Function

    ''' <summary>
    ''' Runs work while every battle screen that opens is played: each turn the pointer goes to the
    ''' first action row with uses left and clicks it, until one side is out; afterTurn sees the screen
    ''' after each turn. (A timer of its own, so the fixture's keeps answering the battle's message boxes.)
    ''' </summary>
    Private Sub Fighting(ByVal work As Action, Optional ByVal afterTurn As Action(Of BattleForm2, Integer) = Nothing)
        Dim busy As Boolean, turn As Integer
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   Dim f As BattleForm2 = Application.OpenForms.OfType(Of BattleForm2)().FirstOrDefault(Function(b) b.Visible)
                                   If busy OrElse f Is Nothing OrElse Side(f, "_win_ai").HasNoActiveUnits() OrElse Side(f, "_eny_ai").HasNoActiveUnits() Then Exit Sub
                                   busy = True
                                   Dim row As Integer = Enumerable.Range(0, 6).First(Function(i) Side(f, "_win_ai").GetCharges(i) > 0)
                                   Dim uses As Integer = Side(f, "_win_ai").GetCharges(row)
                                   GameFixture.Run(f, "Display_MouseMove", f, New MouseEventArgs(MouseButtons.None, 0, 100, 40 + 60 * row, 0))
                                   GameFixture.Run(f, "Display_MouseClick", f, New MouseEventArgs(MouseButtons.Left, 1, 100, 40 + 60 * row, 0))
                                   ' A click while the screen is still opening starts no turn.
                                   If Side(f, "_win_ai").GetCharges(row) < uses Then
                                       turn += 1
                                       If afterTurn IsNot Nothing Then afterTurn(f, turn)
                                   End If
                                   busy = False
                               End Sub
            t.Start()
            work()
        End Using
    End Sub

    ''' <summary>A battle screen as the week's end makes one, for the new game's monster against enemy enemyId.</summary>
    Private Function NewBattle(ByVal player As Formation, ByVal enemyId As Integer) As BattleForm2
        Return New BattleForm2(New Point(0, 0), New Size(1056, 594), player, Globals.Items.BuildSkill(enemyId))
    End Function

    <Fact>
    Public Sub TournamentOfTheWeekIsEnteredAndFoughtAtTheWeekEnd()
        game.NewGame(element:=1)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        Dim money As Integer = Globals.Trophies.Money, fame As Integer = Globals.Trophies.GetAbility()
        Dim tickets As Integer = Globals.Trophies.GetTicketCount(GameSession.TicketColor.Yellow)
        Assert.Equal(DragDropEffects.Move, DropOnTournament(id))
        Assert.Equal(CharacterStats.Phase2.Stage3, Globals.Items.GetSlotStatus(id))
        Assert.Equal(1, Globals.Items.GetSlotValue(id, CharacterStats.StatKind.Attack))
        ' Entered, it is no longer idle; another monster finds the tournament taken (a message).
        Assert.Equal(DragDropEffects.None, DropOnTournament(id))
        Dim other As Integer = Globals.Items.CreateCompanion(1, 21, "プルン", False)
        Dim shown As Integer = game.Dialogs
        Assert.Equal(DragDropEffects.Move, DropOnTournament(other))
        Assert.Equal(shown + 1, game.Dialogs)
        Assert.Equal(CharacterStats.Phase2.Stage0, Globals.Items.GetSlotStatus(other))

        Dim cost As Integer = Globals.Items.CalcTotalCost() + Globals.Trophies.GetCraftCost()
        Dim log As String = ""
        Fighting(Sub() log = AdvanceWeek())
        Assert.Contains("新春杯が開催しました", log)
        Assert.Contains("は優勝しました", log)
        Assert.Contains("賞金200を貰いました", log)
        Assert.Equal(money + 200 - cost, Globals.Trophies.Money)
        Assert.Equal(tickets + 1, Globals.Trophies.GetTicketCount(GameSession.TicketColor.Yellow))
        Assert.Equal(fame + 1, Globals.Trophies.GetAbility())
        Assert.Equal(1, Globals.Trophies.GetPoints())
        Assert.Equal(1, Globals.Items.GetPlayerMetricA(id))
        Assert.Equal(CharacterStats.Phase2.Stage0, Globals.Items.GetSlotStatus(id))
    End Sub

    <Fact>
    Public Sub PromotionExamRanksUpAndThenNoTournamentFits()
        game.NewGame(element:=1)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        ' Three rounds take more than 火の粉's 12 uses: the monster has also learnt かみつき (as 特訓 teaches it).
        Globals.Items.SetPetRate(id, 3, Globals.Items.GetSkillValue(3, EnergyRecord.EnergySlot.Value7))
        For week As Integer = 1 To 7
            AdvanceWeek()
        Next
        Assert.Equal(DragDropEffects.Move, DropOnTournament(id))
        Assert.Equal(8, Globals.Items.GetSlotValue(id, CharacterStats.StatKind.Attack))
        Dim log As String = ""
        Fighting(Sub() log = AdvanceWeek())
        Assert.Contains("は優勝しました", log)
        Assert.Contains("D級になりました", log)
        Assert.DoesNotContain("賞金", log)
        Assert.Equal(2, Globals.Items.GetPlayerCategoryValue(id, CharacterStats2.StatusField.Rank))
        ' Month 3 week 2 holds only an E-rank cup: nothing fits a D-rank monster.
        AdvanceWeek()
        Assert.Equal(CharacterStats.Phase2.Stage0, Globals.Items.GetSlotStatus(id))
        Assert.Equal(DragDropEffects.None, DropOnTournament(id))
    End Sub

    <Fact>
    Public Sub BattleTurnSpendsAUseAndHurtsTheFoeUntilOneSideWins()
        game.NewGame(element:=1)
        Dim battle As BattleForm2 = NewBattle(Globals.Items.BuildMonster(Globals.Items.GetPlayerIdByKey(0)), 7)
        Dim uses As Integer = Side(battle, "_win_ai").GetCharges(0)
        Dim afterFirst As String = "", usesLeft As Integer, foeHp As Integer
        Fighting(Sub() battle.ShowDialog(),
                 Sub(f, turn)
                     If turn > 1 Then Exit Sub
                     afterFirst = BattleLog(f)
                     usesLeft = Side(f, "_win_ai").GetCharges(0)
                     foeHp = Side(f, "_eny_ai").GetPercent()
                 End Sub)
        Assert.Equal(uses - 1, usesLeft)
        Assert.InRange(foeHp, 1, 99)
        Assert.Contains("ヒノコの火の粉", afterFirst)
        Assert.Contains("さまようゾンビに", afterFirst)
        Assert.Contains("さまようゾンビの", afterFirst)
        Assert.True(battle.IsPlayerWon())
        battle.Dispose()
    End Sub

    <Fact>
    Public Sub SleepStopsTheFoeAndWearsOffAndRunningOutOfUsesLoses()
        game.NewGame(element:=1)
        Dim player As Formation = Globals.Items.BuildMonster(Globals.Items.GetPlayerIdByKey(0))
        player.SetUnit(0, 10, 3)
        Dim battle As BattleForm2 = NewBattle(player, 7)
        Dim asleep As New List(Of Boolean), hp As Integer = player.ComputeStat(CharacterStats2.StatKind.Hp)
        Fighting(Sub() battle.ShowDialog(), Sub(f, turn) asleep.Add(Side(f, "_eny_ai").HasCondition(Formation.ConditionKind.Condition5)))
        ' 子守歌 puts the foe to sleep for 2 turns; asleep it does not act; the third use is the last.
        Assert.Equal({True, False, True}, asleep.ToArray())
        Assert.Equal(hp, player.ComputeStat(CharacterStats2.StatKind.Hp))
        Dim log As String = BattleLog(battle)
        Assert.Contains("さまようゾンビは眠ってしまった", log)
        Assert.Contains("さまようゾンビは眠っている", log)
        Assert.Equal(0, player.GetCharges(0))
        Assert.False(battle.IsPlayerWon())
        battle.Dispose()
    End Sub

    <Fact>
    Public Sub FireSkillsBuildAFireTerrainThatHealsFireAndHurtsWater()
        game.NewGame(element:=1)
        Dim player As Formation = Globals.Items.BuildMonster(Globals.Items.GetPlayerIdByKey(0))
        player.SetCurrentGauge(50)
        Dim battle As BattleForm2 = NewBattle(player, 3)
        ' A click on a row with no skill starts no turn.
        Dim uses As Integer = player.GetCharges(0)
        GameFixture.Run(battle, "Display_MouseMove", battle, New MouseEventArgs(MouseButtons.None, 0, 100, 340, 0))
        GameFixture.Run(battle, "Display_MouseClick", battle, New MouseEventArgs(MouseButtons.Left, 1, 100, 340, 0))
        Assert.Equal(uses, player.GetCharges(0))
        Assert.Equal("", BattleLog(battle))
        Dim counters() As BoundedCounter = CType(GameFixture.Member(battle, "_spell_but"), BoundedCounter())
        counters(1).WriteValue(10)
        Dim terrain As Long = -1, log As String = ""
        Fighting(Sub() battle.ShowDialog(),
                 Sub(f, turn)
                     If turn > 1 Then Exit Sub
                     terrain = counters(0).ReadValue()
                     log = BattleLog(f)
                 End Sub)
        Assert.Equal(1L, terrain)
        Assert.Contains("ヒノコは地形効果で", log)
        Assert.Contains("はぐれスライムは地形効果で", log)
        battle.Dispose()
    End Sub
End Class
