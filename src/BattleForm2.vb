' Runs a one-on-one battle screen between the player's Formation and an enemy Formation, drawn
' onto the bitmap held by Display. The constructor sets up the reveal flags, both unit pictures
' and the first frame. Mouse moves store the hovered action row in _last_ai, and a click runs one
' full turn from that row. A turn orders the two sides, calls ExecuteAction for each, applies burn
' and terrain effects, then closes the form with a result or ticks conditions. _spell_but holds
' the element counters plus the current terrain in slot 0, and each redraw reads it for the
' background overlay.
Partial Public Class BattleForm2

    ''' <summary>
    ''' True only after a click turn ended with the enemy Formation out of active units; the flag is
    ''' set just before the form closes and is never cleared here.
    ''' </summary>
    Public Function IsPlayerWon() As Boolean
        Return _win_flag
    End Function
    ''' <summary>
    ''' Builds the tail of an effect message; the caller prefixes the coloured unit label. Stat
    ''' kinds 10 to 16 first get a stat word, and the second Select wraps it by vari: 1 and 2 raise,
    ''' -1 and -2 lower. For example, Condition12 with vari -2 gives
    ''' "は&lt;color=#ff69b4&gt;防御&lt;/color&gt;が大きく下がった". Any other vari leaves the bare stat word,
    ''' so Condition10 with vari 3 returns just "攻撃". Condition17 and ailment kinds 3 to 9 get fixed
    ''' text regardless of vari, and every other kind returns "", which ExecuteAction then does not
    ''' show.
    ''' </summary>
    Private Function GetEffectMessage(ByVal eft As Formation.ConditionKind, ByVal vari As Integer) As String
        Dim mes As String
        ' This Select only picks the stat word; the text around it is added by the next Select, so
        ' both must list the same seven kinds.
        Select Case eft
            Case Formation.ConditionKind.Condition10
                mes = "攻撃"
            Case Formation.ConditionKind.Condition12
                mes = "防御"
            Case Formation.ConditionKind.Condition15
                mes = "回避"
            Case Formation.ConditionKind.Condition11
                mes = "魔攻"
            Case Formation.ConditionKind.Condition13
                mes = "魔防"
            Case Formation.ConditionKind.Condition14
                mes = "命中"
            Case Formation.ConditionKind.Condition16
                mes = "敏捷"
            Case Else
                mes = ""
        End Select

        ' Stat kinds share one branch because only the stat word differs; unlisted kinds fall
        ' through and keep mes from the first Select, which is "" for them.
        Select Case eft
            Case Formation.ConditionKind.Condition10, _
            Formation.ConditionKind.Condition11, _
            Formation.ConditionKind.Condition12, _
            Formation.ConditionKind.Condition13, _
            Formation.ConditionKind.Condition14, _
            Formation.ConditionKind.Condition15, _
            Formation.ConditionKind.Condition16
                ' Only the four values ±1 and ±2 have wording; ExecuteAction passes the effect
                ' row's amount here as vari.
                Select Case vari
                    Case 1
                        mes = "は<color=#adff2f>" & mes & "</color>が上がった"
                    Case 2
                        mes = "は<color=#adff2f>" & mes & "</color>が大きく上がった"
                    Case -1
                        mes = "は<color=#ff69b4>" & mes & "</color>が下がった"
                    Case -2
                        mes = "は<color=#ff69b4>" & mes & "</color>が大きく下がった"
                End Select
            Case Formation.ConditionKind.Condition17

                mes = "は気合が入った"
            Case Formation.ConditionKind.Condition6
                mes = "はやけどした"
            Case Formation.ConditionKind.Condition8
                mes = "は氷になった"
            Case Formation.ConditionKind.Condition9
                mes = "は毒になった"
            Case Formation.ConditionKind.Condition7
                mes = "は麻痺した"
            Case Formation.ConditionKind.Condition3
                mes = "は見えなくなった"
            Case Formation.ConditionKind.Condition4
                mes = "は混乱した"
            Case Formation.ConditionKind.Condition5
                mes = "は眠ってしまった"
        End Select
        Return mes
    End Function
    Private Sub ShowMessage(ByVal txt As String)
        ' Empty text is dropped, so GetEffectMessage results for kinds without wording never reach
        ' the report control.
        If txt = "" Then Exit Sub

        _action_cursor.SetText(txt)
        ' The 100 ms pause runs on the UI thread after each line, so a burst of messages scrolls
        ' at a readable pace instead of all at once.
        System.Threading.Thread.Sleep(100)
    End Sub


    ''' <summary>
    ''' Plays a frame-by-frame effect over one side of the arena. The skill's Second axis names an
    ''' animation record, and that record's unit stats are reused as sheet layout: Attack is the
    ''' frame count, Defense the frame width, Hit the frame height, and Evade picks a horizontal
    ''' strip (0) or a vertical one. ExecuteAction passes attacker.IsEnemy as isProvoke.
    ''' </summary>
    Private Sub PlayAttackAnimation(ByVal actIndex As Integer, ByVal isProvoke As Boolean)
        '先制攻撃:True
        'ユーザー攻撃:False

        '戦闘アニメーション
        Dim usedTech As Integer
        Dim picFileName As String
        Dim imgKazuYoko As Integer     '分割数
        Dim pic_usui As Integer         'ブレンド

        Dim image_width As Integer
        Dim image_height As Integer

        Dim pic_leftupX As Integer = 0
        Dim pic_leftupY As Integer = 0

        Dim isEnemyAttack As Boolean                 '行動内容による視点

        ' usedTech is a record id, not a skill id; the name, sheet size and frame count below all
        ' come from that record.
        usedTech = Globals.Storage.GetSkillStat(actIndex, Point3.Axis.Second)
        picFileName = Globals.Storage.GetUnitName(usedTech)
        imgKazuYoko = Globals.Storage.GetUnitStat(usedTech, UnitRecord.StatField.Attack)
        image_width = Globals.Storage.GetUnitStat(usedTech, UnitRecord.StatField.Defense)
        image_height = Globals.Storage.GetUnitStat(usedTech, UnitRecord.StatField.Hit)
        pic_usui = Globals.Storage.GetUnitStat(usedTech, UnitRecord.StatField.Evade)

        isEnemyAttack = True

        ' The skill's Third axis picks the side: for an enemy attacker (isProvoke True) a value of
        ' 1 plays the effect over the player, and for the player a value of 0 does. Any other
        ' combination plays over the enemy.
        If (isProvoke AndAlso Globals.Storage.GetSkillStat(actIndex, Point3.Axis.Third) = 1) OrElse _
        (isProvoke = False AndAlso Globals.Storage.GetSkillStat(actIndex, Point3.Axis.Third) = 0) Then
            ' Centres the frame on the player picture, whose right edge sits at x 440 (see
            ' DrawPlayerUnit). For example, a 200-wide picture and a 100-wide frame give 440 - 100
            ' - 50 = 290. The bottom edge is kept at y 570.
            pic_leftupX = 440 - _pic_USER.Width \ 2 - image_width \ 2
            pic_leftupY = 570 - image_height
        Else
            ' Centres on the enemy picture, whose left edge sits at x 606; with the same sizes,
            ' 606 + 100 - 50 = 656.
            pic_leftupX = 606 + _pic_ENEMY.Width \ 2 - image_width \ 2
            pic_leftupY = 570 - image_height
            isEnemyAttack = False
        End If

        ' Drawing goes straight into Display.Image, the same bitmap the rest of the form paints,
        ' so each frame is visible after Refresh without a separate buffer.
        Using g2 As Graphics = Graphics.FromImage(Display.Image)

            ' Each frame first restores the arena patch under the effect. It then adds the terrain
            ' overlay and the unit standing there, and only then draws the next slice. Without the
            ' restore, frames would stack on top of one another.
            For i As Integer = 0 To imgKazuYoko - 1
                g2.DrawImage(Globals.Images.GetImage("闘技場"), _
                             pic_leftupX, _
                             pic_leftupY, _
                             New Rectangle(pic_leftupX, _
                                           pic_leftupY, _
                                           image_width, _
                                           image_height), _
                                           GraphicsUnit.Pixel)
                '(5)行動する各キャラクター対応グラフィックス

                If _spell_but(0).ReadValue() > 0 Then
                    '魔法詠唱の場合
                    g2.DrawImage(Globals.Images.GetImage("闘技場" & Globals.Monsters.GetElementName(CInt(_spell_but(0).ReadValue()))), _
                                 pic_leftupX, _
                                 pic_leftupY, _
                                 New Rectangle(pic_leftupX, _
                                               pic_leftupY, _
                                               image_width, _
                                               image_height), _
                                               GraphicsUnit.Pixel)
                End If

                ' isEnemyAttack stays True when the effect is over the player, so the player
                ' picture is redrawn beneath it; otherwise the enemy picture is.
                If isEnemyAttack Then
                    DrawPlayerUnit(g2)
                Else
                    DrawEnemyUnit(g2)
                End If
                ' Slice i is taken at x = width × i on a horizontal strip or y = height × i on a
                ' vertical one. For example, frame 3 of a 64-wide strip starts at x 192.
                If pic_usui = 0 Then
                    g2.DrawImage(Globals.Images.GetImage(picFileName), _
                                 pic_leftupX, _
                                 pic_leftupY, _
                                 New Rectangle(image_width * i, _
                                               0, _
                                               image_width, _
                                               image_height), _
                                               GraphicsUnit.Pixel)
                Else
                    g2.DrawImage(Globals.Images.GetImage(picFileName), _
                                 pic_leftupX, _
                                 pic_leftupY, _
                                 New Rectangle(0, _
                                               image_height * i, _
                                               image_width, _
                                               image_height), _
                                               GraphicsUnit.Pixel)
                End If

                ' Refresh forces the repaint inside this loop; with the 30 ms sleep, a 10-frame
                ' effect lasts about 0.3 s and blocks input for that time.
                Me.Display.Refresh()
                System.Threading.Thread.Sleep(30)
            Next i
            ' Clears the last frame from the arena patch; RedrawAll then repaints the units,
            ' panels and terrain over the whole screen.
            g2.DrawImage(Globals.Images.GetImage("闘技場"), _
                                 pic_leftupX, _
                                 pic_leftupY, _
                                 New Rectangle(pic_leftupX, _
                                               pic_leftupY, _
                                               image_width, _
                                               image_height), _
                                               GraphicsUnit.Pixel)

        End Using
        RedrawAll()
    End Sub
    ''' <summary>
    ''' Carries out one action of attacker on defender. actionId is a skill id, as SelectTarget
    ''' returns it, not a slot. One use of the skill is spent (Deploy) and the counter of its
    ''' element 1 to 4 in _spell_but goes up by one, which is what builds up a terrain. The hit is
    ''' rolled against ComputeHit, the 命中 figure of the action row. A hit deals the skill's power
    ''' (GetUnitAttack) times attack over defence, or magic attack over magic defence for a skill
    ''' of body part 0 (魔法), once per hit of a multi-hit skill (Value4), and wakes a sleeping
    ''' defender. For example, power 20, attack 60 and defence 40 give 30, give or take 10%. Then
    ''' each effect row of the skill applies with its chance (0 = always, else a percent): side 0
    ''' goes to the defender and only on a hit, any other side to the attacker. Ailments 3 to 9
    ''' fail against equipment resistance or when already held, held kinds 23 and 24 are renewed,
    ''' and kinds 19 to 22 take 2 uses from one of the target's skills of that body part.
    ''' </summary>
    Private Sub ExecuteAction(ByVal attacker As Formation, ByVal actionId As Integer, ByVal defender As Formation)
        ' The skill id must belong to one of the attacker's slots; if it does not, the action is
        ' dropped before any use is spent or message shown.
        Dim slot As Integer = attacker.FindUnitIndex(actionId)
        If slot < 0 Then Exit Sub

        '使用回数を消費する
        attacker.Deploy(actionId)
        ' The message, sound and animation come before any roll, so they play even when the action
        ' then misses.
        ShowMessage(_color & attacker.Label & "</color>の" & Globals.Items.GetSkillNote(actionId))
        Globals.Sounds.Play(Globals.Storage.GetUnitSummary(Globals.Storage.GetSkillStat(actionId, Point3.Axis.Second)))
        PlayAttackAnimation(actionId, attacker.IsEnemy)

        '技の属性の詠唱カウンタ（地形効果）
        Dim element As Integer = Globals.Items.GetSkillValue(actionId, EnergyRecord.EnergySlot.Value1)
        ' Element values outside 1 to 4 add to no counter, so such skills never help build a
        ' terrain; the terrain itself is settled at the end of the turn in Display_MouseClick.
        If element >= 1 AndAlso element <= 4 Then _spell_but(element).Advance(1)

        '命中判定
        Dim isHit As Boolean = Helpers.NextRandom(1, 100) <= attacker.ComputeHit(slot, defender.ComputeStat(CharacterStats2.StatKind.Evasion))
        If Not isHit Then
            ShowMessage(_color & defender.Label & "</color>は攻撃をかわした")
        ElseIf attacker.GetUnitAttack(slot) > 0 Then
            '物理は攻撃と防御、魔法は魔攻と魔防
            Dim attackKind As CharacterStats2.StatKind = CharacterStats2.StatKind.Attack
            Dim defenseKind As CharacterStats2.StatKind = CharacterStats2.StatKind.Defense
            ' Value5 of 0 marks a magic skill, the same test DrawPlayerAction uses to choose the
            ' 魔法 or 物理 icon.
            If Globals.Items.GetSkillValue(actionId, EnergyRecord.EnergySlot.Value5) = 0 Then
                attackKind = CharacterStats2.StatKind.MagicAttack
                defenseKind = CharacterStats2.StatKind.MagicDefense
            End If
            ' Math.Max makes a Value4 of 0 or less still count as a single hit.
            Dim hits As Integer = Math.Max(1, Globals.Items.GetSkillValue(actionId, EnergyRecord.EnergySlot.Value4))
            For i As Integer = 1 To hits
                ' Later hits of a multi-hit skill stop once the defender's HP reaches 0, so no
                ' damage lines appear for a beaten unit.
                If defender.ComputeStat(CharacterStats2.StatKind.Hp) <= 0 Then Exit For
                ' Math.Max(1, …) keeps a zero defence from dividing by zero, and Fix truncates
                ' toward zero before CInt. For example, power 15, magic attack 50, magic defence 0
                ' and a roll of 110 give 15 × 50 / 1 × 1.1 = 825.
                Dim damage As Integer = CInt(Fix(attacker.GetUnitAttack(slot) * attacker.ComputeStat(attackKind) / Math.Max(1, defender.ComputeStat(defenseKind)) * Helpers.NextRandom(90, 110) / 100))
                '技固有のダメージ（GetSkillDescriptionの説明どおり）
                Select Case actionId
                    Case 125
                        damage = 20
                    Case 183
                        damage = 50
                    Case 20
                        damage = Math.Abs(attacker.ComputeStat(CharacterStats2.StatKind.Hp) - defender.ComputeStat(CharacterStats2.StatKind.Hp))
                    Case 75
                        damage = attacker.ComputeStat(CharacterStats2.StatKind.Hp) \ 10
                    Case 93
                        If defender.GetPercent() <= 50 Then damage = CInt(Fix(damage * 1.5))
                End Select
                ' The floor of 1 also covers id 20 when both sides have equal HP, so every landed
                ' hit deals at least 1.
                If damage < 1 Then damage = 1
                ' The damage figure is handed to SetCurrentGauge, the same call the burn step uses
                ' for its damage.
                defender.SetCurrentGauge(damage)
                ShowMessage(_color & defender.Label & "</color>に<color=#ff0000>" & damage & "</color>ダメージ")
            Next
            '攻撃を受けると目を覚ます
            If defender.HasCondition(Formation.ConditionKind.Condition5) Then
                defender.RemoveCondition(Formation.ConditionKind.Condition5)
                ShowMessage(_color & defender.Label & "</color>は目を覚ました")
            End If
        End If

        '付与効果
        Dim chance, side, amount As Integer
        Dim kind As Formation.ConditionKind
        ' Effect rows are numbered from 1. A row that TryGetEffect cannot read is skipped without
        ' stopping the others.
        For i As Integer = 1 To Globals.Items.CountEffects(actionId)
            If Not Globals.Items.TryGetEffect(actionId, i, chance, side, kind, amount) Then Continue For
            ' Rows aimed at the defender need the hit; rows for the attacker apply even on a miss.
            If side = 0 AndAlso Not isHit Then Continue For
            ' A chance of 45 passes on rolls 1 to 45; a chance of 0 skips the roll, so the row
            ' always applies.
            If chance > 0 AndAlso Helpers.NextRandom(1, 100) > chance Then Continue For
            '0は相手、それ以外は自分
            Dim target As Formation = If(side = 0, defender, attacker)
            Select Case kind
                ' This range relies on the enum order of Condition19 to Condition22. Such rows
                ' never store a condition on the target: Continue For skips ApplyConditionValue
                ' and the effect message.
                Case Formation.ConditionKind.Condition19 To Formation.ConditionKind.Condition22
                    '同じ部位の技の使用回数を減らす
                    Dim weakenedId As Integer = target.MarkLowestId(Globals.Items.GetEffectLevel(actionId))
                    ' MarkLowestId returning 0 or less means no skill was weakened, and then no
                    ' line is shown.
                    If weakenedId > 0 Then ShowMessage(_color & target.Label & "</color>の" & Globals.Items.GetSkillNote(weakenedId) & "が弱まった")
                    Continue For
                ' Here the row is dropped when CheckConditionChance returns True or the ailment is
                ' already held, so a repeated ailment neither stacks nor shows a second message.
                Case Formation.ConditionKind.Condition3 To Formation.ConditionKind.Condition9
                    '装備の耐性があるか、既にかかっていれば効かない
                    If target.CheckConditionChance(kind) OrElse target.HasCondition(kind) Then Continue For
            End Select
            ' Stat changes, Condition17 and ailments that passed reach this point, and the same
            ' amount is used as the message variation.
            target.ApplyConditionValue(kind, amount)
            Dim message As String = GetEffectMessage(kind, amount)
            If message <> "" Then ShowMessage(_color & target.Label & "</color>" & message)
        Next
    End Sub
    ''' <summary>
    ''' Draws the 80 × 43 button to the right of an action row, at x 190 and y = 20 + 60 × row.
    ''' Over_flag picks the hover image. A slot that is inactive or out of charges draws nothing, so
    ''' its area keeps whatever background is already there.
    ''' </summary>
    Private Sub DrawActionButton(ByRef g_org As Graphics, ByVal actIndex As Integer, ByVal over_flag As Boolean)
        Dim base_x As Integer
        base_x = 190

        If _win_ai.IsSlotActive(actIndex) AndAlso _win_ai.GetCharges(actIndex) > 0 Then

            Dim action_pic As String
            If over_flag Then
                action_pic = "発動over"
            Else
                action_pic = "発動base"
            End If
            ' The background patch is always copied from the arena at y 20 and pasted at the row's
            ' own y, and the terrain overlay goes on top before the button image.
            g_org.DrawImage(Globals.Images.GetImage("闘技場"), base_x, 20 + actIndex * 60, New Rectangle(base_x, 20, 80, 43), GraphicsUnit.Pixel)
            If _spell_but(0).ReadValue() > 0 Then
                g_org.DrawImage(Globals.Images.GetImage("闘技場" & Globals.Monsters.GetElementName(CInt(_spell_but(0).ReadValue()))), base_x, 20 + actIndex * 60, New Rectangle(base_x, 20, 80, 43), GraphicsUnit.Pixel)
            End If
            g_org.DrawImage(Globals.Images.GetImage(action_pic), base_x, 20 + actIndex * 60, New Rectangle(0, 0, 80, 43), GraphicsUnit.Pixel)
        End If
    End Sub
    ''' <summary>
    ''' Fills the player's action panel for slot action_kazu at x 20: element icon, magic or
    ''' physical icon, skill name, power, hit figure against the enemy's evasion, and charges left.
    ''' Inactive slots draw nothing.
    ''' </summary>
    Private Sub DrawPlayerAction(ByRef g_org As Graphics, ByVal action_kazu As Integer)
        Dim tempY As Integer
        Dim tempX As Integer
        Dim moji As String

        Dim currentFont As System.Drawing.Font

        tempY = 20 + (60 * action_kazu)
        tempX = 20
        moji = ""
        ' A new Font is made and disposed per call; RedrawAll calls this six times per repaint.
        currentFont = New System.Drawing.Font("MS UI Gothic", 12)

        If _win_ai.IsSlotActive(action_kazu) Then

            g_org.DrawImage(Globals.Images.GetImage("闘技場"), tempX, tempY, New Rectangle(tempX, tempY, 170, 43), GraphicsUnit.Pixel)
            ' The element icon is looked up by the name GetElementName gives for the skill's
            ' Value1, the same value ExecuteAction feeds into the element counters.
            g_org.DrawImage(Globals.Images.GetImage(Globals.Monsters.GetElementName(Globals.Items.GetSkillValue(_win_ai.GetUnitId(action_kazu), EnergyRecord.EnergySlot.Value1))), tempX + 1, tempY + 1, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
            If Globals.Items.GetSkillValue(_win_ai.GetUnitId(action_kazu), EnergyRecord.EnergySlot.Value5) = 0 Then
                moji = "魔法"
            Else
                moji = "物理"
            End If
            g_org.DrawImage(Globals.Images.GetImage(moji), tempX + 1, tempY + 21, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
            Helpers.DrawAlignedText(g_org, Globals.Items.GetSkillNote(_win_ai.GetUnitId(action_kazu)), currentFont, New RectangleF(tempX + 23, tempY + 1, 146, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g_org, _win_ai.GetUnitAttack(action_kazu), currentFont, New RectangleF(tempX + 35, tempY + 22, 33, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g_org, _win_ai.ComputeHit(action_kazu, _eny_ai.ComputeStat(CharacterStats2.StatKind.Evasion), True), currentFont, New RectangleF(tempX + 85, tempY + 22, 33, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g_org, _win_ai.GetCharges(action_kazu), currentFont, New RectangleF(tempX + 135, tempY + 22, 32, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
        End If
        currentFont.Dispose()
    End Sub
    ''' <summary>
    ''' Mirrors DrawPlayerAction at x 856. Full details are shown only where the constructor set the
    ''' slot's _win_eny flag to 1. A hidden but active slot shows four "?" fields instead, and an
    ''' inactive slot draws nothing.
    ''' </summary>
    Private Sub DrawEnemyAction(ByRef g_org As Graphics, ByVal action_kazu As Integer)
        Dim tempY As Integer
        Dim tempX As Integer
        Dim moji As String

        Dim currentFont As System.Drawing.Font

        tempY = 20 + (60 * action_kazu)
        tempX = 856
        moji = ""
        currentFont = New System.Drawing.Font("MS UI Gothic", 12)

        If _eny_ai.IsSlotActive(action_kazu) AndAlso _win_eny(action_kazu).ReadValue() = 1 Then

            g_org.DrawImage(Globals.Images.GetImage("闘技場"), tempX, tempY, New Rectangle(tempX, tempY, 170, 43), GraphicsUnit.Pixel)

            g_org.DrawImage(Globals.Images.GetImage(Globals.Monsters.GetElementName(Globals.Items.GetSkillValue(_eny_ai.GetUnitId(action_kazu), EnergyRecord.EnergySlot.Value1))), tempX + 1, tempY + 1, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
            If Globals.Items.GetSkillValue(_eny_ai.GetUnitId(action_kazu), EnergyRecord.EnergySlot.Value5) = 0 Then
                moji = "魔法"
            Else
                moji = "物理"
            End If
            g_org.DrawImage(Globals.Images.GetImage(moji), tempX + 1, tempY + 22, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
            Helpers.DrawAlignedText(g_org, Globals.Items.GetSkillNote(_eny_ai.GetUnitId(action_kazu)), currentFont, New RectangleF(tempX + 23, tempY + 1, 146, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g_org, _eny_ai.GetUnitAttack(action_kazu), currentFont, New RectangleF(tempX + 35, tempY + 22, 33, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            ' The hit figure here uses the player's evasion, so it changes as the player's stats
            ' change during the battle.
            Helpers.DrawAlignedText(g_org, _eny_ai.ComputeHit(action_kazu, _win_ai.ComputeStat(CharacterStats2.StatKind.Evasion), True), currentFont, New RectangleF(tempX + 85, tempY + 22, 33, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g_org, _eny_ai.GetCharges(action_kazu), currentFont, New RectangleF(tempX + 135, tempY + 22, 32, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)

        ElseIf _eny_ai.IsSlotActive(action_kazu) Then

            ' The hidden row restores a 150-wide patch rather than 170 before writing the question
            ' marks.
            g_org.DrawImage(Globals.Images.GetImage("闘技場"), tempX, tempY, New Rectangle(tempX, tempY, 150, 43), GraphicsUnit.Pixel)
            Helpers.DrawAlignedText(g_org, "?", currentFont, New RectangleF(tempX + 23, tempY + 1, 146, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g_org, "?", currentFont, New RectangleF(tempX + 35, tempY + 22, 33, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g_org, "?", currentFont, New RectangleF(tempX + 85, tempY + 22, 33, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g_org, "?", currentFont, New RectangleF(tempX + 135, tempY + 22, 32, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
        End If
        currentFont.Dispose()
    End Sub
    ''' <summary>
    ''' Repaints the 210 × 180 player status box at x 300. Ailment icons are drawn in a row 20
    ''' pixels apart, then the label, HP and the six stats in two columns (x + 45 and x + 145, rows
    ''' at y + 45, 80, 105 and 129). Each stat takes its colour from GetStatColor. The same layout
    ''' is rebuilt by loop in DrawEnemyStatus.
    ''' </summary>
    Private Sub DrawPlayerStatus(ByRef g_org As Graphics)
        Dim tempFont As System.Drawing.Font
        Dim tempX As Integer
        Dim tempY As Integer

        tempX = 300
        tempY = 20

        tempFont = New System.Drawing.Font("MS UI Gothic", 14)
        g_org.DrawImage(Globals.Images.GetImage("闘技場"), tempX, tempY, New Rectangle(tempX, tempY, 210, 180), GraphicsUnit.Pixel)

        If _win_ai.HasCondition(Formation.ConditionKind.Condition5) Then
            g_org.DrawImage(Globals.Images.GetImage("睡眠"), tempX + 50, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _win_ai.HasCondition(Formation.ConditionKind.Condition4) Then
            g_org.DrawImage(Globals.Images.GetImage("混乱"), tempX + 70, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _win_ai.HasCondition(Formation.ConditionKind.Condition3) Then
            g_org.DrawImage(Globals.Images.GetImage("暗闇"), tempX + 90, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _win_ai.HasCondition(Formation.ConditionKind.Condition6) Then
            g_org.DrawImage(Globals.Images.GetImage("火属性"), tempX + 110, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _win_ai.HasCondition(Formation.ConditionKind.Condition8) Then
            g_org.DrawImage(Globals.Images.GetImage("水属性"), tempX + 130, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _win_ai.HasCondition(Formation.ConditionKind.Condition9) Then
            g_org.DrawImage(Globals.Images.GetImage("毒"), tempX + 150, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _win_ai.HasCondition(Formation.ConditionKind.Condition7) Then
            g_org.DrawImage(Globals.Images.GetImage("麻痺"), tempX + 170, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        Helpers.DrawAlignedText(g_org, _win_ai.Label, tempFont, New RectangleF(tempX + 5, tempY + 5, 190, 30), Color.White, StringAlignment.Center, StringAlignment.Center, False)
        Helpers.DrawAlignedText(g_org, _win_ai.ComputeStat(CharacterStats2.StatKind.Hp), tempFont, New RectangleF(tempX + 45, tempY + 45, 45, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)


        Helpers.DrawAlignedText(g_org, _win_ai.ComputeStat(CharacterStats2.StatKind.Agility), tempFont, New RectangleF(tempX + 145, tempY + 45, 45, 20), _win_ai.GetStatColor(CharacterStats2.StatKind.Agility), StringAlignment.Far, StringAlignment.Center, False)

        Helpers.DrawAlignedText(g_org, _win_ai.ComputeStat(CharacterStats2.StatKind.Accuracy), tempFont, New RectangleF(tempX + 45, tempY + 80, 45, 20), _win_ai.GetStatColor(CharacterStats2.StatKind.Accuracy), StringAlignment.Far, StringAlignment.Center, False)


        Helpers.DrawAlignedText(g_org, _win_ai.ComputeStat(CharacterStats2.StatKind.MagicAttack), tempFont, New RectangleF(tempX + 145, tempY + 80, 45, 20), _win_ai.GetStatColor(CharacterStats2.StatKind.MagicAttack), StringAlignment.Far, StringAlignment.Center, False)


        Helpers.DrawAlignedText(g_org, _win_ai.ComputeStat(CharacterStats2.StatKind.attack), tempFont, New RectangleF(tempX + 45, tempY + 105, 45, 20), _win_ai.GetStatColor(CharacterStats2.StatKind.attack), StringAlignment.Far, StringAlignment.Center, False)


        Helpers.DrawAlignedText(g_org, _win_ai.ComputeStat(CharacterStats2.StatKind.Evasion), tempFont, New RectangleF(tempX + 145, tempY + 105, 45, 20), _win_ai.GetStatColor(CharacterStats2.StatKind.Evasion), StringAlignment.Far, StringAlignment.Center, False)


        Helpers.DrawAlignedText(g_org, _win_ai.ComputeStat(CharacterStats2.StatKind.defense), tempFont, New RectangleF(tempX + 45, tempY + 129, 45, 20), _win_ai.GetStatColor(CharacterStats2.StatKind.defense), StringAlignment.Far, StringAlignment.Center, False)


        Helpers.DrawAlignedText(g_org, _win_ai.ComputeStat(CharacterStats2.StatKind.MagicDefense), tempFont, New RectangleF(tempX + 145, tempY + 129, 45, 20), _win_ai.GetStatColor(CharacterStats2.StatKind.MagicDefense), StringAlignment.Far, StringAlignment.Center, False)


        ' The HP bar image is cropped to the pixel width GetPercent(True) returns, so the bar
        ' shrinks from the right as that value falls.
        g_org.DrawImage(Globals.Images.GetImage("体力"), tempX + 45, tempY + 67, New Rectangle(0, 0, _win_ai.GetPercent(True), 6), GraphicsUnit.Pixel)
        tempFont.Dispose()
    End Sub
    ''' <summary>
    ''' Enemy version of the status box at x 556. Each of the eight figures is shown only when its
    ''' _eny_act flag is 1, otherwise 不明.
    ''' </summary>
    Private Sub DrawEnemyStatus(ByRef g_org As Graphics)
        Dim tempFont As System.Drawing.Font
        Dim tempX As Integer
        Dim tempY As Integer
        Dim yPos() As Integer
        Dim Arr() As Integer

        tempX = 556
        tempY = 20

        tempFont = New System.Drawing.Font("MS UI Gothic", 14)
        ' Arr holds the four row offsets and yPos the eight stat kinds in the same order the
        ' player box uses; index i - 1 picks the stat and (i - 1) \ 2 the row.
        Arr = New Integer() {45, 80, 105, 129}
        yPos = New Integer() {CharacterStats2.StatKind.Hp, CharacterStats2.StatKind.Agility, CharacterStats2.StatKind.Accuracy, CharacterStats2.StatKind.MagicAttack, CharacterStats2.StatKind.attack, CharacterStats2.StatKind.Evasion, CharacterStats2.StatKind.defense, CharacterStats2.StatKind.MagicDefense}

        g_org.DrawImage(Globals.Images.GetImage("闘技場"), tempX, tempY, New Rectangle(tempX, tempY, 210, 180), GraphicsUnit.Pixel)

        If _eny_ai.HasCondition(Formation.ConditionKind.Condition5) Then
            g_org.DrawImage(Globals.Images.GetImage("睡眠"), tempX + 50, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _eny_ai.HasCondition(Formation.ConditionKind.Condition4) Then
            g_org.DrawImage(Globals.Images.GetImage("混乱"), tempX + 70, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _eny_ai.HasCondition(Formation.ConditionKind.Condition3) Then
            g_org.DrawImage(Globals.Images.GetImage("暗闇"), tempX + 90, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _eny_ai.HasCondition(Formation.ConditionKind.Condition6) Then
            g_org.DrawImage(Globals.Images.GetImage("火属性"), tempX + 110, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _eny_ai.HasCondition(Formation.ConditionKind.Condition8) Then
            g_org.DrawImage(Globals.Images.GetImage("水属性"), tempX + 130, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _eny_ai.HasCondition(Formation.ConditionKind.Condition9) Then
            g_org.DrawImage(Globals.Images.GetImage("毒"), tempX + 150, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        If _eny_ai.HasCondition(Formation.ConditionKind.Condition7) Then
            g_org.DrawImage(Globals.Images.GetImage("麻痺"), tempX + 170, tempY + 2, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        End If
        Helpers.DrawAlignedText(g_org, _eny_ai.Label, tempFont, New RectangleF(tempX + 5, tempY + 5, 190, 30), Color.White, StringAlignment.Center, StringAlignment.Center, False)

        For i As Integer = 1 To 8
            If _eny_act(i).ReadValue() = 1 Then
                ' Odd i falls in the left column and even i in the right. For example, i = 5 gives
                ' column 0 and row Arr(2) = 105, which is attack, matching the player box.
                Helpers.DrawAlignedText(g_org, _eny_ai.ComputeStat(yPos(i - 1)), tempFont, New RectangleF(tempX + 45 + ((i - 1) Mod 2) * 100, tempY + Arr((i - 1) \ 2), 45, 20), _eny_ai.GetStatColor(yPos(i - 1)), StringAlignment.Far, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(g_org, "不明", tempFont, New RectangleF(tempX + 45 + ((i - 1) Mod 2) * 100, tempY + Arr((i - 1) \ 2), 45, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            End If
        Next
        ' The HP bar is always shown, even when the HP figure itself is hidden.
        g_org.DrawImage(Globals.Images.GetImage("体力"), tempX + 45, tempY + 67, New Rectangle(0, 0, _eny_ai.GetPercent(True), 6), GraphicsUnit.Pixel)

        tempFont.Dispose()
    End Sub
    ''' <summary>
    ''' Copies of the two creature pictures, built once in the constructor; their sizes also
    ''' position the attack animation.
    ''' </summary>
    Private _pic_USER As Bitmap
    Private _pic_ENEMY As Bitmap
    ''' <summary>
    ''' Anchors the player picture by its bottom-right corner at (440, 570), so larger creatures
    ''' extend left and up.
    ''' </summary>
    Private Sub DrawPlayerUnit(ByRef g_org As Graphics)
        g_org.DrawImage(_pic_USER, 440 - _pic_USER.Width, 570 - _pic_USER.Height, New Rectangle(0, 0, _pic_USER.Width, _pic_USER.Height), GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' Anchors the enemy picture by its bottom-left corner at (606, 570), leaving a 166-pixel gap
    ''' between the two units.
    ''' </summary>
    Private Sub DrawEnemyUnit(ByRef g_org As Graphics)
        g_org.DrawImage(_pic_ENEMY, 606, 570 - _pic_ENEMY.Height, New Rectangle(0, 0, _pic_ENEMY.Width, _pic_ENEMY.Height), GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' Full repaint in a fixed order: arena, terrain overlay, six rows of both action panels and
    ''' buttons, both status boxes, then both units. Later layers cover earlier ones, so the units
    ''' stay on top of the background.
    ''' </summary>
    Private Sub RedrawAll()
        Using g As Graphics = Graphics.FromImage(Display.Image)

            g.DrawImage(Globals.Images.GetImage("闘技場"), 0, 0, New Rectangle(0, 0, 1056, 594), GraphicsUnit.Pixel)
            ' Terrain 0 means none; values 1 to 4 choose the overlay image by element name.
            If _spell_but(0).ReadValue() > 0 Then
                g.DrawImage(Globals.Images.GetImage("闘技場" & Globals.Monsters.GetElementName(CInt(_spell_but(0).ReadValue()))), 0, 0, New Rectangle(0, 0, 1056, 594), GraphicsUnit.Pixel)
            End If
            For i As Integer = 0 To 5
                DrawPlayerAction(g, i)
                DrawEnemyAction(g, i)
                DrawActionButton(g, i, False)
            Next
            DrawPlayerStatus(g)
            DrawEnemyStatus(g)
            DrawPlayerUnit(g)
            DrawEnemyUnit(g)
        End Using
        Display.Refresh()

    End Sub
    Public Sub New()

        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Builds the battle for two formations. _spell_but and both flag arrays must exist before the
    ''' first frame is drawn, because the draw methods read them. _last_ai starts at -1 so no row is
    ''' chosen until the mouse moves over one.
    ''' </summary>
    Public Sub New(ByVal loc As Point, ByVal siz As Size, ByVal win_ai As Formation, ByVal eny_ai As Formation)
        '新たな敵を創る際のニューコマンド

        Call InitializeComponent()
        Me.Location = loc
        Me.Size = siz
        _last_ai = -1

        Dim i, tempUnit As Integer
        Dim uBase() As Integer
        Dim img_size As Size
        '魔法詠唱システム
        For i = 0 To 4
            ' Slot 0 will hold the current terrain element and slots 1 to 4 the use counts per
            ' element; all start at 0.
            _spell_but(i) = New BoundedCounter(Globals.Monsters.GetElementName(i), 0, "")
        Next

        _win_ai = win_ai
        _eny_ai = eny_ai

        For i = 0 To 5
            _win_eny(i) = New BoundedCounter(_win_ai.Label, 0, "")
        Next
        For i = 0 To 8
            _eny_act(i) = New BoundedCounter(_win_ai.Label, 0, "")
        Next

        ' tempUnit is how many enemy action slots the player may see.
        tempUnit = Globals.Trophies.SumPerkValues(ItemRecord.Grade.Grade1)
        '＝＝戦闘ユニットに代入＝＝
        If tempUnit >= _eny_ai.CountAlive() Then
            For i = 0 To _eny_ai.CountAlive() - 1
                _win_eny(i).WriteValue(1)
            Next
        Else
            '＝＝ユニット数に満たない場合
            uBase = Helpers.ShuffledFlags(_eny_ai.CountAlive(), tempUnit)
            For i = 0 To 5
                If i < _eny_ai.CountAlive() Then
                    _win_eny(i).WriteValue(uBase(i))
                Else
                    _win_eny(i).WriteValue(0)
                End If
            Next
        End If
        '行動内容の実行順位（比較）は、Arrayの配列順とする。
        uBase = Helpers.ShuffledFlags(8, Globals.Trophies.SumPerkValues(ItemRecord.Grade.Grade2))
        For i = 0 To 7
            _eny_act(i + 1).WriteValue(uBase(i))
        Next

        '2.ユーザー、敵のグラフィックスを用意
        img_size = Globals.Images.GetImageSize(Globals.Items.GetCreatureName(_win_ai.Tier))
        _pic_USER = New Bitmap(img_size.Width, img_size.Height)
        ' The creature image is copied into a bitmap the form owns, so later effects such as the
        ' flip below do not touch the shared image from Globals.Images.
        Using g As Graphics = Graphics.FromImage(_pic_USER)
            g.DrawImage(Globals.Images.GetImage(Globals.Items.GetCreatureName(_win_ai.Tier)), 0, 0, New Rectangle(0, 0, img_size.Width, img_size.Height), GraphicsUnit.Pixel)
        End Using
        img_size = Globals.Images.GetImageSize(Globals.Items.GetCreatureName(_eny_ai.Tier))
        _pic_ENEMY = New Bitmap(img_size.Width, img_size.Height)
        _pic_ENEMY.SetResolution(96.012, 96.012)
        Using g As Graphics = Graphics.FromImage(_pic_ENEMY)
            g.DrawImage(Globals.Images.GetImage(Globals.Items.GetCreatureName(_eny_ai.Tier)), 0, 0, New Rectangle(0, 0, img_size.Width, img_size.Height), GraphicsUnit.Pixel)
        End Using
        ' Mirrors the enemy horizontally so the two units face each other across the arena.
        _pic_ENEMY.RotateFlip(RotateFlipType.RotateNoneFlipX)

        '戦闘画面を用意

        Dim temp_bitmap As New Bitmap(Me.Size.Width, Me.Size.Height)
        temp_bitmap.SetResolution(96.012, 96.012)
        ' Composes the first frame in the same order as RedrawAll, except for the terrain overlay,
        ' since _spell_but(0) is still 0 here.
        Using g As Graphics = Graphics.FromImage(temp_bitmap)
            g.DrawImage(Globals.Images.GetImage("闘技場"), 0, 0, New Rectangle(0, 0, 1056, 594), GraphicsUnit.Pixel)

            For i = 0 To 5
                DrawPlayerAction(g, i)
                DrawEnemyAction(g, i)
                DrawActionButton(g, i, False)
            Next
            DrawPlayerStatus(g)
            DrawEnemyStatus(g)
            DrawPlayerUnit(g)
            DrawEnemyUnit(g)
        End Using
        Display.Image = temp_bitmap
        '詠唱カーソル
        _action_cursor = New GraphicalReportControl(New Point(300, 180), New Size(456, 180), GraphicalReportControl.ReportMode.Scrolling)
        With _action_cursor
            .SetImage(Display.Image)
            .Visible = True
        End With
        Display.Controls.Add(_action_cursor)
    End Sub

    ''' <summary>
    ''' Runs one full turn for the row chosen by the last mouse move. The first mover acts, and the
    ''' second mover acts only if both sides still have active units. Burn and terrain follow, then
    ''' the battle ends or conditions tick. A click while no usable row is hovered does nothing.
    ''' </summary>
    Private Sub Display_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseClick
        _cancel_flag = False
        Application.DoEvents()

        ' _disabled is set for the whole turn, so a click pumped through DoEvents while a turn
        ' runs leaves here at once.
        If _disabled Then Exit Sub
        Application.DoEvents()

        If _last_ai >= 0 AndAlso _win_ai.IsSlotActive(_last_ai) AndAlso _win_ai.GetCharges(_last_ai) > 0 Then

            '連続行動の禁止
            _disabled = True

            Dim win_act_flag As Boolean = True
            Dim win_no, enemy_no, win_act_no As Integer
            ' The ...isYouri flags are read before either side acts; a side blocked at the start
            ' of the turn does not act as second mover, even if the first action changes its
            ' state.
            Dim win_isYouri, eny_isYouri As Boolean

            '優先行動判定処理
            '素早さ（スピード），優先行動で比較
            win_isYouri = _win_ai.HasBlockingCondition()
            eny_isYouri = _eny_ai.HasBlockingCondition()

            ' win_no is the skill in the clicked slot and win_act_no is the one SelectTarget
            ' actually picks; when they differ, the player is told the order was ignored.
            win_no = _win_ai.GetUnitId(_last_ai)
            enemy_no = _eny_ai.SelectTarget(0)
            win_act_no = _win_ai.SelectTarget(_last_ai)

            ' The faster side acts first. On equal agility the creatures' Strength values decide:
            ' equal values give a 50% roll, enemy 3 always goes first, enemy 1 goes first unless
            ' the player is 3, and enemy 2 goes first only against player 4. Any other case leaves
            ' the player first.
            If _win_ai.ComputeStat(CharacterStats2.StatKind.Agility) < _eny_ai.ComputeStat(CharacterStats2.StatKind.Agility) Then
                win_act_flag = False
            ElseIf _win_ai.ComputeStat(CharacterStats2.StatKind.Agility) = _eny_ai.ComputeStat(CharacterStats2.StatKind.Agility) Then
                If Globals.Items.GetCreatureStat(_win_ai.Tier, CharacterStats3.StatKind.Strength) = Globals.Items.GetCreatureStat(_eny_ai.Tier, CharacterStats3.StatKind.Strength) Then
                    If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
                        win_act_flag = False
                    End If
                ElseIf Globals.Items.GetCreatureStat(_eny_ai.Tier, CharacterStats3.StatKind.Strength) = 3 Then
                    win_act_flag = False
                ElseIf Globals.Items.GetCreatureStat(_eny_ai.Tier, CharacterStats3.StatKind.Strength) = 1 Then
                    If Globals.Items.GetCreatureStat(_win_ai.Tier, CharacterStats3.StatKind.Strength) <> 3 Then
                        win_act_flag = False
                    End If
                ElseIf Globals.Items.GetCreatureStat(_eny_ai.Tier, CharacterStats3.StatKind.Strength) = 2 Then
                    If Globals.Items.GetCreatureStat(_win_ai.Tier, CharacterStats3.StatKind.Strength) = 4 Then
                        win_act_flag = False
                    End If
                End If
            End If
            ' HasEffectKindOne overrides speed only when exactly one of the two chosen skills has
            ' it; that side then goes first. When both or neither have it, the speed result
            ' stands.
            If Globals.Items.HasEffectKindOne(win_act_no) AndAlso Globals.Items.HasEffectKindOne(enemy_no) = False Then
                win_act_flag = True
            ElseIf Globals.Items.HasEffectKindOne(win_act_no) = False AndAlso Globals.Items.HasEffectKindOne(enemy_no) Then
                win_act_flag = False
            End If

            'プレーヤー側が先制
            If win_act_flag Then
                Dim act_able As Boolean = True
                ' The checks run paralysis, then freeze, then sleep, and stop at the first held
                ' condition. A held paralysis stops the action only on a 50% roll; freeze and
                ' sleep always do.
                If _win_ai.HasCondition(Formation.ConditionKind.Condition7) Then
                    If Helpers.NextRandom(1, 100) <= 50 Then
                        act_able = False
                        ShowMessage(_color & _win_ai.Label & "</color>はしびれて体が動かない")
                        '痺れてる場合は行動できないのが正しい。
                    End If
                ElseIf _win_ai.HasCondition(Formation.ConditionKind.Condition8) Then
                    ShowMessage(_color & _win_ai.Label & "</color>は固まって体が動かない")
                    '攻撃の代入ないし、行動しない

                    act_able = False
                ElseIf _win_ai.HasCondition(Formation.ConditionKind.Condition5) Then
                    ShowMessage(_color & _win_ai.Label & "</color>は眠っている")
                    '攻撃の代入ないし、行動しない
                    act_able = False
                End If

                If win_no <> win_act_no Then
                    If act_able Then ShowMessage(_color & _win_ai.Label & "</color>は命令を無視した")
                End If
                ' ExecuteAction is given win_act_no, the skill SelectTarget chose, not the clicked
                ' one.
                If act_able Then ExecuteAction(_win_ai, win_act_no, _eny_ai)
            Else
                Dim act_able As Boolean = True

                If _eny_ai.HasCondition(Formation.ConditionKind.Condition7) Then
                    If Helpers.NextRandom(1, 100) <= 50 Then
                        act_able = False
                        ShowMessage(_color & _eny_ai.Label & "</color>はしびれて体が動かない")
                    End If
                ElseIf _eny_ai.HasCondition(Formation.ConditionKind.Condition8) Then
                    ShowMessage(_color & _eny_ai.Label & "</color>は固まって体が動かない")
                    act_able = False
                ElseIf _eny_ai.HasCondition(Formation.ConditionKind.Condition5) Then
                    ShowMessage(_color & _eny_ai.Label & "</color>は眠っている")
                    act_able = False
                End If

                If act_able Then ExecuteAction(_eny_ai, enemy_no, _win_ai)
            End If
            ' Repaints after the first action so the damage is visible during the 500 ms pause
            ' before the reply.
            RedrawAll()

            '総合的に行動できない状態はそもそも判定されない
            If Not _win_ai.HasNoActiveUnits() AndAlso Not _eny_ai.HasNoActiveUnits() Then
                ' Half-second pause on the UI thread between the two actions.
                System.Threading.Thread.Sleep(500)

                'ユーザー側が後制
                If win_act_flag = False Then
                    Dim act_able As Boolean = True
                    ' As second mover the order is freeze, sleep, then paralysis with its 50%
                    ' roll.
                    If _win_ai.HasCondition(Formation.ConditionKind.Condition8) Then
                        ShowMessage(_color & _win_ai.Label & "</color>は固まって体が動かない")
                        act_able = False
                        '攻撃の代入ないし、行動しない
                    ElseIf _win_ai.HasCondition(Formation.ConditionKind.Condition5) Then
                        ShowMessage(_color & _win_ai.Label & "</color>は眠っている")
                        act_able = False
                        '攻撃の代入ないし、行動しない
                    ElseIf _win_ai.HasCondition(Formation.ConditionKind.Condition7) AndAlso Helpers.NextRandom(1, 100) <= 50 Then
                        act_able = False
                        ShowMessage(_color & _win_ai.Label & "</color>はしびれて体が動かない")
                        '痺れてる場合は行動できないのが正しい。
                    End If

                    ' The chosen skill's slot is checked again because the first action may have
                    ' changed it; an inactive slot cancels the action with a message.
                    If _win_ai.IsSlotActive(_win_ai.FindUnitIndex(win_act_no)) = False Then
                        If act_able Then
                            ShowMessage(_color & _win_ai.Label & "</color>は技を発動できない")
                            act_able = False
                        End If
                    End If

                    If win_no <> win_act_no Then
                        If act_able AndAlso win_isYouri = False Then ShowMessage(_color & _win_ai.Label & "</color>は命令を無視した")
                    End If

                    ' A side blocked at turn start skips its action without any message.
                    If act_able AndAlso win_isYouri = False Then ExecuteAction(_win_ai, win_act_no, _eny_ai)
                Else
                    Dim act_able As Boolean = True

                    If _eny_ai.HasCondition(Formation.ConditionKind.Condition8) Then
                        ShowMessage(_color & _eny_ai.Label & "</color>は固まって体が動かない")
                        act_able = False
                        '攻撃の代入ないし、行動しない
                    ElseIf _eny_ai.HasCondition(Formation.ConditionKind.Condition5) Then
                        ShowMessage(_color & _eny_ai.Label & "</color>は眠っている")
                        act_able = False
                    ElseIf _eny_ai.HasCondition(Formation.ConditionKind.Condition7) AndAlso Helpers.NextRandom(1, 100) <= 50 Then

                        act_able = False
                        ShowMessage(_color & _eny_ai.Label & "</color>はしびれて体が動かない")
                        '痺れてる場合は行動できないのが正しい。
                    End If

                    If _eny_ai.IsSlotActive(_eny_ai.FindUnitIndex(enemy_no)) = False Then
                        If act_able Then
                            ShowMessage(_color & _eny_ai.Label & "</color>は技を発動できない")
                            act_able = False
                        End If
                    End If

                    If act_able AndAlso eny_isYouri = False Then ExecuteAction(_eny_ai, enemy_no, _win_ai)
                End If
                RedrawAll()
            End If


            '総合的に行動できない状態はそもそも判定されない
            If Not _win_ai.HasNoActiveUnits() AndAlso Not _eny_ai.HasNoActiveUnits() Then

                'ターン経過による効果（火傷，地形効果）
                If _win_ai.HasCondition(Formation.ConditionKind.Condition6) Then
                    ' Burn takes a share of GetMaxValue from a roll of 20 to 40 per mille,
                    ' truncated. For example, a maximum of 500 and a roll of 30 give Fix(500 ×
                    ' 0.03) = 15.
                    Dim t As Integer = Fix(_win_ai.GetMaxValue() * (Helpers.NextRandom(20, 40) / 1000))
                    _win_ai.SetCurrentGauge(t)
                    ShowMessage(_color & _win_ai.Label & "</color>はやけどで<color=#ff0000>" & t & "</color>ダメージ")
                    RedrawAll()
                End If
                If _eny_ai.HasCondition(Formation.ConditionKind.Condition6) Then
                    Dim t As Integer = Fix(_eny_ai.GetMaxValue() * (Helpers.NextRandom(20, 40) / 1000))
                    _eny_ai.SetCurrentGauge(t)
                    ShowMessage(_color & _eny_ai.Label & "</color>はやけどで<color=#ff0000>" & t & "</color>ダメージ")
                    RedrawAll()
                End If

                ' Sorting a copy of the four element counters finds the highest and the second
                ' highest, while the original order in _spell_but is kept to map the value back to
                ' an element.
                Dim temp(3) As Integer
                For i As Integer = 1 To 4
                    temp(i - 1) = _spell_but(i).ReadValue()
                Next
                Array.Sort(temp)
                Dim spell_but_Fin As Integer
                ' A terrain is set only when the top counter is above 10 and more than 2 ahead of
                ' the next. Counters 3, 5, 9 and 12 make the element with 12 the terrain. Counters
                ' 11 and 9 fail, since 11 is not above 9 + 2, and clear the terrain to 0. On a
                ' tie, the lower element number wins.
                If temp(3) > 10 AndAlso temp(3) > temp(2) + 2 Then
                    For i As Integer = 1 To 4
                        If _spell_but(i).ReadValue() = temp(3) Then
                            _spell_but(0).WriteValue(i)
                            spell_but_Fin = i
                            Exit For
                        End If
                    Next
                Else
                    _spell_but(0).WriteValue(0)
                End If
                ' spell_but_Fin stays 0 when no terrain is set this turn, so terrain healing and
                ' damage happen only in turns where a terrain holds.
                If spell_but_Fin > 0 Then
                    RedrawAll()

                    Dim is_recover_win, is_recover_eny As Boolean
                    Dim recover As Integer
                    ' Both sides' healing eligibility is read before any terrain effect, so this
                    ' turn's terrain damage does not change it.
                    is_recover_win = _win_ai.HasNoHarmfulCondition()
                    is_recover_eny = _eny_ai.HasNoHarmfulCondition()

                    ' A unit whose Strength matches the terrain element heals 5% via
                    ' RestorePercent, unless it holds Condition24 or fails HasNoHarmfulCondition.
                    If spell_but_Fin = Globals.Items.GetCreatureStat(_win_ai.Tier, CharacterStats3.StatKind.Strength) AndAlso _win_ai.HasCondition(Formation.ConditionKind.Condition24) = False Then
                        If is_recover_win Then
                            recover = _win_ai.RestorePercent(5)
                            ShowMessage(_color & _win_ai.Label & "</color>は地形効果で<color=#00ffff>" & recover & "</color>回復")
                        End If
                    End If
                    If spell_but_Fin = Globals.Items.GetCreatureStat(_eny_ai.Tier, CharacterStats3.StatKind.Strength) AndAlso _eny_ai.HasCondition(Formation.ConditionKind.Condition24) = False Then
                        If is_recover_eny Then
                            recover = _eny_ai.RestorePercent(5)
                            ShowMessage(_color & _eny_ai.Label & "</color>は地形効果で<color=#00ffff>" & recover & "</color>回復")
                        End If
                    End If
                    'ダメージ
                    Select Case spell_but_Fin
                        Case 1
                            If Globals.Items.GetCreatureStat(_win_ai.Tier, CharacterStats3.StatKind.Strength) = 2 Then
                                recover = _win_ai.SpendPercent(5)
                                ShowMessage(_color & _win_ai.Label & "</color>は地形効果で<color=#ff0000>" & recover & "</color>のダメージ")
                            End If
                            If Globals.Items.GetCreatureStat(_eny_ai.Tier, CharacterStats3.StatKind.Strength) = 2 Then
                                recover = _eny_ai.SpendPercent(5)
                                ShowMessage(_color & _eny_ai.Label & "</color>は地形効果で<color=#ff0000>" & recover & "</color>のダメージ")
                            End If
                        Case 2
                            If Globals.Items.GetCreatureStat(_win_ai.Tier, CharacterStats3.StatKind.Strength) = 1 Then
                                recover = _win_ai.SpendPercent(5)
                                ShowMessage(_color & _win_ai.Label & "</color>は地形効果で<color=#ff0000>" & recover & "</color>のダメージ")
                            End If
                            If Globals.Items.GetCreatureStat(_eny_ai.Tier, CharacterStats3.StatKind.Strength) = 1 Then
                                recover = _eny_ai.SpendPercent(5)
                                ShowMessage(_color & _eny_ai.Label & "</color>は地形効果で<color=#ff0000>" & recover & "</color>のダメージ")
                            End If
                        Case 3
                            If Globals.Items.GetCreatureStat(_win_ai.Tier, CharacterStats3.StatKind.Strength) = 4 Then
                                recover = _win_ai.SpendPercent(5)
                                ShowMessage(_color & _win_ai.Label & "</color>は地形効果で<color=#ff0000>" & recover & "</color>のダメージ")
                            End If
                            If Globals.Items.GetCreatureStat(_eny_ai.Tier, CharacterStats3.StatKind.Strength) = 4 Then
                                recover = _eny_ai.SpendPercent(5)
                                ShowMessage(_color & _eny_ai.Label & "</color>は地形効果で<color=#ff0000>" & recover & "</color>のダメージ")
                            End If
                        Case 4
                            If Globals.Items.GetCreatureStat(_win_ai.Tier, CharacterStats3.StatKind.Strength) = 3 Then
                                recover = _win_ai.SpendPercent(5)
                                ShowMessage(_color & _win_ai.Label & "</color>は地形効果で<color=#ff0000>" & recover & "</color>のダメージ")
                            End If
                            If Globals.Items.GetCreatureStat(_eny_ai.Tier, CharacterStats3.StatKind.Strength) = 3 Then
                                recover = _eny_ai.SpendPercent(5)
                                ShowMessage(_color & _eny_ai.Label & "</color>は地形効果で<color=#ff0000>" & recover & "</color>のダメージ")
                            End If
                    End Select
                    RedrawAll()
                End If
            End If


            ' Loss is tested before win, so when both sides run out of active units in one turn,
            ' the player is shown the defeat message and _win_flag stays False.
            If _win_ai.HasNoActiveUnits() Then
                ConfirmDialog.ShowMessage(Display, _color & _win_ai.Label & "</color>は負けてしまった", False)
                Me.Close()
            ElseIf _eny_ai.HasNoActiveUnits() Then
                ConfirmDialog.ShowMessage(Display, _color & _win_ai.Label & "</color>の<color=#ff7d00>勝利!</color>", False)
                _win_flag = True

                Me.Close()
            Else
                'ターンを経過させ、戦術タイミングのフラグを経過させる
                _win_ai.TickConditions()
                _eny_ai.TickConditions()
                RedrawAll()
            End If


            ' Pending clicks are pumped while _disabled is still True, so clicks made during the
            ' turn are dropped. Resetting _last_ai to -1 then means the next turn needs the mouse
            ' to move onto a row again.
            Application.DoEvents()
            _disabled = False
            _last_ai = -1
        End If
    End Sub
    '''''''''''''''''''''マウスカーソルのイベント''''''''''''''''''
    Private Sub Display_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseMove
        Dim y_base As Integer
        y_base = 20
        Dim row_height As Integer
        Dim row_width As Integer
        row_width = 250
        row_height = 43

        Dim x_pos As Integer
        x_pos = 20
        Using g As Graphics = Graphics.FromImage(Display.Image)
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
            For i As Integer = 0 To 5
                If e.X >= x_pos AndAlso e.X <= x_pos + row_width AndAlso _
                    e.Y >= y_base + i * 60 AndAlso e.Y <= y_base + i * 60 + row_height Then
                    ' Moving within the same row redraws nothing. A new row un-highlights the old
                    ' button before highlighting the new one, so only one button looks hovered.
                    If _last_ai = i Then
                        '代入は不要

                    Else
                        If _last_ai >= 0 Then
                            DrawActionButton(g, _last_ai, False)
                        End If
                        DrawActionButton(g, i, True)

                        _last_ai = i
                    End If
                    Exit For
                Else
                    ' Only after all six rows fail does the pointer count as off the rows; the old
                    ' highlight is then cleared and _last_ai reset.
                    If i = 5 Then
                        If _last_ai >= 0 Then
                            DrawActionButton(g, _last_ai, False)
                        End If
                        _last_ai = -1
                    End If
                End If
            Next

            ' Runs on every move, so the description box always follows _last_ai, including the
            ' cleared state.
            DrawActionDescription(g, _last_ai)
        End Using

        Display.Refresh()
    End Sub
    ''' <summary>
    ''' Shows the hovered skill's description in a 200 × 200 box at (20, 380). With no valid row, or
    ''' an empty slot, it restores the arena and terrain patch instead.
    ''' </summary>
    Private Sub DrawActionDescription(ByRef g_org As Graphics, ByVal action_kazu As Integer)
        Dim r As New Rectangle(20, 380, 200, 200)
        Dim tempY As Integer
        tempY = r.Top
        If action_kazu >= 0 AndAlso action_kazu <= 5 AndAlso _win_ai.GetUnitId(action_kazu) > 0 Then
            '行動記録のインデックスを表す
            Helpers.DrawAlignedText(g_org, Globals.Items.GetSkillDescription(_win_ai.GetUnitId(action_kazu)), New System.Drawing.Font("MS UI Gothic", 12, FontStyle.Bold), r, Color.Lime, StringAlignment.Near, StringAlignment.Near, False)
        Else
            g_org.DrawImage(Globals.Images.GetImage("闘技場"), 20, tempY, r, GraphicsUnit.Pixel)
            If _spell_but(0).ReadValue() > 0 Then
                g_org.DrawImage(Globals.Images.GetImage("闘技場" & Globals.Monsters.GetElementName(CInt(_spell_but(0).ReadValue()))), 20, tempY, r, GraphicsUnit.Pixel)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reveal flags for the enemy's six action slots (indexes 0 to 5), set once in the constructor;
    ''' 1 shows the slot in DrawEnemyAction.
    ''' </summary>
    Private _win_eny(5) As BoundedCounter
    '（行動実行時に必要な情報）
    Private _eny_act(8) As BoundedCounter
    Private _win_ai As Formation
    Private _eny_ai As Formation

    ''' <summary>
    ''' Index 0 holds the current terrain element (0 for none); indexes 1 to 4 count skill uses per
    ''' element across the whole battle.
    ''' </summary>
    Private _spell_but(4) As BoundedCounter
    Private _action_cursor As GraphicalReportControl
    Private _win_flag As Boolean = False
    ''' <summary>
    ''' Hovered action row 0 to 5, or -1 for none; the click handler acts on this value and resets
    ''' it after each turn.
    ''' </summary>
    Private _last_ai As Integer
    Private _disabled As Boolean
    Private _cancel_flag As Boolean = False
    ''' <summary>
    ''' Opening colour tag put before every unit label in messages; the caller always closes it with
    ''' "&lt;/color&gt;".
    ''' </summary>
    Private _color As String = "<color=#bfbfdf>"
End Class
