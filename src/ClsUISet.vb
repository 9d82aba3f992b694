' Builds four modal dialogs on the shared MessageDialog base: a training setup with three
' single-choice button columns, an equipment picker, a skill list viewer and a forced skill-forget
' picker. Each constructor creates its controls, adds them to DisplayPicture, and draws text with
' DrawCaption before a refresh shows it. Button clicks and grid events only update private
' selection fields and the OK button state. The stored values reach game data through
' Globals.Items in the Confirmed handlers, so nothing is written until the user confirms;
' SkillForgetDialog instead hands its choice back through GetSelectedSkillId.
Partial Public Class TrainingDialog
    Inherits MessageDialog

    '訓練設定
    Private mlblTerm(9) As GraphicalButton
    Private mlblKind(8) As GraphicalButton
    Private mlblRest(4) As GraphicalButton
    ''' <summary>
    ''' Index of the pressed term button, 0 to 9; Event_OK converts it into a week count rather than
    ''' storing it as is.
    ''' </summary>
    Private mTermCount As Integer   '選択した期間
    Private mKindNo As Integer      '選択した内容
    ''' <summary>
    ''' The TermID passed in: the first argument of SetSlotAssignment and the key for the schedule
    ''' and monster info lookups.
    ''' </summary>
    Private mTermNo As Integer      '期間
    Private mMonster As Integer     'モンスターID
    ''' <summary>
    ''' Index of the pressed rest button, 0 to 4, passed to SetSlotAssignment unchanged.
    ''' </summary>
    Private mRestCount As Integer   '休息
    ''' <summary>
    ''' Lays out three toggle columns at x 50, 170 and 330, each with one button pressed by default
    ''' (term 9, kind 0, rest 3), then draws the tournament schedule and monster stats on the right.
    ''' </summary>
    Public Sub New(ByVal pos As Point, ByVal sz As Size, ByVal MonsterID As Integer, ByVal TermID As Integer, Optional ByVal str As String = "閉じる")

        MyBase.New(pos, sz, str)

        ' Every control is created and added between LockLayout and UnlockLayout.
        LockLayout()

        OkButtonEnabled = True

        mMonster = MonsterID
        mTermNo = TermID

        DrawCaption("訓練期間", 50, 50, 100, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        '訓練期間
        Dim strTerm() As String = {"4週間", "5週間", "6週間", "7週間", "8週間", "9週間", "10週間", "11週間", "12週間", "指定しない"}
        ' The last constructor argument is the button's index; the click handlers read the
        ' button's Tag as its array position, so the two must agree. Rows step 35 pixels: index 9
        ' sits at y = 80 + 9 * 35 = 395.
        For Index = 0 To strTerm.Length - 1
            mlblTerm(Index) = New GraphicalButton(New Point(50, 80 + Index * 35), New Size(100, 25), GraphicalButton.ButtonMode.Toggle, Index)
            With mlblTerm(Index)
                .FontSize = 14
                .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), strTerm(Index), False, True)
                .Visible = True
                .Enabled = True
                ' All ten buttons share one handler, which keeps exactly one of them pressed.
                AddHandler mlblTerm(Index).Changed, AddressOf Event_SelectTermClick
            End With
            DisplayPicture.Controls.Add(mlblTerm(Index))
        Next
        ' The default is the last option, so if the user never clicks a term, Event_OK writes 99.
        mlblTerm(9).ShowPressedImage = True
        mTermCount = 9

        '訓練内容
        Dim strKind() As String = {"通常訓練", "体力限界突破", "攻撃限界突破", "命中限界突破", "防御限界突破", "回避限界突破", "魔攻限界突破", "魔防限界突破", "敏捷限界突破"}
        DrawCaption("訓練内容", 170, 50, 100, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        For Index = 0 To strKind.Length - 1
            mlblKind(Index) = New GraphicalButton(New Point(170, 80 + Index * 35), New Size(120, 25), GraphicalButton.ButtonMode.Toggle, Index)
            With mlblKind(Index)
                .FontSize = 14
                .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), strKind(Index), False, True)
                .Visible = True
                .Enabled = True
                AddHandler mlblKind(Index).Changed, AddressOf Event_SelectKindClick
            End With
            DisplayPicture.Controls.Add(mlblKind(Index))
        Next
        ' The default kind is index 0, the first entry in strKind.
        mlblKind(0).ShowPressedImage = True
        mKindNo = 0

        '休息設定
        Dim strRest() As String = {"休みなし", "80％", "60％", "40％", "20％"}
        DrawCaption("休息設定", 330, 50, 100, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        For Index = 0 To strRest.Length - 1
            mlblRest(Index) = New GraphicalButton(New Point(330, 80 + Index * 35), New Size(120, 25), GraphicalButton.ButtonMode.Toggle, Index)
            With mlblRest(Index)
                .FontSize = 14
                .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), strRest(Index), False, True)
                .Visible = True
                .Enabled = True
                AddHandler mlblRest(Index).Changed, AddressOf Event_SelectRestClick
            End With
            DisplayPicture.Controls.Add(mlblRest(Index))
        Next
        ' The default rest choice is index 3, the 40% button.
        mlblRest(3).ShowPressedImage = True
        mRestCount = 3

        '大会
        DrawCaption("大会スケジュール", 450, 300, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        DrawCaption(Globals.Trophies.BuildTournamentSchedule(mTermNo, False), 450, 320, 350, 400, Color.White, StringAlignment.Near, StringAlignment.Near, True)

        'モンスター情報
        Dim strStatus() As String = {"体力", "攻撃", "防御", "命中", "回避", "魔攻", "魔防", "敏捷"}
        DrawCaption("モンスター情報", 450, 50, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        DrawCaption("成長 " + Globals.Items.GetPetInfo(TermID, 2), 450, 70, 200, 20, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        ' Stat rows 1 to 8 pair with strStatus(intIndex - 1) and stack 20 pixels apart below the
        ' growth line at y 70: row 1 is drawn at y 90 and row 8 at y 230.
        For intIndex = 1 To 8
            DrawCaption(strStatus(intIndex - 1) + " " + Globals.Items.GetStatDisplay(TermID, intIndex), 450, 70 + intIndex * 20, 250, 20, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        Next


        ' Layout is released only after all controls have been added, and the refresh then shows
        ' the captions drawn above.
        UnlockLayout()
        DisplayPicture.Refresh()
    End Sub


    ''' <summary>
    ''' Makes the term column act like radio buttons. Clicking the already pressed button keeps it
    ''' pressed. Otherwise the old button is released and the clicked one pressed. Example: with 9
    ''' pressed, clicking index 2 clears button 9, presses button 2 and stores 2.
    ''' </summary>
    Private Sub Event_SelectTermClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim pic As PictureBox = CType(sender, PictureBox)
        Dim i As Integer = CType(pic.Tag, Integer)
        ' Setting the image again on a repeat click means the column is never left with no button
        ' shown as pressed.
        If i = mTermCount Then
            mlblTerm(i).ShowPressedImage = True
            Exit Sub
        End If
        mlblTerm(mTermCount).ShowPressedImage = False
        mlblTerm(i).ShowPressedImage = True

        mTermCount = i

    End Sub
    ''' <summary>
    ''' Applies the same single-choice rule to the kind column; mKindNo ends up as the clicked
    ''' index.
    ''' </summary>
    Private Sub Event_SelectKindClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim pic As PictureBox = CType(sender, PictureBox)
        Dim i As Integer = CType(pic.Tag, Integer)
        If i = mKindNo Then
            mlblKind(i).ShowPressedImage = True
            Exit Sub
        End If
        mlblKind(mKindNo).ShowPressedImage = False
        mlblKind(i).ShowPressedImage = True

        mKindNo = i

    End Sub
    ''' <summary>
    ''' Applies the same single-choice rule to the rest column; mRestCount ends up as the clicked
    ''' index.
    ''' </summary>
    Private Sub Event_SelectRestClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim pic As PictureBox = CType(sender, PictureBox)
        Dim i As Integer = CType(pic.Tag, Integer)
        If i = mRestCount Then
            mlblRest(i).ShowPressedImage = True
            Exit Sub
        End If
        mlblRest(mRestCount).ShowPressedImage = False
        mlblRest(i).ShowPressedImage = True

        mRestCount = i

    End Sub

    ''' <summary>
    ''' Runs on confirm and is the only place the selections are stored. Term indexes 0 to 8 map to
    ''' 4 to 12 weeks (index 3 gives 7), and index 9 maps to 99. Kind and rest are passed as plain
    ''' indexes.
    ''' </summary>
    Private Sub Event_OK() Handles MyBase.Confirmed
        Dim TermNo As Integer
        If mTermCount < 9 Then
            TermNo = mTermCount + 4
        Else
            TermNo = 99
        End If

        ' Arguments in order: the term ID, a fixed stage value, the monster, the weeks, the kind
        ' index and the rest index.
        Globals.Items.SetSlotAssignment(mTermNo, CharacterStats.Phase2.Stage4, mMonster, TermNo, mKindNo, mRestCount)
    End Sub
End Class

''' <summary>
''' Lets the user check one row from the grid of rows passed in col, previews each row's effect text
''' on hover, and writes the checked row's ID on confirm.
''' </summary>
Public Class ItemEquipDialog
    Inherits MessageDialog
    Private WithEvents cList As GridControl
    ''' <summary>
    ''' ID from the checked row's ID column. A value of 0 means nothing is chosen, and both the
    ''' leave handler and the OK state depend on that.
    ''' </summary>
    Private mOrderID As Integer
    Private mMonsterNo As Integer
    Private mProduceID As CharacterStats2.AptitudeKind
    Public Sub New(ByVal pos As Point, ByVal sz As Size, ByVal MonsterNo As Integer, ByVal ProduceID As CharacterStats2.AptitudeKind, ByRef col As ArrayList, Optional ByVal str As String = "閉じる")
        MyBase.New(pos, sz, str)
        'initialize
        OkButtonEnabled = False
        mMonsterNo = MonsterNo
        mProduceID = ProduceID

        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        cList.ReadOnly = False
        cList.VisibleRows = 21
        cList.SetScrollImage(Globals.Images.GetImage("スクロール"))
        ' Column headers come from the named header set; the rows are those in col.
        cList.LoadData(Globals.Table.GetHeadersNamed("アイテム装備"), col)
        cList.Enabled = True
        cList.Visible = True

        DisplayPicture.Controls.Add(cList)
    End Sub

    ''' <summary>
    ''' Always draws into the same 150 x 200 box at (650, 50) that the leave handler clears or
    ''' redraws.
    ''' </summary>
    Private Sub Event_Draw(ByVal mSelectID As Integer)
        DrawCaption(Globals.Monsters.GetEquipmentEffectText(mSelectID), 650, 50, 150, 200, Color.White, StringAlignment.Near, StringAlignment.Near, True)
    End Sub

    ''' <summary>
    ''' Hovering previews the hovered row's effect text without changing mOrderID.
    ''' </summary>
    Private Sub Event_cListItemHover(ByVal Index As Integer, ByVal SubIndex As Integer) Handles cList.MouseRowChanged

        Event_Draw(CType(cList.GetCellText(Index, "ID"), Integer))

        DisplayPicture.Refresh()


    End Sub
    ''' <summary>
    ''' When the pointer leaves the grid, the preview is replaced by the chosen item's text. With
    ''' nothing chosen, the box is restored from the background.
    ''' </summary>
    Private Sub Event_cListItemLeave() Handles cList.MouseLeft
        If mOrderID > 0 Then
            Event_Draw(mOrderID)
        Else
            CopyBackground(650, 50, 150, 200)
        End If

        DisplayPicture.Refresh()

    End Sub

    ''' <summary>
    ''' Checking a row records its ID and enables OK. Unchecking resets the ID to 0 and disables OK,
    ''' so OK is on only while a row is checked.
    ''' </summary>
    Private Sub Event_cListItemDoubleClick(ByVal Index As Integer, ByVal SubIndex As Integer) Handles cList.SelectRow

        '選択中項目がない場合は計算を無効にする
        If cList.IsRowChecked(Index) = True Then
            mOrderID = CType(cList.GetCellText(Index, "ID"), Integer)
            Event_Draw(mOrderID)
            DisplayPicture.Refresh()
            OkButtonEnabled = True
        Else
            mOrderID = 0
            OkButtonEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' Writes the choice for this monster and produce slot. mOrderID is nonzero whenever OK has
    ''' been left enabled.
    ''' </summary>
    Private Sub Event_OK() Handles MyBase.Confirmed
        Globals.Items.SetPetNumeric(mMonsterNo, mProduceID, mOrderID)
    End Sub
