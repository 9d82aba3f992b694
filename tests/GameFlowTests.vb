''' <summary>
''' A game from its start to its end: the opening and the ending, saving and loading
''' through the save screen, the week's autosave, the way back to the title, the settings and
''' setting.xml. Screens are worked through their own handlers, as a player clicks them.
''' </summary>
<Collection("game")>
Public Class GameFlowTests
    Private ReadOnly game As GameFixture
    Private WithEvents skipper As New Timer With {.Interval = 50}
    Private played As Boolean

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    Private ReadOnly Property SaveScreen As Object
        Get
            Return game.Screen("m_cSaveLoad")
        End Get
    End Property

    ''' <summary>While the story's text scrolls, the player clicks it to skip the rest.</summary>
    Private Sub SkipStory() Handles skipper.Tick
        Dim movie As GraphicalMovieView = CType(GameFixture.Member(game.Screen("m_cOpening"), "cMovie"), GraphicalMovieView)
        If movie.IsPlaying Then
            played = True
            GameFixture.Run(movie, "Display_Click", movie, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>The screen whose picture is on top of the window.</summary>
    Private Function Front(ByVal screen As String) As Boolean
        Dim disp As Control = CType(GameFixture.Member(game.Screen(screen), "Disp"), Control)
        Return disp.Visible AndAlso game.Main.Controls.GetChildIndex(disp) = 0
    End Function

    Private Shared Sub Click(ByVal label As Object)
        GameFixture.Run(label, "DisplayPicture_MouseUp", Nothing, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
    End Sub

    Private Shared Sub Press(ByVal button As Object)
        GameFixture.Run(button, "Display_Click", GameFixture.Member(button, "Display"), EventArgs.Empty)
    End Sub

    ''' <summary>The pointer moves onto save slot n (1-20) of the list and clicks it.</summary>
    Private Sub PickSlot(ByVal n As Integer)
        Dim grid As GridControl = CType(GameFixture.Member(SaveScreen, "cList"), GridControl)
        Dim h As Integer = grid.RowHeight
        GameFixture.Run(grid, "DispBox_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, 5, n * h + h \ 2, 0))
        GameFixture.Run(grid, "DispBox_Click", Nothing, EventArgs.Empty)
    End Sub

    Private ReadOnly Property Command As GraphicalLabelControl
        Get
            Return CType(GameFixture.Member(SaveScreen, "cCmd"), GraphicalLabelControl)
        End Get
    End Property

    Private Shared Function SlotFile(ByVal n As Integer) As String
        Return IO.Path.Combine(Application.StartupPath, "Save", "mgct_" & n & ".sav")
    End Function

    ''' <summary>The whole game state as the save file keeps it.</summary>
    Private Shared Function State() As String()
        Return {Globals.Trophies.GetSaveData(), Globals.Monsters.SerializeState(), Globals.Items.Serialize()}
    End Function

    ''' <summary>The tower's セーブ icon, slot n, セーブ (confirmed).</summary>
    Private Sub SaveInto(ByVal n As Integer)
        GameFixture.Run(game.Tower, "ExecManageJob", "セーブ")
        Assert.True(Front("m_cSaveLoad"))
        Assert.Equal("セーブ", Command.Caption)
        PickSlot(n)
        Click(Command)
    End Sub

    <Fact>
    Public Sub OpeningStoryPlaysAfterANewGameAndLeadsToTheTower()
        Dim form As Object = game.Screen("m_cGameInit")
        GameFixture.Run(form, "ShowScreen")
        GameFixture.Run(form, "SelectDice", 3)
        GameFixture.Run(form, "DrawMonster", 3)
        CType(GameFixture.Member(form, "cName"), TextBox).Text = "ハル"
        CType(GameFixture.Member(form, "cMonName"), TextBox).Text = "ピコ"
        played = False
        skipper.Start()
        GameFixture.Run(form, "cFinish_Click")
        skipper.Stop()
        Assert.True(played)
        Assert.True(Front("m_cMain"))
        Assert.Equal("ピコ", Globals.Items.GetPlayerName(Globals.Items.GetPlayerIdByKey(0)))
    End Sub

    ''' <summary>
    ''' The code's ending: the grand cup 84 (the trial's last week) won by a monster that won the
    ''' cups 81-83 this year. The staff roll plays once, then the week goes on in the tower.
    ''' </summary>
    <Fact>
    Public Sub EndingPlaysWhenTheFourthGrandCupIsWon()
        game.NewGame()
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        Do While Globals.Trophies.TurnIndex < Globals.Localizer.ReadValue()
            Globals.Trophies.ResetTurnAndSeed()
        Loop
        Assert.Equal({12, 3}, {Globals.Trophies.Month, Globals.Trophies.Week})
        For Each cup As Integer In {81, 82, 83}
            Globals.Items.RecordPetEvent(id, cup, 0)
        Next
        Globals.Items.SetSlotAssignment(id, CharacterStats.Phase2.Stage3, 84, 1, 0, 0)
        Dim win As Action(Of Form) = Nothing
        win = Sub(f)
                  GameFixture.SetMember(f, "_win_flag", True)
                  f.Close()
                  game.OnDialog = win
              End Sub
        game.OnDialog = win
        played = False
        skipper.Start()
        GameFixture.Run(game.Tower, "cTurn_Pressed")
        skipper.Stop()
        game.OnDialog = Nothing
        Assert.True(played)
        Assert.True(Globals.Trophies.IsEndingUnlocked(1))
        Assert.True(Front("m_cMain"))
        Assert.Equal(Globals.Localizer.ReadValue() + 1, Globals.Trophies.TurnIndex)
    End Sub

    ''' <summary>A game saved in a slot comes back whole when that slot is loaded from the tower's menu.</summary>
    <Fact>
    Public Sub SavedGameComesBackWholeFromItsSlot()
        game.NewGame(element:=4, bonus:=3, playerName:="セーブ")
        GameFixture.Run(game.Tower, "cTurn_Pressed")
        GameFixture.Run(game.Tower, "cTurn_Pressed")
        SaveInto(7)
        Dim saved() As String = State()
        Assert.Equal("セーブ", CType(GameFixture.Member(SaveScreen, "cList"), GridControl)(6, 2))
        Click(GameFixture.Member(SaveScreen, "cBack"))
        Assert.True(Front("m_cMain"))
        game.NewGame(element:=1, playerName:="べつ")
        GameFixture.Run(game.Tower, "ExecManageJob", "ロード")
        Assert.Equal("ロード", Command.Caption)
        PickSlot(7)
        Click(Command)
        Assert.True(Front("m_cMain"))
        Assert.Equal(saved, State())
    End Sub

    ''' <summary>
    ''' From the save screen back to the title, then 続きから: an empty slot and a slot whose header
    ''' is broken can't be loaded, a saved one can.
    ''' </summary>
    <Fact>
    Public Sub TitleContinueLoadsASavedSlotOnly()
        game.NewGame(playerName:="つづき")
        SaveInto(12)
        Dim saved() As String = State()
        Click(GameFixture.Member(SaveScreen, "cTitle"))
        Assert.True(Front("m_cTitle"))
        Assert.False({"春", "夏", "秋", "冬"}.Any(Function(s) Globals.Sounds.IsPlaying(s)))
        IO.File.Delete(SlotFile(19))
        IO.File.WriteAllBytes(SlotFile(18), New Byte(199) {})
        GameFixture.Run(game.Screen("m_cTitle"), "lblContinue_MouseClick", Nothing, EventArgs.Empty)
        Assert.True(Front("m_cSaveLoad"))
        Assert.False(CType(GameFixture.Member(SaveScreen, "cBack"), GraphicalLabelControl).Interactive)
        For Each refused As Integer In {19, 18}
            PickSlot(refused)
            Assert.False(Command.Interactive)
        Next
        PickSlot(12)
        Assert.True(Command.Interactive)
        game.NewGame(playerName:="べつ")
        GameFixture.Run(SaveScreen, "Open", "title")
        PickSlot(12)
        Click(Command)
        Assert.True(Front("m_cMain"))
        Assert.Equal(saved, State())
    End Sub

    <Fact>
    Public Sub WeekEndAutosavesIntoSlot20OnlyWhenTheSettingIsOn()
        Dim setting As String = Globals.Effects("autosave")
        game.NewGame(playerName:="オート")
        IO.File.Delete(SlotFile(20))
        Try
            Globals.Effects("autosave") = CStr(False)
            GameFixture.Run(game.Tower, "cTurn_Pressed")
            Assert.False(IO.File.Exists(SlotFile(20)))
            Globals.Effects("autosave") = CStr(True)
            GameFixture.Run(game.Tower, "cTurn_Pressed")
            Assert.Contains("オートセーブしました", CStr(GameFixture.Member(game.Tower, "WorkingMsg")))
        Finally
            Globals.Effects("autosave") = setting
        End Try
        GameFixture.Run(SaveScreen, "Open", "load")
        Dim grid As GridControl = CType(GameFixture.Member(SaveScreen, "cList"), GridControl)
        Assert.Equal({"オート", "1年01月3週"}, {grid(19, 2), grid(19, 3)})
        Click(GameFixture.Member(SaveScreen, "cBack"))
    End Sub

    ''' <summary>
    ''' システム: the BGM and SE sliders set the volumes at once, a message window style and
    ''' autosave off are kept in the settings on OK, and message boxes take the chosen style.
    ''' </summary>
    <Fact>
    Public Sub SettingsSetVolumesMessageStyleAndAutosave()
        Dim keys() As String = {"bgm", "se", "messageform", "autosave"}
        Dim kept() As String = keys.Select(Function(k) Globals.Effects(k)).ToArray()
        game.NewGame()
        Try
            game.OnDialog = Sub(f)
                                For Each slider As String In {"cBGM", "cSE"}
                                    Dim x As Integer = If(slider = "cBGM", 60, 200)
                                    Dim s As Object = GameFixture.Member(f, slider)
                                    GameFixture.Run(s, "Display_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, x, 10, 0))
                                    GameFixture.Run(s, "Display_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, x, 10, 0))
                                Next
                                Press(GameFixture.Member(f, "cMSG3"))
                                Press(GameFixture.Member(f, "cAutoSave2"))
                                Click(GetType(MessageDialog).GetField("_cmdOK", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                            End Sub
            GameFixture.Run(game.Tower, "ExecManageJob", "システム")
            Assert.True(Globals.Sounds.MusicVolume < 50 AndAlso Globals.Sounds.EffectVolume > 50)
            Assert.Equal({CStr(Globals.Sounds.MusicVolume), CStr(Globals.Sounds.EffectVolume), "3", "False"}, keys.Select(Function(k) Globals.Effects(k)).ToArray())
        Finally
            For i As Integer = 0 To keys.Length - 1
                Globals.Effects(keys(i)) = kept(i)
            Next
            Globals.Sounds.MusicVolume = CInt(kept(0))
            Globals.Sounds.EffectVolume = CInt(kept(1))
        End Try
    End Sub

    ''' <summary>
    ''' Closing the window writes setting.xml (place, volumes, options); the next start reads it
    ''' back. Two more starts of the program run beside the shared one, whose globals come back after.
    ''' </summary>
    <Fact>
    Public Sub ClosingTheWindowKeepsTheSettingsForTheNextStart()
        Dim file As String = IO.Path.Combine(Application.StartupPath, "setting.xml")
        Dim globalsKept() As Reflection.FieldInfo = GetType(Globals).GetFields().Where(Function(g) Not g.IsLiteral).ToArray()
        Dim kept() As Object = globalsKept.Select(Function(g) g.GetValue(Nothing)).ToArray()
        IO.File.Delete(file)
        Try
            Dim first As New MainForm()
            first.Show()
            Assert.Equal({"50", "50", "6", "True"}, {Globals.Effects("bgm"), Globals.Effects("se"), Globals.Effects("messageform"), Globals.Effects("autosave")})
            Globals.Effects("bgm") = "20"
            Globals.Effects("se") = "70"
            Globals.Effects("messageform") = "2"
            Globals.Effects("autosave") = CStr(False)
            first.Location = New Point(130, 90)
            first.Close()
            Assert.True(IO.File.Exists(file))
            Dim second As New MainForm()
            second.Show()
            Assert.Equal({"20", "70", "2", "False"}, {Globals.Effects("bgm"), Globals.Effects("se"), Globals.Effects("messageform"), Globals.Effects("autosave")})
            Assert.Equal({20, 70}, {Globals.Sounds.MusicVolume, Globals.Sounds.EffectVolume})
            Assert.Equal(New Point(130, 90), second.Location)
            second.Close()
        Finally
            IO.File.Delete(file)
            For i As Integer = 0 To globalsKept.Length - 1
                globalsKept(i).SetValue(Nothing, kept(i))
            Next
            SoundTools.STInit(CInt(game.Main.Handle), 0)
        End Try
    End Sub
End Class
