' Advances one roster slot's daily job and returns a rich-text report of what happened. ProcessJob
' picks a branch from the slot's Phase: recovery, searching, study, training, dojo practice,
' exploration, idling, part-time work or nurturing. Each branch reads and rewrites the slot's own
' counters (Defense as the days left in most branches, Wins as the day's roll, Attack and Speed as
' job targets) and calls member setters and the shared Globals.Trophies and Globals.Monsters data.
' Results leave three ways: the returned text, the ByRef recovery amount and the ByRef message for
' special notices. SetMemberStage and GetMemberStage keep one-time milestone flags on Attributes
' entries, so the nurturing branch reports each milestone only once. Option Strict Off lets Double
' results from Pow and / flow into Integer variables and arguments without casts.
Option Strict Off
Imports System.Math

Partial Public Class CreatureRoster
    'コレクション
    '----------------------------------------------------------------------
    'パーティ用メソッド
    '----------------------------------------------------------------------
    '目的別実行(recovery:体力の回復具合)
    Public Function ProcessJob(ByVal index As Integer, ByRef message As String, ByRef recovery As Integer) As String
        ' work is scratch space shared by every branch. VB zero-initialises locals and only one
        ' Case runs per call, so a branch that never assigns work reads 0, for example Stage0 or
        ' Stage5 when the material's Water stat matches no Case.
        Dim work As Integer
        Dim element As Integer
        Dim strRet As String = ""      '戻り文字
        Dim colorOpen As String
        Dim placeName As String
        Dim placeId As Integer
        Dim colorClose As String
        Dim rank As Integer
        Dim found As Boolean
        ' traitLevel and findCount are passed to GetTraitLevels in the exploration branch and read
        ' after it: findCount as the number of draws and the yield scaling, traitLevel in the
        ' event and unlock checks.
        Dim traitLevel, findCount, levelMS As Integer
        Dim posX, posY As Integer
        Dim skillId, skillLevel As Integer

        ' Only message is cleared here. recovery keeps whatever value the caller passed in, so
        ' paths that never assign it hand that value back unchanged: Stage9, Stage8, Stage5 and
        ' the resting path of Stage0.
        message = ""
        placeName = ""
        placeId = 0
        rank = 0
        ' Every report line below wraps the member's name in these two tags, so changing the
        ' colour here changes it throughout this method.
        colorOpen = "<color=#bfbfdf>"
        colorClose = "</color>"

        With _slots(index)
            ' An OwnerId of 0 marks an empty slot: nothing is changed and the empty strRet is
            ' returned. A Phase with no matching Case behaves the same way.
            If .OwnerId <> 0 Then
                ' In most phases Defense is the job's day counter, lowered once per call. Wins is
                ' the per-day roll used in the success tests. Attack and Speed hold the ids the
                ' job works on.
                Select Case .Phase
                    'とりあえず休む
                    Case CharacterStats.Phase2.Stage9
                        '----------------------------------------------------------------------
                        '一日ごとに1をひく
                        '----------------------------------------------------------------------
                        .Defense -= 1
                        ' The healed text appears on the call that takes the remaining days to 0
                        ' or below; later calls keep lowering Defense and keep reporting healed.
                        If _slots(index).Defense > 0 Then
                            strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は治療中です"
                        Else
                            strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "の怪我が治りました"
                        End If

                    Case CharacterStats.Phase2.Stage8
                        '----------------------------------------------------------------------
                        '探しもの⇒見つかり次第離脱
                        '----------------------------------------------------------------------
                        levelMS = 1 + Globals.Trophies.Seed Mod 2
                        found = False
                        ' The first Labels row whose column 0 equals the owner decides the search,
                        ' and the loop stops at that row either way. Only a positive column 1 adds
                        ' to progress and sets found. Example: an odd Seed gives 2, and a column 1
                        ' of 3 makes levelMS 5.
                        For Each tv As SortableRow In Labels
                            '属性情報読み込み:場所探し
                            If CInt(tv.GetText(0)) = _slots(index).OwnerId Then
                                If CInt(tv.GetText(1)) > 0 Then
                                    levelMS += CInt(tv.GetText(1))
                                    found = True
                                End If
                                Exit For
                            End If
                        Next
                        '計算
                        .Defense -= levelMS
                        '計算結果まとめ
                        If _slots(index).Defense <= 0 Then
                            RemoveRow(_slots(index).OwnerId)
                            If found = True Then
                                strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "が見つかりました"
                            Else
                                strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "が戻ってきました"
                            End If
                            _slots(index).Defense = 0
                        Else
                            If found = True Then
                                strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "を探しています"
                            Else
                                strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "はまだ戻ってきません"
                            End If
                        End If

                    Case CharacterStats.Phase2.Stage6
                        '----------------------------------------------------------------------
                        '勉強系
                        '----------------------------------------------------------------------
                        .Defense -= 1
                        ' The mood gain is 15 plus (Seed Mod 10) plus (300 minus the skill's Level
                        ' value) \ 9, so lower Level values give more. Example: Level 120 and Seed
                        ' 7 give 15 + 7 + 20 = 42.
                        SetPetMood(_slots(index).OwnerId, 15 + Globals.Trophies.Seed Mod 10 + (300 - GetSkillLevelValue(_slots(index).Attack, TrainingProgress.ProgressKind.Level)) \ 9)
                        '終了した場合
                        '----------------------------------------------------------------------
                        If _slots(index).Defense = 0 Then
                            '魔法完了
                            placeName = Globals.Trophies.GetMaterialName(Globals.Trophies.GetFacilityStat(_slots(index).Speed, SessionData.ActionType.Combat))
                            ' ComputeAccuracy receives work as its third argument. The success
                            ' test then needs work to be at least (Wins + Seed) \ 2, so Wins 60
                            ' and Seed 30 need 45.
                            ComputeAccuracy(_slots(index).OwnerId, _slots(index).Attack, work)
                            strRet = "<color=#98fb98>" & placeName & "</color>から" & colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "がでてきました"
                            '成功判定
                            If work >= (_slots(index).Wins + Globals.Trophies.Seed) \ 2 Then
                                strRet = Helpers.AppendLine(strRet, "<color=#ffa500>" & GetSkillNote(_slots(index).Attack) & "</color>の習得に<color=#00ffff>成功</color>")
                                '成功なら熟練度を上げる
                                If GetPlayerCikValue(_slots(index).OwnerId) < 6 Then
                                    ' When GetPlayerCikValue is below 6, the skill's Value7 goes
                                    ' to SetPetRate. Otherwise nothing is set here, and the skill
                                    ' id in Attack is returned through message, converted to text
                                    ' implicitly.
                                    SetPetRate(_slots(index).OwnerId, _slots(index).Attack, GetSkillValue(_slots(index).Attack, EnergyRecord.EnergySlot.Value7))
                                Else
                                    message = _slots(index).Attack
                                End If
                                ' ResetSkillLevel runs before recovery is computed, so the Level
                                ' read on the next line is the value after that call, not the one
                                ' used for the mood gain above.
                                ResetSkillLevel(_slots(index).Attack)
                                ' Success recovery is NextRandom(8, 14) plus (300 minus Level) \
                                ' 6; a Level of 120 adds 30.
                                recovery = Helpers.NextRandom(8, 14) + (300 - GetSkillLevelValue(_slots(index).Attack, TrainingProgress.ProgressKind.Level)) \ 6
                                ' The counter receives twice the skill's Value8 and the bonus
                                ' receives Value8 once; the Stage7 success path uses the same
                                ' pairing.
                                SetPetCounter(_slots(index).OwnerId, GetSkillValue(_slots(index).Attack, EnergyRecord.EnergySlot.Value8) * 2)
                                SetPetBonus(_slots(index).OwnerId, GetSkillValue(_slots(index).Attack, EnergyRecord.EnergySlot.Value8))
                            Else
                                strRet = Helpers.AppendLine(strRet, "<color=#ffa500>" & GetSkillNote(_slots(index).Attack) & "</color>の習得に<color=#ff0000>失敗</color>")
                                ' A failed attempt and an unfinished day both give only the
                                ' NextRandom(8, 14) base, with no Level bonus.
                                recovery = Helpers.NextRandom(8, 14)
                            End If
                            '----------------------------------------------------------------------
                        Else
                            strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は特訓中です" & vbCrLf & "<color=#ffa500>" & _
                             GetSkillNote(_slots(index).Attack) & "</color>を習得中"
                            recovery = Helpers.NextRandom(8, 14)
                        End If

                    Case CharacterStats.Phase2.Stage4

                        '----------------------------------------------------------------------
                        '訓練系
                        '----------------------------------------------------------------------
                        placeName = Globals.Trophies.GetMaterialName(Globals.Trophies.GetFacilityStat(_slots(index).Attack, SessionData.ActionType.Combat))
                        ' placeId is the facility's Combat stat. rank comes from
                        ' CountFacilitySlots on its Physical stat and the material's Fire stat;
                        ' the recovery tables below handle ranks 1 to 3.
                        placeId = Globals.Trophies.GetFacilityStat(_slots(index).Attack, SessionData.ActionType.Combat)
                        rank = Globals.Trophies.CountFacilitySlots(Globals.Trophies.GetFacilityStat(_slots(index).Attack, SessionData.ActionType.Physical), Globals.Trophies.GetMaterialStat(placeId, MaterialInfo.Element.Fire))
                        '終了していない場合
                        If _slots(index).Defense < 99 Then
                            ' A Defense of 99 is never counted down, so such training never ends
                            ' by itself. The same value also switches off the Losses multiplier
                            ' below.
                            _slots(index).Defense -= 1
                        End If

                        '----------------------------------------------------------------------
                        '進捗状況
                        strRet = If(_slots(index).Defense > 0, colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は訓練しています", colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "の訓練が終わりました")

                        '----------------------------------------------------------------------
                        If IsWithinStatLimit(_slots(index).OwnerId, _slots(index).Stamina) = True Then
                            ' A Speed of 0 is ordinary training that grants recovery. Any other
                            ' Speed is cast to a stat kind and used for a limit-break attempt.
                            If _slots(index).Speed = 0 Then
                                ' A Fire stat of 0 uses the lower table and any other value the
                                ' higher one. A rank outside 1 to 3 matches no Case and leaves
                                ' recovery at the caller's value.
                                Select Case Globals.Trophies.GetMaterialStat(placeId, MaterialInfo.Element.Fire)
                                    Case 0
                                        Select Case rank
                                            Case 1 : recovery = 5 + Helpers.NextRandom(2, 4)
                                            Case 2 : recovery = 8 + Helpers.NextRandom(2, 6)
                                            Case 3 : recovery = 13 + Helpers.NextRandom(2, 8)
                                        End Select
                                    Case Else
                                        Select Case rank
                                            Case 1 : recovery = 7 + Helpers.NextRandom(2, 4)
                                            Case 2 : recovery = 12 + Helpers.NextRandom(2, 6)
                                            Case 3 : recovery = 19 + Helpers.NextRandom(2, 8)
                                        End Select
                                End Select
                                ' The (Wins + Seed) Mod 5 and the Grade10 perk total are added
                                ' before the multipliers, so both get scaled.
                                recovery += (_slots(index).Wins + Globals.Trophies.Seed) Mod 5
                                recovery += Globals.Trophies.SumPerkValues(ItemRecord.Grade.Grade10)
                                If _slots(index).Defense <> 99 Then
                                    ' Each Loss adds 2 percent: recovery 20 with Losses 10 becomes
                                    ' Fix(20 * 1.2) = 24. Fix truncates toward zero, so fractions
                                    ' are dropped rather than rounded.
                                    recovery = Fix(recovery * (1 + CDbl((_slots(index).Losses * 2 / 100))))
                                End If
                                recovery = Fix(recovery * GetGrowthRate(_slots(index).OwnerId))
                                ' The growth rate is applied last. The training value is rank * 7
                                ' plus recovery \ 13, so rank 2 with recovery 26 passes 16.
                                SetPetTraining(_slots(index).OwnerId, (rank * 7 + recovery \ 13))
                                '----------------------------------------------------------------------
                            Else
                                '技能が溜まってきてるかのチェック
                                work = Fix(_slots(index).Wins * GetGrowthRate(_slots(index).OwnerId))
                                ' The limit-break score starts from Wins scaled by the growth
                                ' rate. Unless Defense is 99 it is also scaled by the Losses
                                ' bonus, then it gains 10 per rank above 1. It succeeds when Seed
                                ' is not above it. Example: Wins 40, growth 1, no Losses and rank
                                ' 2 give 50, so any Seed up to 50 succeeds.
                                If _slots(index).Defense <> 99 Then
                                    work = Fix(work * (1 + CDbl((_slots(index).Losses * 2 / 100))))
                                End If
                                work += (rank - 1) * 10
                                If Globals.Trophies.Seed <= work Then
                                    work = GetPetStat(_slots(index).OwnerId, CType(_slots(index).Speed, CharacterStats2.StatKind))
                                    strRet = Helpers.AppendLine(strRet, GetStatName(CType(_slots(index).Speed, CharacterStats2.StatKind)) & "限界突破に<color=#00ffff>成功</color>")
                                    ' Success grants NextRandom(8, 12) recovery; failure grants
                                    ' NextRandom(4, 6).
                                    recovery = Helpers.NextRandom(8, 12)
                                Else
                                    strRet = Helpers.AppendLine(strRet, GetStatName(CType(_slots(index).Speed, CharacterStats2.StatKind)) & "限界突破に<color=#ff0000>失敗</color>")
                                    recovery = Helpers.NextRandom(4, 6)
                                End If
                            End If
                            ' This mood gain is 10 plus (Seed Mod 10) plus rank * 4. It applies
                            ' after both ordinary training and limit-break attempts.
                            SetPetMood(_slots(index).OwnerId, 10 + Globals.Trophies.Seed Mod 10 + (rank * 4))

                            '成長分返還
                            If rank * 30 >= Helpers.NextRandom(1, 100) Then
                                ' Both extra rewards compare against NextRandom(1, 100): the
                                ' counter against rank * 30 and the bonus against rank * 10, so
                                ' rank 3 uses 90 and 30.
                                SetPetCounter(_slots(index).OwnerId, 1)
                            End If
                            If rank * 10 >= Helpers.NextRandom(1, 100) Then
                                SetPetBonus(_slots(index).OwnerId, 1)
                            End If
                        Else
                            ' When IsWithinStatLimit is false, no recovery or mood is granted.
                            ' Energy is rank squared times 4 plus (Seed Mod 6), so rank 2 gives 16
                            ' plus 0 to 5, and an empty line is appended. In every Stage4 outcome
                            ' Wins is then re-rolled for the next day.
                            SetPetEnergy(_slots(index).OwnerId, Pow(rank, 2) * 4 + (Globals.Trophies.Seed Mod 6))
                            strRet = Helpers.AppendLine(strRet, "")

                        End If
                        '次の訓練分のデータを作成
                        _slots(index).Wins = Helpers.NextRandom(1, 100)


                    ' This mirrors Stage6, but the dojo reads the Technique equipment value
                    ' against 250 instead of a skill Level against 300. Its success value comes
                    ' back from ComputeHitRate as a return value.
                    Case CharacterStats.Phase2.Stage7
                        '----------------------------------------------------------------------
                        '終了した場合
                        '----------------------------------------------------------------------
                        .Defense -= 1
                        ' Example: Technique 70 and Seed 4 give 180 \ 9 + 4 + 10 = 34.
                        SetPetMood(_slots(index).OwnerId, (250 - GetEquipmentValue(_slots(index).Attack, DojoRecord.DojoStat.Technique)) \ 9 + Globals.Trophies.Seed Mod 10 + 10)
                        If _slots(index).Defense = 0 Then
                            '出てきた場所の名前
                            placeName = Globals.Trophies.GetMaterialName(Globals.Trophies.GetFacilityStat(_slots(index).Speed, SessionData.ActionType.Combat))
                            '成功値取得
                            work = ComputeHitRate(_slots(index).OwnerId, _slots(index).Attack, GetPlayerStatValue(_slots(index).OwnerId, _slots(index).Attack))
                            strRet = "<color=#98fb98>" & placeName & "</color>から" & colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "が出てきました"
                            '成功判定
                            If work >= (_slots(index).Wins + Globals.Trophies.Seed) \ 2 Then
                                ' Success needs work of at least (Wins + Seed) \ 2. The report
                                ' shows the Spirit equipment value as the gain, and ApplyPetCare
                                ' receives the owner and the skill.
                                strRet = Helpers.AppendLine(strRet, "<color=#ffa500>" & GetSkillNote(_slots(index).Attack) & "</color>の回数増加に<color=#00ffff>成功</color>" & "(+" & GetEquipmentValue(_slots(index).Attack, DojoRecord.DojoStat.Spirit) & ")")
                                ApplyPetCare(_slots(index).OwnerId, _slots(index).Attack)
                                ' Success adds (250 - Technique) \ 6 to the NextRandom(6, 12)
                                ' base, so Technique 70 adds 30.
                                recovery = Helpers.NextRandom(6, 12) + (250 - GetEquipmentValue(_slots(index).Attack, DojoRecord.DojoStat.Technique)) \ 6
                                SetPetCounter(_slots(index).OwnerId, GetSkillValue(_slots(index).Attack, EnergyRecord.EnergySlot.Value8) * 2)
                                SetPetBonus(_slots(index).OwnerId, GetSkillValue(_slots(index).Attack, EnergyRecord.EnergySlot.Value8))
                                '失敗した
                            Else
                                strRet = Helpers.AppendLine(strRet, "<color=#ffa500>" & GetSkillNote(_slots(index).Attack) & "</color>の技回数増加に<color=#ff0000>失敗</color>")
                                recovery = Helpers.NextRandom(6, 12)
                            End If
                        Else
                            strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は道場にこもっています" & vbCrLf & "<color=#ffa500>" & _
                             GetSkillNote(_slots(index).Attack) & "</color>の技回数を増やしています"
                            recovery = Helpers.NextRandom(6, 12)
                        End If
                    Case CharacterStats.Phase2.Stage2
                        '----------------------------------------------------------------------
                        '探索系
                        '----------------------------------------------------------------------
                        .Defense -= 1
                        ' The mood gain is 15 plus Wins Mod (Level * 4). The expression needs a
                        ' nonzero research Level, because Integer Mod 0 throws.
                        SetPetMood(_slots(index).OwnerId, 15 + _slots(index).Wins Mod (Globals.Monsters.GetResearchValue(_slots(index).Attack, ItemDefinition2.ItemField.Level) * 4))
                        '計算のためまず日数を取得。
                        work = Globals.Monsters.GetResearchValue(_slots(index).Attack, ItemDefinition2.ItemField.Level)
                        ' Recovery is granted on every exploration day. The NextRandom(5, 8) base
                        ' is raised by a percentage drawn between Level squared \ 2 + 2 and Level
                        ' squared + 2. For Level 5 that is 14 to 27 percent, so a base of 8
                        ' becomes 9 or 10 after Fix.
                        recovery = Helpers.NextRandom(5, 8)
                        '日数の2乗÷2に＋2～2乗の日数に＋2の範囲をとる
                        recovery = Fix(recovery * (1 + (Helpers.NextRandom(CInt(Pow(work, 2) \ 2 + 2), CInt(Pow(work, 2) + 2)) / 100)))
                        ' The stranding test and the rewards run only on the day the counter
                        ' reaches exactly 0.
                        If _slots(index).Defense = 0 Then
                            '遭難していれば帰還しない
                            Dim sunShin As Boolean = False
                            ' The member is stranded only when both hold: Wins is below bysLevel
                            ' plus (Seed Mod 5), and the higher magic stat is below bysLevel
                            ' squared times 10. With bysLevel 3, a stat of 90 avoids stranding
                            ' whatever Wins is.
                            Dim bysLevel As Integer = Globals.Monsters.GetResearchValue(_slots(index).Attack, ItemDefinition2.ItemField.Level)
                            '体力と知力のどちらが高いか
                            If GetPlayerStatByKind(_slots(index).OwnerId, CharacterStats2.StatKind.MagicDefense) > GetPlayerStatByKind(_slots(index).OwnerId, CharacterStats2.StatKind.MagicAttack) Then
                                ' On a tie the MagicAttack read is taken, which holds the same
                                ' value.
                                levelMS = GetPlayerStatByKind(_slots(index).OwnerId, CharacterStats2.StatKind.MagicDefense)
                            Else
                                levelMS = GetPlayerStatByKind(_slots(index).OwnerId, CharacterStats2.StatKind.MagicAttack)
                            End If
                            '遭難判定
                            If _slots(index).Wins < bysLevel + Globals.Trophies.Seed Mod 5 AndAlso levelMS < Pow(bysLevel, 2) * 10 Then sunShin = True

                            '-[帰還]-----------------------------------------
                            If sunShin = False Then

                                ' element is the Strength stat read for the owner's Rarity value.
                                ' It selects the material type in every reward path below and the
                                ' drop passed to RollCompanionDrop.
                                GetTraitLevels(CType(GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.Karma), CharacterStats2.SkillSlot), findCount, traitLevel)
                                element = GetCreatureStat(GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength)
                                ' A random event is possible unless Karma is 24, when Wins is at
                                ' most (6 - traitLevel) * 4; traitLevel 2 allows Wins up to 16.
                                ' Wins Mod 4 then sets Speed to 0, 501, 502 or a companion drop
                                ' id.
                                strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は<color=#c0c0c0>" & Globals.Monsters.GetResearchName(_slots(index).Attack) & "</color>から帰還"
                                'ランダムイベント⇒ランダム出現
                                If GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.Karma) <> 24 AndAlso (6 - traitLevel) * 4 >= _slots(index).Wins Then

                                    'ランダム出現:ランダムアイテム or ランダム採取
                                    Select Case _slots(index).Wins Mod 4
                                        Case 0
                                            _slots(index).Speed = 0
                                        Case 1
                                            'アイテム①　採取素材
                                            _slots(index).Speed = 501
                                        Case 2
                                            'アイテム②　加工素材
                                            _slots(index).Speed = 502
                                        Case 3
                                            'アイテム③　専用アイテム
                                            _slots(index).Speed = Globals.Monsters.RollCompanionDrop(_slots(index).Attack, element, traitLevel)
                                    End Select
                                End If

                                ' Speed is assigned only when the event fires. Otherwise its
                                ' existing value chooses among the three reward paths below.
                                If _slots(index).Speed = 0 Then
                                    Dim dog As System.Random
                                    Dim gains(2) As Integer
                                    ' The Random is seeded from Wins + traitLevel + findCount, so
                                    ' the same three values always give the same draws. Next(1,
                                    ' 100) returns 1 to 99 and Next(3, 5) returns 3 or 4. A
                                    ' findCount of 0 makes no draws.
                                    dog = New System.Random(_slots(index).Wins + traitLevel + findCount)
                                    For count As Integer = 1 To findCount
                                        Select Case dog.Next(1, 100) Mod 3
                                            ' Each material draw adds 3 or 4 times Level squared;
                                            ' Level 2 gives 12 or 16 per draw.
                                            Case 0
                                                '無属性素材
                                                gains(0) += dog.Next(3, 5) * Pow(Globals.Monsters.GetResearchValue(_slots(index).Attack, ItemDefinition2.ItemField.Level), 2)
                                            Case 1
                                                '属性素材
                                                gains(1) += dog.Next(3, 5) * Pow(Globals.Monsters.GetResearchValue(_slots(index).Attack, ItemDefinition2.ItemField.Level), 2)
                                            ' Each companion draw overwrites gains(2) but is
                                            ' granted at once with a count of 1 and reported, so
                                            ' every such draw is kept. The two material totals
                                            ' instead accumulate and are granted once after the
                                            ' loop.
                                            Case 2
                                                '専用素材
                                                gains(2) = Globals.Monsters.RollCompanionDrop(_slots(index).Attack, element, traitLevel)
                                                Globals.Monsters.ApplyCompanionGain(gains(2), 1)
                                                strRet = Helpers.AppendLine(strRet, "<color=#ff69b4>" & Globals.Monsters.GetCompanionName(gains(2)) & "</color>を見つけました")
                                            Case Else
                                        End Select

                                    Next
                                    ' Totals of 0 are neither granted nor reported.
                                    If gains(0) > 0 Then
                                        strRet = Helpers.AppendLine(strRet, "無属性素材" & gains(0) & "個を手に入れました")
                                        Globals.Monsters.AddGauge(GameDataStore.Element.None, gains(0))
                                    End If
                                    If gains(1) > 0 Then
                                        strRet = Helpers.AppendLine(strRet, Globals.Monsters.GetElementName(element) & "素材" & gains(1) & "個を手に入れました")
                                        Globals.Monsters.AddGauge(CType(element, GameDataStore.Element), gains(1))

                                    End If

                                ElseIf _slots(index).Speed = 501 OrElse _slots(index).Speed = 502 Then
                                    '----------------------------------------------------------------------
                                    'ランダムアイテム採取

                                    work = 10 * Pow(Globals.Monsters.GetResearchValue(_slots(index).Attack, ItemDefinition2.ItemField.Level), 2)
                                    ' The gathering amount is 10 times Level squared, scaled by
                                    ' findCount: a cut of 10 to 25 percent at 1, up to a boost of
                                    ' 10 to 25 percent at 5. Level 2 gives 40, which findCount 1
                                    ' cuts to between 30 and 36. A findCount outside 1 to 5 keeps
                                    ' the full amount.
                                    Select Case findCount
                                        Case 1
                                            work = Fix(work * (1 - Helpers.NextRandom(10, 25) / 100))
                                        Case 2
                                            work = Fix(work * (1 - Helpers.NextRandom(5, 15) / 100))
                                        Case 3
                                            work = Fix(work * (1 + Helpers.NextRandom(0, 7) / 100))
                                        Case 4
                                            work = Fix(work * (1 + Helpers.NextRandom(4, 14) / 100))
                                        Case 5
                                            work = Fix(work * (1 + Helpers.NextRandom(10, 25) / 100))
                                    End Select
                                    ' Speed 502 pays untyped material, and 501 pays material of
                                    ' the owner's element.
                                    If _slots(index).Speed = 502 Then
                                        Globals.Monsters.AddGauge(GameDataStore.Element.None, work)
                                        strRet &= vbCrLf & "無属性素材" & work & "個を手に入れました"
                                    Else
                                        Globals.Monsters.AddGauge(CType(element, GameDataStore.Element), work)
                                        strRet &= vbCrLf & Globals.Monsters.GetElementName(element) & "素材" & work & "個を手に入れました"
                                    End If


                                Else
                                    '----------------------------------------------------------------------
                                    'ランダムアイテム出現
                                    '個数を確定する
                                    work = 2 + _slots(index).Wins Mod 4
                                    ' A companion item from the event is granted 2 + (Wins Mod 4)
                                    ' times, so 2 to 5 copies.
                                    Globals.Monsters.ApplyCompanionGain(_slots(index).Speed, work)
                                    strRet &= vbCrLf & "<color=#ff69b4>" & Globals.Monsters.GetCompanionName(_slots(index).Speed) & "</color>を" & work & "個入手しました"
                                End If

                                '----------------------物事色々解禁------------------------
                                Dim unlockId As Integer = Globals.Monsters.GetResearchValue(_slots(index).Attack, ItemDefinition2.ItemField.Limit)
                                Dim unlockScore As Integer
                                ' Only a positive Limit value is used. The unlock score is Level *
                                ' 3 + traitLevel + findCount + (Wins Mod 10) and must reach Seed;
                                ' Level 3, traitLevel 2, findCount 3 and Wins 27 score 21.
                                If unlockId > 0 Then
                                    unlockScore = Globals.Monsters.GetResearchValue(_slots(index).Attack, ItemDefinition2.ItemField.Level) * 3
                                    unlockScore += traitLevel + findCount + _slots(index).Wins Mod 10
                                    If unlockScore >= Globals.Trophies.Seed Then
                                        'それは獲得可能になった
                                        GetPetStat(_slots(index).OwnerId, CType(unlockId, CharacterStats2.StatKind))
                                    End If
                                End If
                            Else
                                '----------------------------------------------------------------------
                                '遭難
                                If GetPlayerStatByKind(_slots(index).OwnerId, CharacterStats2.StatKind.Defense) > GetPlayerStatByKind(_slots(index).OwnerId, CharacterStats2.StatKind.Attack) Then
                                    ' For a stranded member, the higher of Defense and Attack
                                    ' decides whether the strand value is halved.
                                    levelMS = GetPlayerStatByKind(_slots(index).OwnerId, CharacterStats2.StatKind.Defense)
                                Else
                                    levelMS = GetPlayerStatByKind(_slots(index).OwnerId, CharacterStats2.StatKind.Attack)
                                End If

                                '計算
                                Dim strandValue As Integer = bysLevel * 9 + (_slots(index).Wins Mod (bysLevel + 2))
                                ' strandValue is bysLevel * 9 plus Wins Mod (bysLevel + 2). The
                                ' halving goes through Double and back to Integer with banker's
                                ' rounding: bysLevel 3 and Wins 27 give 29, and 14.5 becomes 14.
                                If levelMS > Pow(bysLevel, 2) * 10 Then strandValue /= 2

                                '失敗
                                strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は<color=#c0c0c0>" & Globals.Monsters.GetResearchName(_slots(index).Attack) & "</color>から帰還しません"
                                ' message carries the notice followed by two colon-separated
                                ' numbers, bysLevel squared times 50 and strandValue. bysLevel 3
                                ' and Wins 27 give ":450:29".
                                message = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "が遭難したようです:" & Pow(bysLevel, 2) * 50 & ":" & strandValue
                            End If

                        Else
                            ' On earlier days only the progress line is returned, while the
                            ' recovery computed above still applies.
                            strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は<color=#c0c0c0>" & Globals.Monsters.GetResearchName(_slots(index).Attack) & "</color>を探索中"
                        End If


                    Case CharacterStats.Phase2.Stage0
                        'ただ時間がたてば良い
                        placeId = Globals.Trophies.GetFacilityStat(Globals.Trophies.GetFacilityIdByUse(_slots(index).OwnerId), SessionData.ActionType.Combat)
                        ' placeId and rank come from the facility the owner is using, found
                        ' through GetFacilityIdByUse rather than Attack. element is read the same
                        ' way as in exploration.
                        rank = Globals.Trophies.CountFacilitySlots(Globals.Trophies.GetFacilityStat(Globals.Trophies.GetFacilityIdByUse(_slots(index).OwnerId), SessionData.ActionType.Physical), Globals.Trophies.GetMaterialStat(placeId, MaterialInfo.Element.Fire))
                        element = GetCreatureStat(GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength)
                        '----------------------------------------------------------------------
                        If GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.Stamina) > 0 Then
                            ' With Stamina above 0, energy depends on the Water stat. A value of 1
                            ' gives rank * 4, or rank * 7 when Fire is nonzero, plus Seed Mod
                            ' (rank * 3). A value of 16 gives 4 plus a small roll, and any other
                            ' value leaves work at 0. Example: rank 2, Fire 0 and Seed 5 give 13.
                            ' The Mod needs a rank of at least 1.
                            Select Case Globals.Trophies.GetMaterialStat(placeId, MaterialInfo.Element.Water)
                                Case 1
                                    If Globals.Trophies.GetMaterialStat(placeId, MaterialInfo.Element.Fire) = 0 Then
                                        work = rank * 4 + Globals.Trophies.Seed Mod (rank * 3)
                                    Else
                                        work = rank * 7 + Globals.Trophies.Seed Mod (rank * 3)
                                    End If
                                Case 16
                                    work = 4 + Helpers.NextRandom(0, 2)
                            End Select
                            SetPetEnergy(_slots(index).OwnerId, work)
                            strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は体を休めました"
                        Else
                            ' Otherwise one of three outcomes is picked: self-training with
                            ' recovery, a walk that brings back material, or a walk that finds a
                            ' companion item.
                            Select Case Helpers.NextRandom(1, 100) Mod 3
                                Case 0
                                    strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は自主訓練をした"
                                    recovery = Helpers.NextRandom(4, 6)
                                Case 1
                                    '探索をせず属性素材を手に入れる
                                    If _slots(index).Wins Mod 2 = 0 Then
                                        '無属性素材
                                        work = Globals.Trophies.Seed Mod 5 + 1
                                        ' The walk yields (Seed Mod 5) + 1 units: untyped material
                                        ' for an even Wins, the owner's element for an odd one.
                                        Globals.Monsters.AddGauge(GameDataStore.Element.None, work)
                                        strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は散歩をした" & vbCrLf & "無属性素材を" & work & "個集めてきました"
                                    Else
                                        '属性素材
                                        work = Globals.Trophies.Seed Mod 5 + 1
                                        Globals.Monsters.AddGauge(CType(element, GameDataStore.Element), work)
                                        strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は散歩をした" & vbCrLf & _
                                        Globals.Monsters.GetElementName(element) & "素材を" & work & "個集めてきました"
                                    End If
                                Case Else
                                    ' The companion id is Wins Mod 10 + 1, so 1 to 10. An odd Wins
                                    ' adds element * 100, so element 3 with Wins 37 gives 308.
                                    placeId = _slots(index).Wins Mod 10 + 1
                                    If _slots(index).Wins Mod 2 = 0 Then
                                        '専用+1素材
                                        Globals.Monsters.ApplyCompanionGain(placeId, 1)
                                    Else
                                        '専用+属性素材
                                        placeId += element * 100
                                        Globals.Monsters.ApplyCompanionGain(placeId, 1)
                                    End If
                                    strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は散歩をした" & vbCrLf & _
                                     "<color=#ff69b4>" & Globals.Monsters.GetCompanionName(placeId) & "</color>を見つけた"
                            End Select

                        End If

                        ' Wins is re-rolled so the next day's checks use a fresh value.
                        _slots(index).Wins = Helpers.NextRandom(1, 100)

                    Case CharacterStats.Phase2.Stage1
                        'アルバイトの内容:時給
                        GetTraitLevels(CType(GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.Karma), CharacterStats2.SkillSlot), posX, posY)

                        ' Attack holds the job id. Its item flags give the stat kind to test, the
                        ' required value, the wage and a target position compared with posX and
                        ' posY from GetTraitLevels.
                        Dim mainStat As Integer = Globals.Trophies.GetItemFlag(_slots(index).Attack, SlotRecord.SlotField.Value3)
                        Dim requiredValue As Integer = Globals.Trophies.GetItemFlag(_slots(index).Attack, SlotRecord.SlotField.Value4)
                        Dim wage As Integer = Globals.Trophies.GetItemFlag(_slots(index).Attack, SlotRecord.SlotField.Value1)
                        Dim targetX As Integer = Globals.Trophies.GetItemFlag(_slots(index).Attack, SlotRecord.SlotField.Value5)
                        Dim targetY As Integer = Globals.Trophies.GetItemFlag(_slots(index).Attack, SlotRecord.SlotField.Value6)

                        ' Each axis scores 3 for an exact match, 2 when one away and 1 when two
                        ' away, so position adds up to 6.
                        If posX = targetX Then
                            work += 3
                        ElseIf (posX = targetX - 1) OrElse (posX = targetX + 1) Then
                            work += 2
                        ElseIf (posX = targetX - 2) OrElse (posX = targetX + 2) Then
                            work += 1
                        End If

                        If posY = targetY Then
                            work += 3
                        ElseIf (posY = targetY - 1) OrElse (posY = targetY + 1) Then
                            work += 2
                        ElseIf (posY = targetY - 2) OrElse (posY = targetY + 2) Then
                            work += 1
                        End If

                        ' The stat check adds 5 at three times the requirement, 3 at twice and 1
                        ' at the requirement. It adds nothing from half the requirement up to it,
                        ' and subtracts 2 below half. work therefore ranges from -2 to 11.
                        If GetPlayerStatByKind(_slots(index).OwnerId, CType(mainStat, CharacterStats2.StatKind)) >= requiredValue * 3 Then
                            work += 5
                        ElseIf GetPlayerStatByKind(_slots(index).OwnerId, CType(mainStat, CharacterStats2.StatKind)) >= requiredValue * 2 Then
                            work += 3
                        ElseIf GetPlayerStatByKind(_slots(index).OwnerId, CType(mainStat, CharacterStats2.StatKind)) >= requiredValue Then
                            work += 1
                        ElseIf GetPlayerStatByKind(_slots(index).OwnerId, CType(mainStat, CharacterStats2.StatKind)) < requiredValue \ 2 Then
                            work -= 2
                        End If


                        ' Both outcome tests compare against (Seed + Wins) \ 2. If work * 8
                        ' reaches it, the result is a great success paying 1.5 times the wage.
                        ' Else, if (4 - work) * 10 reaches it, the job fails and pays half.
                        ' Otherwise the full wage is paid. Example: with a threshold of 45, work 6
                        ' gives 48 and a great success; work 2 gives 16 and 20, so the full wage.
                        If work * 8 >= (Globals.Trophies.Seed + _slots(index).Wins) \ 2 Then
                            strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は<color=#ffb6c1>" & Globals.Trophies.GetItemName(_slots(index).Attack) & "</color>に<color=#ff7d00>大成功</color>しました"
                            ' wage * 1.5 is a Double: a wage of 45 shows 67.5 in the report, while
                            ' CInt pays 68 by banker's rounding.
                            strRet &= vbCrLf & "アルバイト料" & wage * 1.5 & "を貰いました"
                            Globals.Trophies.SetMoney(CInt(wage * 1.5))
                        ElseIf (4 - work) * 10 >= (Globals.Trophies.Seed + _slots(index).Wins) \ 2 Then
                            strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は<color=#ffb6c1>" & Globals.Trophies.GetItemName(_slots(index).Attack) & "</color>に<color=#ff0000>失敗</color>しました"
                            strRet &= vbCrLf & "アルバイト料" & wage \ 2 & "を貰いました"
                            ' Integer division drops the remainder, so a wage of 45 pays 22.
                            Globals.Trophies.SetMoney(wage \ 2)
                        Else
                            strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "は<color=#ffb6c1>" & Globals.Trophies.GetItemName(_slots(index).Attack) & "</color>に<color=#00ffff>成功</color>しました"
                            strRet &= vbCrLf & "アルバイト料" & wage & "を貰いました"
                            Globals.Trophies.SetMoney(wage)
                        End If
                        ' The mood gain is wage \ 10 plus Seed Mod (wage \ 10), so a wage of 120
                        ' gives 12 plus 0 to 11. A wage below 10 makes the divisor 0, and Integer
                        ' Mod 0 throws.
                        SetPetMood(_slots(index).OwnerId, wage \ 10 + (Globals.Trophies.Seed Mod (wage \ 10)))
                        ' The counter and Wins change after the payout, so this day's tests used
                        ' the old Wins.
                        .Defense -= 1
                        _slots(index).Wins = Helpers.NextRandom(1, 100)
                        ' Wages below 50 give NextRandom(4, 6) recovery; higher wages give
                        ' NextRandom(6, 8).
                        If wage < 50 Then
                            recovery = Helpers.NextRandom(4, 6)
                        Else
                            recovery = Helpers.NextRandom(6, 8)
                        End If

                        Globals.Sounds.Play("お金")
                    Case CharacterStats.Phase2.Stage5
                        '育成
                        .Attack = Globals.Trophies.GetFacilityIdByUse(.OwnerId)
                        ' Attack is overwritten with the facility the owner is using before
                        ' placeId is read. Every later read of Attack in this phase therefore sees
                        ' that facility.
                        placeId = Globals.Trophies.GetFacilityStat(_slots(index).Attack, SessionData.ActionType.Combat)

                        ' A Water stat of 2 uses a table by slot count 1 to 3, with higher bases
                        ' when Fire is nonzero. A value of 16 gives 6 plus a roll. Other values or
                        ' slot counts leave work at 0 before the Grade9 perk total times 3 is
                        ' added.
                        Select Case Globals.Trophies.GetMaterialStat(placeId, MaterialInfo.Element.Water)
                            Case 2
                                If Globals.Trophies.GetMaterialStat(placeId, MaterialInfo.Element.Fire) = 0 Then
                                    Select Case Globals.Trophies.CountFacilitySlots(Globals.Trophies.GetFacilityStat(_slots(index).Attack, SessionData.ActionType.Physical), 0)
                                        Case 1
                                            work = 8 + Helpers.NextRandom(3, 5)
                                        Case 2
                                            work = 11 + Helpers.NextRandom(3, 5)
                                        Case 3
                                            work = 14 + Helpers.NextRandom(3, 5)
                                    End Select
                                Else
                                    Select Case Globals.Trophies.CountFacilitySlots(Globals.Trophies.GetFacilityStat(_slots(index).Attack, SessionData.ActionType.Physical), CInt(Globals.Trophies.GetMaterialStat(placeId, MaterialInfo.Element.Fire)))
                                        Case 1
                                            work = 10 + Helpers.NextRandom(3, 5)
                                        Case 2
                                            work = 14 + Helpers.NextRandom(3, 5)
                                        Case 3
                                            work = 18 + Helpers.NextRandom(3, 5)
                                    End Select
                                End If
                            Case 16
                                work = 6 + Helpers.NextRandom(3, 5)
                        End Select
                        work += Globals.Trophies.SumPerkValues(ItemRecord.Grade.Grade9) * 3

                        SetPetFlag(_slots(index).OwnerId, work)

                        ' Each milestone at 10, 30, 50, 70 and 90 is reported once. It needs
                        ' nurtureLevel at or above the mark and a GetMemberStage flag of 0, and
                        ' SetMemberStage then marks it. A jump past several marks reports all of
                        ' them in one call.
                        Dim nurtureLevel As Integer = GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.HpPercent)
                        strRet = colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "の育成をしています"
                        '初期のみ(10/30/50/70/90)
                        '10
                        If nurtureLevel >= 10 AndAlso GetMemberStage(_slots(index).OwnerId, 0) = 0 Then
                            strRet = Helpers.AppendLine(strRet, "<color=#adff2f>成長</color>は" & GetSpeciesShortName(GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.Focus)) & "のようです")
                            strRet = Helpers.AppendLine(strRet, "<color=#adff2f>" & GetStatName(CharacterStats2.StatKind.Hp) & "</color>は" & GetStatGradeText(_slots(index).OwnerId, CharacterStats2.StatKind.Hp, False))
                            SetMemberStage(_slots(index).OwnerId, 0)
                        End If
                        '30
                        If nurtureLevel >= 30 AndAlso GetMemberStage(_slots(index).OwnerId, 1) = 0 Then
                            strRet = Helpers.AppendLine(strRet, "<color=#adff2f>" & GetStatName(CharacterStats2.StatKind.Defense) & "</color>は" & GetStatGradeText(_slots(index).OwnerId, CharacterStats2.StatKind.Defense, False))
                            strRet = Helpers.AppendLine(strRet, "<color=#adff2f>" & GetStatName(CharacterStats2.StatKind.Attack) & "</color>は" & GetStatGradeText(_slots(index).OwnerId, CharacterStats2.StatKind.Attack, False))
                            SetMemberStage(_slots(index).OwnerId, 1)
                        End If
                        '50
                        If nurtureLevel >= 50 AndAlso GetMemberStage(_slots(index).OwnerId, 2) = 0 Then
                            strRet = Helpers.AppendLine(strRet, "<color=#adff2f>" & GetStatName(CharacterStats2.StatKind.Accuracy) & "</color>は" & GetStatGradeText(_slots(index).OwnerId, CharacterStats2.StatKind.Accuracy, False))
                            strRet = Helpers.AppendLine(strRet, "<color=#adff2f>" & GetStatName(CharacterStats2.StatKind.Evasion) & "</color>は" & GetStatGradeText(_slots(index).OwnerId, CharacterStats2.StatKind.Evasion, False))
                            SetMemberStage(_slots(index).OwnerId, 2)
                        End If
                        '70
                        If nurtureLevel >= 70 AndAlso GetMemberStage(_slots(index).OwnerId, 3) = 0 Then
                            strRet = Helpers.AppendLine(strRet, "<color=#adff2f>" & GetStatName(CharacterStats2.StatKind.MagicDefense) & "</color>は" & GetStatGradeText(_slots(index).OwnerId, CharacterStats2.StatKind.MagicDefense, False))
                            strRet = Helpers.AppendLine(strRet, "<color=#adff2f>" & GetStatName(CharacterStats2.StatKind.MagicAttack) & "</color>は" & GetStatGradeText(_slots(index).OwnerId, CharacterStats2.StatKind.MagicAttack, False))
                            SetMemberStage(_slots(index).OwnerId, 3)
                        End If
                        '90
                        If nurtureLevel >= 90 AndAlso GetMemberStage(_slots(index).OwnerId, 4) = 0 Then
                            '-----------------性格と覚えている技------------------
                            strRet = Helpers.AppendLine(strRet, "<color=#adff2f>性格</color>は" & GetTraitName(CType(GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.Karma), CharacterStats2.SkillSlot)) & "のようです")
                            ' Slots 0 to 5 are tried, and a line is added only for those where
                            ' TryGetPlayerStat returns True.
                            For slot As Integer = 0 To 5
                                If TryGetPlayerStat(_slots(index).OwnerId, slot, skillId, skillLevel) = True Then
                                    strRet = Helpers.AppendLine(strRet, GetSkillNote(skillId) & "(" & skillLevel & ")を覚えています")
                                End If
                            Next
                            SetMemberStage(_slots(index).OwnerId, 4)

                        End If
                        ' Nurturing ends when CurrentHp is 0 or below. In this phase Defense is
                        ' set to 0 directly instead of being counted down.
                        If GetPlayerCategoryValue(_slots(index).OwnerId, CharacterStats2.StatusField.CurrentHp) <= 0 Then
                            .Defense = 0
                            strRet = Helpers.AppendLine(strRet, colorOpen & GetPlayerName(_slots(index).OwnerId) & colorClose & "の育成が終わりました")

                        End If
                End Select
            End If
        End With

        ' strRet is still empty for an empty slot or an unhandled Phase.
        Return strRet
    End Function
    ''' <summary>
    ''' Sets flag number stage on the first Attributes entry whose Generation equals memberId. When
    ''' no entry matches, nothing is stored.
    ''' </summary>
    Private Sub SetMemberStage(ByVal memberId As Integer, ByVal stage As Integer)
        For Each tv As CharacterStats2 In Attributes
            With tv
                If .Generation = memberId Then
                    .SetFlag(stage)
                    Exit For
                End If
            End With
        Next tv
    End Sub
    ''' <summary>
    ''' Returns flag number stage from the first Attributes entry whose Generation equals memberId,
    ''' or 0 when none matches. For an unmatched member every milestone therefore reads as
    ''' unreported, and ProcessJob reports it again on each call.
    ''' </summary>
    Public Function GetMemberStage(ByVal memberId As Integer, ByVal stage As Integer) As Integer
        Dim value As Integer = 0
        For Each tv As CharacterStats2 In Attributes
            With tv
                If .Generation = memberId Then
                    value = .GetFlag(stage)
                    Exit For
                End If
            End With
        Next tv
        Return value
    End Function
End Class
