''' <summary>
''' Hosts the game: on load it builds the shared Globals services and restores or defaults the
''' settings. It then runs the loading stages for game data, images, sounds and screens, and each
''' stage runs only if every earlier one succeeded. On success with a 32-bit display it shows the
''' title menu; otherwise it shows a message and closes. After that it routes events between the
''' title, save/load, story, new-game, tower and battle screens. A flag set by tower-screen events
''' decides whether the window may close, and closing saves the position and settings and shuts down
''' sound.
''' </summary>
Public Class MainForm
    Private WithEvents m_cTitle As TitleScreen
    Private WithEvents m_cSaveLoad As SaveLoadScreen
    Private WithEvents m_cOpening As StoryScreen
    Private WithEvents m_cGameInit As NewGameForm
    Private WithEvents m_cMain As TowerScreen
    Private WithEvents m_cDebugBattle As BattleForm

    ''' <summary>
    ''' While True, the FormClosing handler cancels every close request; ScreenChanged sets it and
    ''' TurnEnded clears it, and each also toggles the minimize box.
    ''' </summary>
    Private m_isOnColse As Boolean = False

    '初期化
    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs once the close has gone through; the current window position is written into the
    ''' settings before they are saved, so the next start can restore it.
    ''' </summary>
    Private Sub cleanUp(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Globals.Images = Nothing
        Globals.Thumbnails = Nothing
        '終了はここ
        Globals.Effects("left") = Me.Left
        Globals.Effects("top") = Me.Top

        Globals.Effects.Save()

        SoundTools.STEnd()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The flag starts False, so the Me.Close calls made during loading are not blocked.
        If m_isOnColse Then
            e.Cancel = True
        End If
    End Sub

    'ロード
    Private Sub initSystem(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim ver As System.Version = asm.GetName.Version
        Me.Text = "体験版　魔術師の塔 ver" & ver.Major & "." & ver.Minor & "." & ver.Revision

        Globals.Config = Me
        '必要なオブジェクトの作成
        Globals.Images = New ImageCache
        Globals.Sounds = New SoundManager
        Globals.Files = New FileHelper

        ' The settings store must exist before the load below, and the sound manager must exist
        ' before volumes are applied.
        Globals.Effects = New SettingsStore
        Globals.Thumbnails = New ImageCache

        'ゲームデータ作成
        Dim wName As String = "体験版　魔術師の塔"
        Globals.Localizer = New BoundedCounter(wName, 0, "")

        '動作環境の初期化
        SoundTools.STInit(CInt(Me.Handle), 0)

        '設定読みこみ
        If Globals.Effects.Load(Application.StartupPath & "\setting.xml") Then
            '成功
            Me.Left = Globals.Effects("left")
            Me.Top = Globals.Effects("top")
        Else
            ' These defaults apply only when setting.xml could not be loaded; the form keeps its
            ' designer position, but these values are saved on close.
            Globals.Effects("left") = "100"
            Globals.Effects("top") = "100"

            Globals.Effects("bgm") = "50"
            Globals.Effects("se") = "50"
            Globals.Effects("messageform") = "6"
            Globals.Effects("autosave") = True
        End If

        '動作用クラス作成
        Globals.Monsters = New GameDataStore
        Globals.Items = New CreatureRoster
        Globals.Trophies = New GameSession("体験版　魔術師の塔")
        Globals.Storage = New RecordRepository
        Globals.Table = New HeaderCollection

        ' Each later stage checks res, so the first failing stage skips all the rest and leads to
        ' the missing-file message at the end.
        Dim res As Boolean = False
        'タイトル作成（必須）
        m_cTitle = New TitleScreen
        res = m_cTitle.LoadTitleScreen(Me)
        If res Then
            m_cTitle.SetProgressText("ゲームデータ読み込み")

            'ゲームデータクラス読み込み
            Dim gdata As New TrialDataLoader
            ' The result of LoadGameData decides whether the later stages run.
            res = gdata.LoadGameData("体験版　魔術師の塔")
        End If
        'ゲームの画像をセット
        If res Then
            m_cTitle.SetProgressText("画像データ読み込み")

            Dim imageLoader As New TrialImageLoader
            res = imageLoader.ImageCreate()
            Dim testF As New ReservedEntry
        End If
        '音の読み込み
        If res Then
            m_cTitle.SetProgressText("サウンドデータ読み込み")

            Dim sounds As New TrialSoundLoader
            res = sounds.LoadSoundEffects()
            ' Volumes come from the settings, either loaded from the file or the default "50".
            Globals.Sounds.MusicVolume = Globals.Effects("bgm")
            Globals.Sounds.EffectVolume = Globals.Effects("se")
        End If

        '画面の構築
        If res Then
            m_cTitle.SetProgressText("画面構築")
            m_cSaveLoad = New SaveLoadScreen(Me)
            'オープニング作成
            m_cOpening = New StoryScreen(Me)
            m_cGameInit = New NewGameForm(Me)
            ' gameMain has no Handles clause, so it is attached here once the new-game form
            ' exists.
            AddHandler m_cGameInit.GameStarted, AddressOf gameMain
            m_cMain = New TowerScreen(Me)
            m_cDebugBattle = New BattleForm(Me)

            ' Runs after every screen has been created, as the last loading step.
            Globals.BuildGameDataTables()
        End If

        '最後に色の確認
        If res Then
            ' Any colour depth other than 32 bits ends the application instead of showing the
            ' menu.
            If Screen.PrimaryScreen.BitsPerPixel = 32 Then
                m_cTitle.ShowMenu()
            ElseIf Screen.PrimaryScreen.BitsPerPixel <> 32 Then
                MsgBox("画面の色が32bitでないため、アプリケーションを終了します")
                Me.Close()
            End If

        Else
            MsgBox("ファイルがないため、アプリケーションを終了します")
            Me.Close()
        End If
    End Sub

    Private Sub debugBattle() Handles m_cTitle.ExtraSelected
        m_cDebugBattle.ShowCanvas()
    End Sub

    Private Sub saveLoadPre() Handles m_cTitle.ContinueSelected
        m_cSaveLoad.Open("title")
    End Sub

    Private Sub newGame() Handles m_cTitle.NewGameSelected
        m_cGameInit.ShowScreen()
    End Sub

    Private Sub mainBack() Handles m_cSaveLoad.BackRequested
        m_cMain.ShowMainScreen("")
    End Sub

    Private Sub loadMain() Handles m_cSaveLoad.LoadCompleted
        m_cMain.RefreshAll()
        m_cMain.ShowMainScreen("init")
    End Sub

    Private Sub titleFromSaveLoad() Handles m_cSaveLoad.TitleRequested
        m_cTitle.ShowMenu()
        Globals.Sounds.StopMusic()
    End Sub

    Private Sub initNewMain() Handles m_cOpening.StoryFinished
        m_cMain.RefreshAll()
        m_cMain.ShowMainScreen("init")
    End Sub

    Private Sub gameMain()
        ' A newly started game plays story scene 0; when it finishes, StoryFinished opens the
        ' tower screen in "init" mode.
        m_cOpening.RunScene(0)
    End Sub

    Private Sub titleFromGameInit() Handles m_cGameInit.TitleRequested
        m_cTitle.ShowMenu()
    End Sub

    Private Sub autoSave() Handles m_cMain.AutoSaveRequested
        m_cSaveLoad.AutoSave()
    End Sub

    Private Sub gameStart() Handles m_cMain.TurnEnded
        m_isOnColse = False
        Me.MinimizeBox = True
    End Sub

    Private Sub playScene(ByVal n As Integer) Handles m_cMain.ModalRequested
        ' Requests from the tower screen always play scene 1.
        m_cOpening.RunScene(1)
    End Sub

    Private Sub saveLoadOpen(ByVal dname As String) Handles m_cMain.PersistRequested
        m_cSaveLoad.Open(dname)
    End Sub

    Private Sub titleBack() Handles m_cMain.GameOver
        m_cTitle.ShowMenu()
    End Sub

    Private Sub gameEnd() Handles m_cMain.ScreenChanged
        m_isOnColse = True
        Me.MinimizeBox = False
    End Sub

    Private Sub endingEnd() Handles m_cOpening.EndingFinished
        m_cMain.ResumeFromTrophy()
    End Sub
End Class
