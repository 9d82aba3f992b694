' Builds the row lists behind the item creation, item upgrade and item summary screens, and
' retires a creature from the roster. All three row builders read SkillDefinitions and fill
' SortableRow columns in a fixed order, ending with the definition Id. The creation and upgrade
' builders filter by the facility's maximum level and its material type, both worked out from the
' facility's Combat and Physical stats. ProcessHarvest scores a creature's actions, pushes its
' buffs into the facility bonus, upgrades the facility, may grant a recipe and a hall of fame
' record, and then removes the creature from Attributes. Two helpers give a stamina limit check
' and Japanese stat labels.
Partial Public Class CreatureRoster

    ''' <summary>
    ''' Lists the definitions the player can newly create. A definition must be IsFull, have Value8
    ''' no higher than maxLevel, have its Value5 slot unlocked, and have a Value1 that passes both
    ''' type tests. It must also not match the Id held in any of the player's six slots.
    ''' </summary>
    Function BuildItemRows(ByVal playerId As Integer, ByVal facilityId As Integer) As ArrayList
        'アイテム作成用なので重複しない
        Dim row As SortableRow
        Dim weaponType As Integer
        Dim facilityType As Integer
        Dim rows As New ArrayList
        Dim ownedValue As Integer
        Dim ownedId As Integer
        ' The weapon type is found by mapping the player's Rarity category value through
        ' GetCreatureStat with Stamina.
        weaponType = GetCreatureStat(GetPlayerCategoryValue(playerId, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Stamina)
        Dim canCreate As Boolean
        Dim accuracy As Integer
        Dim slot As Integer
        canCreate = False
        Dim maxLevel As Integer
        ' maxLevel is the facility slot count, computed from the facility's Physical stat and the
        ' Fire material stat of its Combat stat. Definitions whose Value8 exceeds it are skipped.
        maxLevel = Globals.Trophies.CountFacilitySlots(Globals.Trophies.GetFacilityStat(facilityId, SessionData.ActionType.Physical), Globals.Trophies.GetMaterialStat(Globals.Trophies.GetFacilityStat(facilityId, SessionData.ActionType.Combat), MaterialInfo.Element.Fire))
        ' facilityType uses the same expression as the second argument to CountFacilitySlots
        ' above.
        facilityType = Globals.Trophies.GetMaterialStat(Globals.Trophies.GetFacilityStat(facilityId, SessionData.ActionType.Combat), MaterialInfo.Element.Fire)
        For Each definition As EnergyRecord In SkillDefinitions
            With definition
            If .IsFull = True AndAlso .Value8 <= maxLevel AndAlso IsSlotUnlocked(playerId, .Value5) = True Then '作成可能なら
                ' A Value1 of 0 passes this test, but it must still equal facilityType on the next
                ' line. So a type 0 definition is listed only when facilityType is also 0.
                If .Value1 = weaponType OrElse .Value1 = 0 Then
                    If .Value1 = facilityType Then
                        'チェックのために全武器種保持していてこれから作る武器と武器種がかぶっていれば作成不可
                        canCreate = True
                        ' canCreate is set to True again for each definition before the scan. The
                        ' scan covers slots 0 to 5 inclusive and stops at the first match.
                        For slot = 0 To 5
                            ' A slot whose TryGetPlayerStat fails is treated as empty and does not
                            ' block creation.
                            If TryGetPlayerStat(playerId, slot, ownedId, ownedValue) AndAlso ownedId = .Id Then
                                canCreate = False
                                Exit For
                            End If
                        Next
                        If canCreate = True Then
                            row = New SortableRow(10)
                            row.SetText(0, 0)
                            row.SetText(1, .Label)
                            row(2) = .Value1
                            row.SetText(3, .Value2)
                            ' A Value3 of 0 or below is shown as 100. For example, Value3 0 gives
                            ' column 4 the value 100, and Value3 35 gives 35.
                            If .Value3 > 0 Then
                                row.SetText(4, .Value3)
                            Else
                                row.SetText(4, 100)
                            End If
                            row.SetText(5, .Value6)
                            row.SetText(6, .Value7)
                            row.SetText(7, GetBodyPartName(.Value5))
                            ' accuracy is filled ByRef by ComputeAccuracy for this player and
                            ' definition.
                            ComputeAccuracy(playerId, .Id, accuracy)
                            row.SetText(8, accuracy)
                            row.SetText(9, GetSkillLevelValue(.Id, TrainingProgress.ProgressKind.Tier))
                            ' The Id in the last column lets the caller map a chosen row back to
                            ' its definition.
                            row.SetText(10, .Id)
                            rows.Add(row)
                            row = Nothing
                        End If
                    End If
                End If
            End If
            End With
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Lists the player's owned items that this facility can upgrade. It scans the six owned slots
    ''' rather than SkillDefinitions. An item is listed when its Value1 category equals facilityType
    ''' and its definition's Value8 is within maxLevel. Column 6 shows the owned value, and columns
    ''' 8 to 10 come from GetAttackParams.
    ''' </summary>
    Function BuildExtendedItemRows(ByVal playerId As Integer, ByVal facilityId As Integer) As ArrayList
        '強化（修理）メインなので強化していないやつの強化作成率が100%になる
        Dim row As SortableRow
        Dim weaponType As Integer
        Dim facilityType As Integer
        Dim definition As EnergyRecord
        Dim rows As New ArrayList
        Dim hitValue As Integer
        Dim ownedValue As Integer
        Dim ownedId As Integer
        Dim ownedExtra As Integer
        Dim attackValue As Integer
        Dim extraValue As Integer
        Dim slot As Integer
        Dim category As Integer
        Dim maxLevel As Integer

        maxLevel = Globals.Trophies.CountFacilitySlots(Globals.Trophies.GetFacilityStat(facilityId, SessionData.ActionType.Physical), Globals.Trophies.GetMaterialStat(Globals.Trophies.GetFacilityStat(facilityId, SessionData.ActionType.Combat), MaterialInfo.Element.Fire))
        weaponType = GetCreatureStat(GetPlayerCategoryValue(playerId, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Stamina)
        facilityType = Globals.Trophies.GetMaterialStat(Globals.Trophies.GetFacilityStat(facilityId, SessionData.ActionType.Combat), MaterialInfo.Element.Fire)
        For slot = 0 To 5
            ' ownedId is reset for each slot, so the greater than 0 test reads only what this
            ' slot's call sets.
            ownedId = 0
            If TryGetPlayerStat(playerId, slot, ownedId, ownedValue, ownedExtra) AndAlso ownedId > 0 Then
                ' The category is read through GetSkillValue before the definition lookup.
                category = GetSkillValue(ownedId, EnergyRecord.EnergySlot.Value1)
                If category = facilityType Then
                    ' Definitions are keyed by "ID" followed by the number, so an owned id of 42
                    ' is looked up as "ID42".
                    definition = CType(SkillDefinitions("ID" & ownedId), EnergyRecord)
                    If definition.Value8 <= maxLevel Then
                        row = New SortableRow(11)
                        row.SetText(0, 0)
                        row.SetText(1, definition.Label)
                        row(2) = definition.Value1
                        row.SetText(3, definition.Value2)
                        If definition.Value3 > 0 Then
                            row.SetText(4, definition.Value3)
                        Else
                            row.SetText(4, 100)
                        End If
                        row.SetText(5, definition.Value6)
                        ' This column holds the owned value instead of the definition's Value7,
                        ' which BuildItemRows shows here.
                        row.SetText(6, ownedValue)
                        row.SetText(7, GetBodyPartName(GetSkillValue(ownedId, EnergyRecord.EnergySlot.Value5)))
                        ' GetAttackParams fills attackValue, hitValue and extraValue ByRef, using
                        ' the slot's extra value.
                        GetAttackParams(playerId, ownedId, ownedExtra, attackValue, hitValue, extraValue)
                        row.SetText(8, attackValue)
                        row.SetText(9, hitValue)
                        row.SetText(10, extraValue)

                        row.SetText(11, definition.Id)
                        rows.Add(row)
                        row = Nothing
                    End If
                End If
            End If
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Lists every IsFull definition with no player or facility filtering. It has 10 columns: the
    ''' label first and the Id last.
    ''' </summary>
    Function BuildSummaryRows() As ArrayList
        Dim row As SortableRow
        Dim rows As New ArrayList
        For Each definition As EnergyRecord In SkillDefinitions
            With definition
            If .IsFull = True Then
                row = New SortableRow(9)
                row.SetText(0, .Label)
                row(1) = .Value1
                row.SetText(2, .Value2)
                If .Value3 > 0 Then
                    row.SetText(3, .Value3)
                Else
                    row.SetText(3, 100)
                End If
                row.SetText(4, .Value7)
                row.SetText(5, .Value6)
                row.SetText(6, GetBodyPartName(.Value5))
                ' Value8 is shown raw here. It is the same value the other two builders compare
                ' against maxLevel.
                row.SetText(7, .Value8)
                row.SetText(8, GetSkillCategoryName(.Value9))
                row.SetText(9, .Id)
                rows.Add(row)
                row = Nothing
            End If
            End With
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Finds the first creature in Attributes whose Generation equals id and retires it. The love,
    ''' recipe and hall of fame lines are returned, while message receives the facility upgrade
    ''' text. If no creature matches, both strings stay empty.
    ''' </summary>
    Function ProcessHarvest(ByVal id As Integer, ByRef message As String) As String
        Dim buffValue As Integer
        Dim buffId As Integer
        Dim result As String
        result = ""
        message = ""
        For Each creature As CharacterStats2 In Attributes
            With creature
            If .Generation = id Then
                Dim actions As ArrayList = .GetActions()
                ' Each action whose Value4 is 0 adds 2 to the power (n − 1), where n is its
                ' tournament value from 1 to 6. Any other value adds nothing, and repeated values
                ' add up. For example, actions valued 1, 3 and 6 give 1 + 4 + 32 = 37.
                Dim elementScore As Integer = 0
                Dim loved As Boolean = False
                For Each entry As GridRecord In actions
                    With entry
                    If .Value4 = 0 Then
                        Select Case Globals.Trophies.GetTournamentValue(.Value2, ProgressRecord.ProgressSlot.Value1)
                            Case 1
                                elementScore += 1
                            Case 2
                                elementScore += 2
                            Case 3
                                elementScore += 4
                            Case 4
                                elementScore += 8
                            Case 5
                                elementScore += 16
                            Case 6
                                elementScore += 32
                        End Select
                    End If
                    End With
                Next

                ' The fatigue needed for love depends on the facility level read before the
                ' upgrade. Level 0 needs 50, level 1 needs 100 and level 2 needs 150. Levels 3 to
                ' 8 need 250 to 750 in steps of 100, and any other level needs 900. For example,
                ' level 4 with fatigue 349 is not loved.
                Select Case Globals.Monsters.GetFacilityValue(.Bonus, CoreData.CoreAttribute.Level)
                        Case 0
                            If .Fatigue >= 50 Then
                                loved = True
                            End If
                        Case 1
                            If .Fatigue >= 100 Then
                                loved = True
                            End If
                        Case 2
                            If .Fatigue >= 150 Then
                                loved = True
                            End If
                        Case 3
                            If .Fatigue >= 250 Then
                                loved = True
                            End If
                        Case 4
                            If .Fatigue >= 350 Then
                                loved = True
                            End If
                        Case 5
                            If .Fatigue >= 450 Then
                                loved = True
                            End If
                        Case 6
                            If .Fatigue >= 550 Then
                                loved = True
                            End If
                        Case 7
                            If .Fatigue >= 650 Then
                                loved = True
                            End If
                        Case 8
                            If .Fatigue >= 750 Then
                                loved = True
                            End If
                        Case Else
                            If .Fatigue >= 900 Then
                                loved = True
                            End If
                    End Select


                Dim slot As Integer
                ' All six slots go to SetFacilityBonus. A slot whose TryGetBuff fails is sent as 0/0, so
                ' nothing left from an earlier slot's buff is passed on. This loop runs before UpgradeFacility
                ' reads .Bonus.
                For slot = 0 To 5
                    If .TryGetBuff(slot, buffId, buffValue) = False Then
                        buffId = 0
                        buffValue = 0
                    End If
                    Globals.Monsters.SetFacilityBonus(.Bonus, slot, buffId, buffValue)
                Next

                Dim chaosValue As Integer
                ' Integer division truncates before the sum: TurnIndex 200, mana 40, elementScore 5,
                ' level 10 gives 20 + 5 + 10 = 35. Mana above TurnIndex makes the first term negative.
                chaosValue = (Globals.Trophies.TurnIndex - .GetMana()) \ 8 + elementScore + .Level
                'if + addが0とかだとカオスパラメーターのランダムが0～になる

                message = Globals.Monsters.UpgradeFacility(.Bonus, elementScore, chaosValue)
                ' The facility stat summary is appended after UpgradeFacility has run, so it is
                ' built after the upgrade.
                message = Helpers.AppendLine(message, Globals.Monsters.BuildFacilityStatSummary())

                If loved = True Then
                    '愛情込められた
                    Dim moveId As Integer
                    ' The facility level is read again here, after UpgradeFacility, while the love
                    ' threshold above used the value read before it.
                    moveId = FindMoveAtLevel(.Rarity, Globals.Monsters.GetFacilityValue(.Bonus, CoreData.CoreAttribute.Level))
                    result = Helpers.AppendLine(result, "<color=#bfbfdf>" & .Name & "</color>" & "は愛情に包まれていました")
                    ' A moveId of 0 or below grants no recipe, but the love line has already been
                    ' added.
                    If moveId > 0 Then
                        RefreshCreature(moveId)
                        result = Helpers.AppendLine(result, "<color=#98fb98>" & Globals.Items.GetCreatureName(moveId) & "</color>のレシピを入手しました")
                    End If
                End If

                Dim hallOfFame As Boolean
                hallOfFame = False
                ' Rank 6 always enters the hall of fame, and Rank 5 enters only when elementScore
                ' is at least 100, for example 32 + 32 + 32 + 4. No other rank enters.
                If .Rank = 6 Then
                    '殿堂入り（強制）
                    hallOfFame = True
                ElseIf .Rank = 5 Then
                    '魔術師の塔迷宮奥
                    If elementScore >= 100 Then
                        hallOfFame = True
                    End If
                End If

                If hallOfFame = True Then
                    Dim recordId As Integer
                    ' recordId is taken before AddMonster and reused below, which ties the buff
                    ' and training entries to this record.
                    recordId = Globals.Trophies.NextFreeMonsterId()
                    'hof新規登録
                    Dim record As New ConfigRecord
                    record.Id = recordId
                    ' The stats are not stored in StatKind order: Accuracy goes to Value3 and
                    ' Evasion to Value5. Anything that reads these records depends on this slot
                    ' mapping.
                    record.Value1 = .GetCurrentStat(CharacterStats2.StatKind.Hp)
                    record.Value2 = .GetCurrentStat(CharacterStats2.StatKind.Attack)
                    record.Value5 = .GetCurrentStat(CharacterStats2.StatKind.Evasion)
                    record.Value3 = .GetCurrentStat(CharacterStats2.StatKind.Accuracy)
                    record.Value4 = .GetCurrentStat(CharacterStats2.StatKind.Defense)
                    record.Value6 = .GetCurrentStat(CharacterStats2.StatKind.MagicAttack)
                    record.Value7 = .GetCurrentStat(CharacterStats2.StatKind.MagicDefense)
                    record.Value8 = .GetCurrentStat(CharacterStats2.StatKind.Agility)
                    record.Value13 = .Level
                    record.Value11 = .Rank
                    record.Value18 = .Focus
                    record.Value14 = .Bonus
                    record.Value15 = .Karma
                    record.Value10 = Globals.Trophies.TurnIndex
                    record.Value9 = .Mana
                    record.Value16 = .Fatigue
                    record.Value17 = .Hunger
                    record.Label = .Name
                    record.Value12 = .Rarity
                    Globals.Trophies.AddMonster(record)

                    ' The buffs are read again, and only slots whose TryGetBuff succeeds are
                    ' written. The earlier loop sent 0/0 for failed slots instead.
                    For slot = 0 To 5
                        If .TryGetBuff(slot, buffId, buffValue) Then
                            Globals.Trophies.AddMonsterRecord(recordId, buffId, buffValue, .GetBuffTurns(buffId))
                        End If
                    Next
                    ' Every action is copied, including those with a nonzero Value4 that
                    ' elementScore ignored.
                    For Each entry As GridRecord In actions
                        With entry
                        Globals.Trophies.AddTraining(recordId, .Value2, .Value3, .Value4)
                        End With
                    Next

                    result = Helpers.AppendLine(result, "<color=#bfbfdf>" & .Name & "</color>" & "は殿堂入りしました")
                End If

                Dim name As String
                ' The name is captured here because Attributes.Remove is keyed by name.
                name = .Name

                ClearSlotId(id)
                Attributes.Remove(name)
                ' Exit For is needed because Attributes was just modified inside its own For Each.
                ' It also means at most one creature is processed.
                Exit For
            End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Limit 0 always passes. Limits 1 to 4 pass only when Stamina is below 80, 60, 40 or 20 in
    ''' turn, and limit 5 or any other value fails. For example, limit 2 passes with Stamina 59 but
    ''' fails with 60.
    ''' </summary>
    Private Function IsWithinStatLimit(ByVal playerId As Integer, ByVal limitLevel As Integer) As Boolean
        Select Case limitLevel
            Case 0
                Return True
            Case 1
                If GetPlayerCategoryValue(playerId, CharacterStats2.StatusField.Stamina) >= 80 Then
                    Return False
                Else
                    Return True
                End If
            Case 2
                If GetPlayerCategoryValue(playerId, CharacterStats2.StatusField.Stamina) >= 60 Then
                    Return False
                Else
                    Return True
                End If
            Case 3
                If GetPlayerCategoryValue(playerId, CharacterStats2.StatusField.Stamina) >= 40 Then
                    Return False
                Else
                    Return True
                End If
            Case 4
                If GetPlayerCategoryValue(playerId, CharacterStats2.StatusField.Stamina) >= 20 Then
                    Return False
                Else
                    Return True
                End If
            Case 5
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Maps the eight stat kinds to short Japanese labels, and returns an empty string for any
    ''' other kind.
    ''' </summary>
    Public Function GetStatName(ByVal kind As CharacterStats2.StatKind) As String
        Select Case kind
            Case CharacterStats2.StatKind.Hp
                Return "体力"
            Case CharacterStats2.StatKind.Attack
                Return "攻撃"
            Case CharacterStats2.StatKind.Accuracy
                Return "命中"
            Case CharacterStats2.StatKind.Evasion
                Return "回避"
            Case CharacterStats2.StatKind.Defense
                Return "防御"
            Case CharacterStats2.StatKind.MagicAttack
                Return "魔攻"
            Case CharacterStats2.StatKind.MagicDefense
                Return "魔防"
            Case CharacterStats2.StatKind.Agility
                Return "敏捷"
            Case Else
                Return ""
        End Select
    End Function

End Class