End Class
'-----------------------------------
Partial Public Class SkillListDialog
    Inherits MessageDialog
    Private WithEvents cList As GridControl
    Private mOrderID As Integer
    Private mMonsterNo As Integer
    ''' <summary>
    ''' Shows this monster's entry rows with OK enabled from the start. No Confirmed handler here
    ''' stores anything.
    ''' </summary>
    Public Sub New(ByVal pos As Point, ByVal sz As Size, ByVal MonsterNo As Integer, Optional ByVal str As String = "閉じる")
        MyBase.New(pos, sz, str)
        'initialize

        mMonsterNo = MonsterNo
        OkButtonEnabled = True

        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        cList.ReadOnly = False
        cList.VisibleRows = 21
        cList.SetScrollImage(Globals.Images.GetImage("スクロール"))
        cList.LoadData(Globals.Table.GetHeadersNamed("技表示"), Globals.Items.BuildEntryRows(MonsterNo))
        cList.Enabled = True
        cList.Visible = True

        DisplayPicture.Controls.Add(cList)
    End Sub

    ''' <summary>
    ''' Reads the hovered row's ID column and draws a heading and that skill's description in the
    ''' area starting at (50, 300).
    ''' </summary>
    Private Sub Event_cListItemHover(ByVal Index As Integer, ByVal SubIndex As Integer) Handles cList.MouseRowChanged
        Dim WazaID As Integer = CType(cList.GetCellText(Index, "ID"), Integer)
        DrawCaption("技の効果", 50, 300, 250, 20, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        DrawCaption(Globals.Items.GetSkillDescription(WazaID), 50, 320, 250, 150, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        DisplayPicture.Refresh()
    End Sub

End Class
'############################################
'技選択
Public Class SkillForgetDialog
    Inherits MessageDialog
    Private WithEvents cList As GridControl
    Private mMonsterNo As Integer
    Private mSelectIndex As Integer
    ''' <summary>
    ''' Returns the ID column value of the last checked row, not a grid index. It stays 0 if no row
    ''' was ever checked.
    ''' </summary>
    Public Function GetSelectedSkillId() As Integer
        Return mSelectIndex
    End Function
    ''' <summary>
    ''' Forces a choice: OK and Close both start disabled, and only checking a row turns OK on. str1
    ''' is passed to BuildEntryRows together with the monster number.
    ''' </summary>
    Public Sub New(ByVal pos As Point, ByVal sz As Size, ByVal MonsterNo As Integer, ByVal str1 As String, Optional ByVal str As String = "閉じる")
        MyBase.New(pos, sz, str)

        'initialize
        OkButtonEnabled = False
        CloseButtonEnabled = False

        mMonsterNo = MonsterNo

        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        cList.ReadOnly = False
        cList.VisibleRows = 21
        cList.SetScrollImage(Globals.Images.GetImage("スクロール"))
        cList.LoadData(Globals.Table.GetHeadersNamed("技選択"), Globals.Items.BuildEntryRows(MonsterNo, str1))
        cList.Enabled = True
        cList.Visible = True

        DisplayPicture.Controls.Add(cList)


        DrawCaption("覚えている技が６つを超えました" & vbNewLine & "忘れる技を選択してください", 50, 500, 600, 40, Color.White, StringAlignment.Near, StringAlignment.Center, True)
    End Sub

    '各選択項目にマウスが乗った時のイベント
    Private Sub Event_cListItemHover(ByVal Index As Integer, ByVal SubIndex As Integer) Handles cList.MouseRowChanged
        Dim WazaID As Integer = CType(cList.GetCellText(Index, "ID"), Integer)
        DrawCaption("技の効果", 50, 300, 250, 20, Color.White, StringAlignment.Near, StringAlignment.Near, True)


        DrawCaption(Globals.Items.GetSkillDescription(WazaID), 50, 320, 250, 150, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        DisplayPicture.Refresh()

    End Sub
    Private Sub Event_cListItemLeave() Handles cList.MouseLeft

        ' Covers the heading at y=300 and the effect text drawn below it.
        CopyBackground(50, 300, 250, 170)
        DisplayPicture.Refresh()

    End Sub

    '各選択項目をクリックした時のイベント
    Private Sub Event_cListItemDoubleClick(ByVal Index As Integer, ByVal SubIndex As Integer) Handles cList.SelectRow

        '選択中項目がない場合は計算を無効にする
        If cList.IsRowChecked(Index) = True Then
            mSelectIndex = CType(cList.GetCellText(Index, "ID"), Integer)
            OkButtonEnabled = True
        Else
            OkButtonEnabled = False
        End If

    End Sub
End Class
