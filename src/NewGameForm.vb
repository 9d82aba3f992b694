''' <summary>
''' Builds the new-game setup screen on a hidden PictureBox added to the main form, where the player
''' enters a player name and a monster name, picks one of four starting monsters and picks one of
''' five starting bonuses. ShowScreen reveals the screen. The monster buttons record a choice
''' through SelectDice, and their hover events call DrawMonster, which paints a sprite and a stat
''' panel straight into the shared background bitmap. The fields select_startdice, draw_startdice,
''' monid and select_starteq carry state between these handlers and the confirm button.
''' cFinish_Click validates the input, initialises the global stores, applies the chosen bonus and
''' raises GameStarted, while the title button raises TitleRequested.
''' </summary>
Public Class NewGameForm
    Public Event TitleRequested As TitleHandler
    Public Event GameStarted As GameStartHandler
    Private WithEvents Disp As PictureBox
    Private WithEvents cTitle As GraphicalLabelControl
    Private WithEvents cFinish As GraphicalLabelControl
    Private WithEvents cName As TextBox
    Private WithEvents cMonster1 As GraphicalButton
    Private WithEvents cMonster2 As GraphicalButton
    Private WithEvents cMonster3 As GraphicalButton
    Private WithEvents cMonster4 As GraphicalButton
    Private WithEvents cMonName As TextBox
    ''' <summary>
    ''' Declared with upper bound 4, so it holds five buttons at indices 0 to 4, one per entry of
    ''' menu_str in the constructor.
    ''' </summary>
    Private starteq(4) As GraphicalButton
    ''' <summary>
    ''' Index of the highlighted bonus. The constructor sets it to 0, so some bonus is always
    ''' chosen, and cFinish_Click switches on it.
    ''' </summary>
    Private select_starteq As Integer
    ''' <summary>
    ''' 0 means no monster has been chosen, which cFinish_Click rejects; SelectDice sets it to 1-4,
    ''' and Released handlers pass it to DrawMonster to restore the chosen preview.
    ''' </summary>
    Private select_startdice As Integer = 0
    ''' <summary>
    ''' Set by DrawMonster to the last index it drew (1-4), not by SelectDice; cFinish_Click passes
    ''' it to Monsters.StartNewGame and uses it in bonus case 3.
    ''' </summary>
    Private draw_startdice As Integer = 0
    ''' <summary>
    ''' Creature id (1, 21, 41 or 61) set by DrawMonster for index 1-4; it stays 0 until one has
    ''' been drawn and is used for stat lookups and Items.ResetAndCreate.
    ''' </summary>
    Private monid As Integer = 0

    ''' <summary>
    ''' Every control is added to Disp rather than to fr, so hiding or disabling Disp covers the
    ''' whole screen; Disp starts hidden and disabled until ShowScreen.
    ''' </summary>
    Public Sub New(ByVal fr As MainForm)
        'クラスに渡されたフォームに要素を追加する
        '================
        'ディスプレイ作成
        '================
        Dim bglayer As New Bitmap(1056, 594)
        ' DrawImage with only a destination point scales by the ratio of source to target
        ' resolution, so the target bitmap's DPI is fixed here.
        bglayer.SetResolution(96.012, 96.012)
        Dim g1 As Graphics = Graphics.FromImage(bglayer)
        ' Copies the top-left 1056x594 area of "メイン" as the background; DrawMonster later copies
        ' patches of the same image back to erase its drawings.
        g1.DrawImage(Globals.Images.GetImage("メイン"), 0, 0, New Rectangle(0, 0, 1056, 594), GraphicsUnit.Pixel)
        g1.Dispose()
        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1056, 594)
            .Image = bglayer '背景設定
            .Visible = False
            .Enabled = False
        End With
        fr.Controls.Add(Disp)

        '================
        '終了ボタン
        '================
        cFinish = New GraphicalLabelControl(New Point(850, 550), New Size(150, 25))
        With cFinish
            .CaptionSize = 14
            .SetSourceImage(Disp.Image)
            .Caption = "決定"
        End With
        Disp.Controls.Add(cFinish)

        '================
        'タイトルボタン
        '================
        cTitle = New GraphicalLabelControl(New Point(50, 550), New Size(150, 25))
        With cTitle
            .CaptionSize = 14
            .SetSourceImage(Disp.Image)
            .Caption = "タイトルへ"
        End With
        Disp.Controls.Add(cTitle)

        '================
        '名前入力欄
        '================
        cName = New TextBox
        With cName
            .Left = 50                         '位置設定
            .Top = 100
            .Width = 200
            .Font = New Font("MS UI Gothic", 14)     'フォントサイズ設定
            ' Turns the IME on so Japanese text can be typed as soon as the box has focus.
            .ImeMode = Windows.Forms.ImeMode.On
        End With
        Disp.Controls.Add(cName)

        cMonName = New TextBox
        With cMonName
            .Left = 50                         '位置設定
            .Top = 380
            .Width = 200
            .Font = New Font("MS UI Gothic", 14)     'フォントサイズ設定
            .ImeMode = Windows.Forms.ImeMode.On
        End With
        Disp.Controls.Add(cMonName)


        '================
        'モンスタースロットの初期化
        '================

        cMonster1 = New GraphicalButton(New Point(50, 200), New Size(145, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMonster1
            .FontSize = 14
            .SetCaption(Disp.Image, Globals.Images.GetImage("check"), "火属性", False, True)
            .Visible = True
            .Enabled = True
        End With
        Disp.Controls.Add(cMonster1)

        cMonster2 = New GraphicalButton(New Point(50, 240), New Size(145, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMonster2
            .FontSize = 14
            .SetCaption(Disp.Image, Globals.Images.GetImage("check"), "水属性", False, True)
            .Visible = True
            .Enabled = True
        End With
        Disp.Controls.Add(cMonster2)

        cMonster3 = New GraphicalButton(New Point(50, 280), New Size(145, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMonster3
            .FontSize = 14
            .SetCaption(Disp.Image, Globals.Images.GetImage("check"), "風属性", False, True)
            .Visible = True
            .Enabled = True
        End With
        Disp.Controls.Add(cMonster3)

        cMonster4 = New GraphicalButton(New Point(50, 320), New Size(145, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMonster4
            .FontSize = 14
            .SetCaption(Disp.Image, Globals.Images.GetImage("check"), "土属性", False, True)
            .Visible = True
            .Enabled = True
        End With
        Disp.Controls.Add(cMonster4)

        '================
        '初期ボーナス
        '================

        Dim menu_str() As String = {"金+1000", "塔+1フロア", "イエローチケット2枚", "マテリアル10個", "素材詰め合わせ"}
        Dim ix As Integer
        For ix = 0 To 4
            ' Buttons are stacked 35 px apart from y=200, so ix=4 lands at y=340.
            starteq(ix) = New GraphicalButton(New Point(800, 200 + ix * 35), New Size(200, 25), GraphicalButton.ButtonMode.Toggle, ix)
            With starteq(ix)
                .FontSize = 14
                .SetCaption(Disp.Image, Globals.Images.GetImage("check"), menu_str(ix), False, True)
                .Visible = True
                .Enabled = True
                ' The Changed events of all five buttons go to one handler, which tells them apart
                ' by the sender's Tag.
                AddHandler starteq(ix).Changed, AddressOf cStarteq_MD
            End With
            Disp.Controls.Add(starteq(ix))
        Next ix

        select_starteq = 0
        ' Highlights the first entry so the visible state agrees with select_starteq from the
        ' start.
        starteq(select_starteq).ShowPressedImage = True

        '================
        '項目名表示＆背景設定
        '================
        Using g As Graphics = Graphics.FromImage(Disp.Image)   'デフォルト設定
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias     'アンチエイリアス設定
            Helpers.DrawAlignedText(g, "名前(8文字)", _
                         New Font("MS UI Gothic", 16), _
                         New RectangleF(50, 75, 200, 20), _
                         Color.White, _
                         StringAlignment.Near, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, "初期モンスター", _
                         New Font("MS UI Gothic", 16), _
                         New RectangleF(50, 175, 200, 20), _
                         Color.White, _
                         StringAlignment.Near, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, "モンスター名(8文字)", _
                         New Font("MS UI Gothic", 16), _
                         New RectangleF(50, 355, 200, 20), _
                         Color.White, _
                         StringAlignment.Near, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, "初期ボーナス", _
                         New Font("MS UI Gothic", 16), _
                         New RectangleF(800, 175, 200, 20), _
                         Color.White, _
                         StringAlignment.Near, StringAlignment.Center, False)
        End Using
    End Sub

    ''' <summary>
    ''' Radio-style selection: pressing the current entry re-asserts its highlight, and pressing
    ''' another entry first clears the old one, so exactly one of the five stays highlighted.
    ''' </summary>
    Private Sub cStarteq_MD(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Relies on the sender being a PictureBox whose Tag holds its position in starteq;
        ' otherwise the cast or CInt throws.
        Dim index As Integer = CInt(CType(sender, PictureBox).Tag)
        If index = select_starteq Then
            starteq(index).ShowPressedImage = True
        Else
            starteq(select_starteq).ShowPressedImage = False
            starteq(index).ShowPressedImage = True
            select_starteq = index
        End If
    End Sub

    ''' <summary>
    ''' Also re-enables Disp after cTitle_Click or cFinish_Click has disabled it.
    ''' </summary>
    Public Sub ShowScreen()
        Disp.Enabled = True
        Disp.Visible = True
        Disp.BringToFront()
    End Sub

    ''' <summary>
    ''' Clears all four buttons and then presses the one matching index; an index outside 1-4 leaves
    ''' none pressed but is still stored.
    ''' </summary>
    Private Sub SelectDice(ByVal index As Integer)
        cMonster1.ShowPressedImage = False
        cMonster2.ShowPressedImage = False
        cMonster3.ShowPressedImage = False
        cMonster4.ShowPressedImage = False
        select_startdice = index
        Select Case index
            Case 1
                cMonster1.ShowPressedImage = True
            Case 2
                cMonster2.ShowPressedImage = True
            Case 3
                cMonster3.ShowPressedImage = True
            Case 4
                cMonster4.ShowPressedImage = True
        End Select
    End Sub

    ''' <summary>
    ''' Erases the 100x100 sprite area at (340,350) from the background, draws the sprite
    ''' bottom-aligned on y=450, erases the 320x50 panel at (430,420) and then writes the stats.
    ''' </summary>
    Private Sub DrawMonster(ByVal index As Integer)
        ' Only the top-left 100x100 of each sprite is copied.
        Dim b_r As New Rectangle(0, 0, 100, 100)
        Dim posy As Integer = 450 '描画起点
        Dim posx As Integer = 340 '描画起点
        Dim dbposy As Integer = 420
        Dim dbposx As Integer = 430
        Dim fname As New Font("MS UI Gothic", 16)
        Dim r As New RectangleF
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            ' Erased area runs from y=posy-100=350 down to 450.
            g.DrawImage(Globals.Images.GetImage("メイン"), posx, posy - 100, New Rectangle(posx, posy - 100, 100, 100), GraphicsUnit.Pixel)
            Select Case index
                Case 1
                    ' Bottom-aligns the sprite: with a height of 80, posy becomes 450-80=370.
                    posy = posy - Globals.Images.GetImageSize("鬼火").Height
                    g.DrawImage(Globals.Images.GetImage("鬼火"), posx, posy, b_r, GraphicsUnit.Pixel)
                    monid = 1
                    draw_startdice = 1
                Case 2
                    posy = posy - Globals.Images.GetImageSize("スライム").Height
                    g.DrawImage(Globals.Images.GetImage("スライム"), posx, posy, b_r, GraphicsUnit.Pixel)
                    monid = 21
                    draw_startdice = 2
                Case 3
                    posy = posy - Globals.Images.GetImageSize("インプ").Height
                    g.DrawImage(Globals.Images.GetImage("インプ"), posx, posy, b_r, GraphicsUnit.Pixel)
                    monid = 41
                    draw_startdice = 3
                Case 4
                    posy = posy - Globals.Images.GetImageSize("ゾンビ").Height
                    g.DrawImage(Globals.Images.GetImage("ゾンビ"), posx, posy, b_r, GraphicsUnit.Pixel)
                    monid = 61
                    draw_startdice = 4
            End Select
            g.DrawImage(Globals.Images.GetImage("メイン"), dbposx, dbposy, New Rectangle(dbposx, dbposy, 320, 50), GraphicsUnit.Pixel)
            ' Index 0 draws no sprite and leaves monid as any earlier call set it, so once a
            ' creature has been shown its stats are written again.
            If monid > 0 Then
                r.Location = New PointF(dbposx, dbposy)
                ' Each cell is 60x20; label and value pairs repeat every 80 px, with the value at
                ' label x+55, in two rows 25 px apart.
                r.Size = New Size(60, 20)
                Helpers.DrawAlignedText(g, "体力", fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 55, dbposy)
                ' Each value comes from GetCreatureStat for monid and a StatKind, converted with
                ' CStr.
                Helpers.DrawAlignedText(g, CStr(Globals.Items.GetCreatureStat(monid, CharacterStats3.StatKind.Technique)), fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 80, dbposy)
                Helpers.DrawAlignedText(g, "攻撃", fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 135, dbposy)
                Helpers.DrawAlignedText(g, CStr(Globals.Items.GetCreatureStat(monid, CharacterStats3.StatKind.Power)), fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 160, dbposy)
                Helpers.DrawAlignedText(g, "防御", fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 215, dbposy)
                Helpers.DrawAlignedText(g, CStr(Globals.Items.GetCreatureStat(monid, CharacterStats3.StatKind.Evasion)), fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 240, dbposy)
                Helpers.DrawAlignedText(g, "命中", fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 295, dbposy)
                Helpers.DrawAlignedText(g, CStr(Globals.Items.GetCreatureStat(monid, CharacterStats3.StatKind.Guard)), fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx, dbposy + 25)
                Helpers.DrawAlignedText(g, "回避", fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                ' r.Top already holds dbposy+25 from the previous line, so the second row keeps
                ' that y.
                r.Location = New PointF(dbposx + 55, r.Top)
                Helpers.DrawAlignedText(g, CStr(Globals.Items.GetCreatureStat(monid, CharacterStats3.StatKind.Wisdom)), fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 80, r.Top)
                Helpers.DrawAlignedText(g, "魔攻", fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 135, r.Top)
                Helpers.DrawAlignedText(g, CStr(Globals.Items.GetCreatureStat(monid, CharacterStats3.StatKind.Charm)), fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 160, r.Top)
                Helpers.DrawAlignedText(g, "魔防", fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
                r.Location = New PointF(dbposx + 215, r.Top)
                Helpers.DrawAlignedText(g, CStr(Globals.Items.GetCreatureStat(monid, CharacterStats3.StatKind.Luck)), fname, r, Color.Black, StringAlignment.Near, StringAlignment.Center, False)
            End If
            fname.Dispose()
            ' The bitmap was changed in place, so Refresh is needed to make the PictureBox repaint
            ' it.
            Disp.Refresh()
        End Using
    End Sub

    Private Sub cTitle_Click() Handles cTitle.LeftClicked
        ' Disabling first blocks input while listeners of TitleRequested switch screens.
        Disp.Enabled = False
        RaiseEvent TitleRequested()
    End Sub

    Private Sub cFinish_Click() Handles cFinish.LeftClicked
        ' Used both in the error text and as the set passed to NoSuffixMatch, where a False result
        ' is treated as a forbidden character being present. The KeyPress handlers block the same
        ' six characters when typed, and this check covers text that arrives another way, such as
        ' pasting.
        Dim errstr As String = "/:;.,\"
        ' The first failing check shows a dialog and stops: player name empty, longer than 8
        ' (TextLength counts UTF-16 chars) or forbidden characters, then the same for the monster
        ' name, then no monster chosen.
        If cName.Text = "" Then
            '空文字列チェック
            ConfirmDialog.ShowMessage(Disp, "", False)
        ElseIf cName.TextLength > 8 Then
            '文字列文字数チェック
            ConfirmDialog.ShowMessage(Disp, "", False)
        ElseIf Helpers.NoSuffixMatch(cName.Text, errstr) = False Then
            '文字種別チェック
            ConfirmDialog.ShowMessage(Disp, "プレイヤー名に禁止文字が含まれています" & vbCrLf & "禁止文字(" & errstr & ")", False)
        ElseIf cMonName.Text = "" Then
            '空文字列チェック
            ConfirmDialog.ShowMessage(Disp, "", False)
        ElseIf cMonName.TextLength > 8 Then
            '文字列文字数チェック
            ConfirmDialog.ShowMessage(Disp, "", False)
        ElseIf Helpers.NoSuffixMatch(cMonName.Text, errstr) = False Then
            '文字種別チェック
            ConfirmDialog.ShowMessage(Disp, "モンスター名に禁止文字が含まれています" & vbCrLf & "禁止文字(" & errstr & ")", False)
        ElseIf select_startdice = 0 Then
            ' select_startdice is still 0, so no monster button has been pressed.
            ConfirmDialog.ShowMessage(Disp, "", False)
        Else
            ' Disabling first keeps a second click from running the initialisation again. The
            ' order is Trophies with the name, Monsters with draw_startdice, Items with monid and
            ' the monster name, then the bonus, then GameStarted.
            Disp.Enabled = False
            Globals.Trophies.StartNewGame(cName.Text)               'データ登録
            Globals.Monsters.StartNewGame(draw_startdice)
            Globals.Items.ResetAndCreate(monid, cMonName.Text)   'モンスター名設定
            ' Always 0-4 here, because cStarteq_MD only stores button indices.
            Select Case select_starteq
                Case 0
                    '金1000
                    Globals.Trophies.SetMoney(1000)
                Case 1
                    '塔+1フロア
                    Globals.Trophies.CreateFacilities()
                Case 2
                    'イエローチケット2枚
                    Globals.Trophies.SetTicket(GameSession.TicketColor.Yellow, 2)
                Case 3
                    Globals.Monsters.ApplyCompanionGain(1, 5)
                    ' Worked case: with draw_startdice 2 the second call uses id 201, while the
                    ' first call always uses id 1.
                    Globals.Monsters.ApplyCompanionGain(1 + draw_startdice * 100, 5)
                Case 4
                    '素材詰め合わせ
                    For ix As Integer = 0 To 4
                        ' Casts each value 0 to 4 to GameDataStore.Element and adds 25 to each.
                        Globals.Monsters.AddGauge(CType(ix, GameDataStore.Element), 25)
                    Next ix
            End Select
            RaiseEvent GameStarted()
        End If
    End Sub

    ''' <summary>
    ''' Discards the six characters listed in errstr while typing.
    ''' </summary>
    Private Sub cName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cName.KeyPress
        Select Case e.KeyChar
            Case "/"c, ":"c, ";"c, "."c, "\"c, ","c
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' The Pressed handlers pass fixed indices matching the order of the buttons.
    ''' </summary>
    Private Sub cMonster1_Click() Handles cMonster1.Pressed
        SelectDice(1)
    End Sub

    Private Sub cMonster2_Click() Handles cMonster2.Pressed
        SelectDice(2)
    End Sub

    Private Sub cMonster3_Click() Handles cMonster3.Pressed
        SelectDice(3)
    End Sub

    Private Sub cMonster4_Click() Handles cMonster4.Pressed
        SelectDice(4)
    End Sub

    ''' <summary>
    ''' MessageRaised previews this button's monster, and the Released handlers below redraw the
    ''' chosen one.
    ''' </summary>
    Private Sub cMonster4_MouseEnter() Handles cMonster4.MessageRaised
        DrawMonster(4)
    End Sub

    Private Sub cMonster4_MouseLeave() Handles cMonster4.Released
        ' With no monster chosen (0), this only erases the sprite area.
        DrawMonster(select_startdice)
    End Sub

    Private Sub cMonster3_MouseEnter() Handles cMonster3.MessageRaised
        DrawMonster(3)
    End Sub

    Private Sub cMonster3_MouseLeave() Handles cMonster3.Released
        DrawMonster(select_startdice)
    End Sub

    Private Sub cMonster2_MouseEnter() Handles cMonster2.MessageRaised
        DrawMonster(2)
    End Sub

    Private Sub cMonster2_MouseLeave() Handles cMonster2.Released
        DrawMonster(select_startdice)
    End Sub

    Private Sub cMonster1_MouseEnter() Handles cMonster1.MessageRaised
        DrawMonster(1)
    End Sub

    Private Sub cMonster1_MouseLeave() Handles cMonster1.Released
        DrawMonster(select_startdice)
    End Sub

    Private Sub cMonName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cMonName.KeyPress
        Select Case e.KeyChar
            Case "/"c, ":"c, ";"c, "."c, "\"c, ","c
                e.Handled = True
        End Select
    End Sub

    Private Sub cName_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles cName.MouseEnter
        ' Focusing on hover lets the player type without clicking the box first.
        cName.Focus()

    End Sub

    Private Sub cMonName_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles cMonName.MouseEnter
        cMonName.Focus()

    End Sub

    ''' <summary>
    ''' Neither delegate takes arguments, so listeners must read the new game's data from Globals.
    ''' </summary>
    Public Delegate Sub TitleHandler()
    Public Delegate Sub GameStartHandler()

End Class
