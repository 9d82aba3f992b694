' Holds the creature, enemy and skill tables as keyed Collections and turns their rows into
' Formation objects, description text and combat numbers. BuildMonster assembles a player creature
' from per-creature lookups, BuildSkill assembles an enemy from one SkillRecords row plus its
' SkillEffects rows, and GetSkillIds picks a shuffled set of enemy ids using tournament filters.
' Effects rows are grouped by the owner id in Value1 and addressed by 1-based position, so
' GetSkillDescription pairs CountEffects with TryGetEffect. TakeActionMessage, MarkSkillUsed and
' ClearActionEntry change completion state on ActionEntries and SkillDefinitions rows, and the
' IsFull-based queries read that state back. Keyed lookups use the form "ID" & number and throw
' when that key is absent.
Partial Public Class CreatureRoster

    ''' <summary>
    ''' Flags are held as FlagRecord rows keyed "ID" &amp; n; IsSlotUnlocked and IsSkillUnlockedFor
    ''' read them from the Unlocks collection, which stores the same row type.
    ''' </summary>
    Private Flags As Collection
    Private Unlocks As Collection
    Private Traits As Collection
    ''' <summary>
    ''' Enemy rows (UnitRecord2), keyed "ID" &amp; id for BuildSkill and enumerated in insertion
    ''' order by GetSkillIds and GetSkillName, which match on Value1.
    ''' </summary>
    Private SkillRecords As Collection
    ''' <summary>
    ''' TrainingProgress rows keyed by skill id; ComputeAccuracy, GetSkillLevelValue and
    ''' ResetSkillLevel look them up by key.
    ''' </summary>
    Private SkillLevels As Collection
    ''' <summary>
    ''' DojoRecord rows keyed by skill id, supplying Technique for hit rate and Spirit/Endurance for
    ''' GetAttackParams.
    ''' </summary>
    Private Equipments As Collection
    Private Cooldowns As Collection
    ''' <summary>
    ''' CounterRecord rows scanned in order: Value1 is the species, Value3 the rank or level
    ''' threshold, Value4 the skill id handed out.
    ''' </summary>
    Private ActionEntries As Collection
    ''' <summary>
    ''' RangeRecord rows owned by the id in Value1; their order within one owner defines the 1-based
    ''' positions TryGetEffect uses.
    ''' </summary>
    Private Effects As Collection
    ''' <summary>
    ''' ScoreRecord rows giving an enemy's starting units: Value1 enemy id, Value2 1-based slot,
    ''' Value3 unit value, Value4 unit level.
    ''' </summary>
    Private SkillEffects As Collection
    Private Commands As Collection
    ''' <summary>
    ''' EnergyRecord rows keyed "ID" &amp; skill id; IsFull is the completion flag that
    ''' MarkSkillUsed sets through Finish.
    ''' </summary>
    Private SkillDefinitions As Collection
    ''' <summary>
    ''' CharacterStats2 rows matched on Generation by SetAttributeValue.
    ''' </summary>
    Private Attributes As Collection
    Private Labels As Collection
    Private _slots As CharacterStats()
    Private Const ResourcePrefix As String = "cMngMonster_"
    Private Const SlotCount As Integer = 4

    'モンスター生成
    Public Function BuildMonster(ByVal e As Integer) As Formation
        Dim unitLevel As Integer
        Dim unitValue As Integer
        Dim slot As Integer
        Dim stat As Integer
        Dim aptitude As Integer
        ' The fourth constructor argument is False here and True in BuildSkill, which is the only
        ' difference in how the two builders create a Formation; the third argument is the
        ' creature's Rarity field, the same value TakeActionMessage and IsSlotUnlocked treat as
        ' the species.
        Dim monster As New Formation(e, GetPlayerName(e), GetPlayerCategoryValue(e, CharacterStats2.StatusField.Rarity), False)
        With monster
            .SetExtraHits(GetPlayerCategoryValue(e, CharacterStats2.StatusField.Charm))
            .SetMorale(GetPlayerCategoryValue(e, CharacterStats2.StatusField.Hunger))
            .SetRank(GetPlayerCategoryValue(e, CharacterStats2.StatusField.Rank))
            .SetShape(GetPlayerCategoryValue(e, CharacterStats2.StatusField.Karma))
            .SetPower(GetPlayerCategoryValue(e, CharacterStats2.StatusField.Stamina))
            ' Unit slots are 0-based, 0 to 5; a slot is only written when TryGetPlayerStat reports
            ' a value, so slots it rejects keep whatever Formation starts with.
            For slot = 0 To 5
                If TryGetPlayerStat(e, slot, unitValue, unitLevel) Then
                    .SetUnit(slot, unitValue, unitLevel)
                End If
            Next slot
            '能力値設定
            For stat = 1 To 8
                .SetGauge(stat, GetPlayerStatByKind(e, stat))
            Next stat
            For aptitude = 1 To 6
                .SetEquipment(aptitude, GetPetNumeric(e, aptitude))
            Next aptitude
        End With
        Return monster
    End Function

    '敵生成
    Public Function BuildSkill(ByVal e As Integer) As Formation
        ' Keyed lookup, so an unknown enemy id throws here before any Formation is built.
        Dim record As UnitRecord2 = SkillRecords.Item("ID" & e)
        Dim enemy As New Formation(e, record.Name, record.Value7, True)
        With enemy
            ' HP is stored multiplied by four: a row with Value8 = 25 yields an HP gauge of 100.
            .SetGauge(CharacterStats2.StatKind.Hp, record.Value8 * 4)
            .SetGauge(CharacterStats2.StatKind.Attack, record.Value9)
            .SetGauge(CharacterStats2.StatKind.Defense, record.Value11)
            .SetGauge(CharacterStats2.StatKind.MagicDefense, record.Value12)
            .SetGauge(CharacterStats2.StatKind.MagicAttack, record.Value10)
            .SetGauge(CharacterStats2.StatKind.Accuracy, record.Value13)
            .SetGauge(CharacterStats2.StatKind.Evasion, record.Value14)
            ' Agility is not read from the row; it comes from the creature stat table for the
            ' species in Value7, the same value passed to the constructor above.
            .SetGauge(CharacterStats2.StatKind.Agility, GetCreatureStat(record.Value7, CharacterStats3.StatKind.Speed))
            .SetRank(record.Value5)
            ' ExtraHits and Power are re-rolled on every call, so two enemies built from the same
            ' id can differ.
            .SetExtraHits(Helpers.NextRandom(0, record.Value2))
            ' The upper bound shrinks as Value2 grows and the draw is halved with integer
            ' division: with Value2 = 3 the bound is (7 - 3) * 10 = 40, and a draw of 33 gives 33
            ' \ 2 = 16.
            .SetPower(Helpers.NextRandom(0, (7 - record.Value2) * 10) \ 2)
            ' Scans every SkillEffects row rather than a keyed subset; rows for this enemy store
            ' 1-based slots, converted to the 0-based SetUnit index by subtracting one.
            For Each effect As ScoreRecord In SkillEffects
                With effect
                    If .Value1 = e Then
                        enemy.SetUnit(.Value2 - 1, .Value3, .Value4)
                    End If
                End With
            Next effect
        End With
        Return enemy
    End Function

    '条件に合うIDをランダムな順で返す
    Public Function GetSkillIds(ByVal e As Integer) As Integer()
        ' All filters come from the tournament progress entry e: Value2 is how many ids to return,
        ' Value6 the required group, Value7/Value8 the level bounds and Value9 the category.
        Dim count As Integer = CInt(Globals.Trophies.GetTournamentValue(e, ProgressRecord.ProgressSlot.Value2))
        Dim result() As Integer
        Dim matchCount As Integer
        Dim groupId As Integer = CInt(Globals.Trophies.GetTournamentValue(e, ProgressRecord.ProgressSlot.Value6))
        Dim matches() As Integer
        Dim maxLevel As Integer = CInt(Globals.Trophies.GetTournamentValue(e, ProgressRecord.ProgressSlot.Value7))
        Dim minLevel As Integer = CInt(Globals.Trophies.GetTournamentValue(e, ProgressRecord.ProgressSlot.Value8))
        Dim category As Integer = CInt(Globals.Trophies.GetTournamentValue(e, ProgressRecord.ProgressSlot.Value9))
        Dim index As Integer
        Dim shuffled() As Integer
        ' The caller must configure at least count matching enemies, because the copy loop at the
        ' end reads shuffled up to index count - 1.
        ReDim result(0 To count - 1)
        matchCount = 0
        ' First pass only counts matches so the array can be sized exactly; the second pass
        ' repeats the identical filter to fill it, so both conditions must be changed together.
        For Each record As UnitRecord2 In SkillRecords
            If record.Value2 = groupId Then
                ' A bound of zero disables that filter: with maxLevel = 0 and minLevel = 10 every
                ' record in the group with Value6 of 10 or more passes.
                If maxLevel = 0 OrElse record.Value6 <= maxLevel Then
                    If minLevel = 0 OrElse record.Value6 >= minLevel Then
                        If category = 0 OrElse record.Value4 = category Then
                            matchCount += 1
                        End If
                    End If
                End If
            End If
        Next record
        ReDim matches(0 To matchCount - 1)
        matchCount = 0
        For Each record As UnitRecord2 In SkillRecords
            If record.Value2 = groupId Then
                If maxLevel = 0 OrElse record.Value6 <= maxLevel Then
                    If minLevel = 0 OrElse record.Value6 >= minLevel Then
                        If category = 0 OrElse record.Value4 = category Then
                            matches(matchCount) = record.Value1
                            matchCount += 1
                        End If
                    End If
                End If
            End If
        Next record
        ' Ordering by a fresh Guid per element gives a random permutation; taking the first count
        ' entries then picks count distinct ids without repeats.
        shuffled = (From id As Integer In matches Order By Guid.NewGuid).ToArray
        For index = 0 To count - 1
            result(index) = shuffled(index)
        Next index
        Return result
    End Function

    '敵の名前を返す
    Public Function GetSkillName(ByVal e As Integer) As String
        ' Linear scan matching Value1 instead of the keyed lookup, so an unknown id returns an
        ' empty string rather than throwing.
        For Each record As UnitRecord2 In SkillRecords
            If record.Value1 = e Then
                Return record.Name
            End If
        Next record
        Return ""
    End Function

    '敵の能力の説明を返す
    Public Function GetSkillDescription(ByVal e As Integer) As String
        Dim chance As Integer
        Dim amount As Integer
        Dim side As Integer
        Dim kind As Formation.ConditionKind
        Dim result As String = ""
        Dim definition As EnergyRecord
        Dim effectCount As Integer
        Dim selfText As String
        Dim otherText As String
        Dim index As Integer
        ' Any exception, including a missing "ID" key in SkillDefinitions, is swallowed and the
        ' text built so far is returned; a failed lookup on the first line therefore yields an
        ' empty string.
        Try
            definition = SkillDefinitions.Item("ID" & e)
            effectCount = CountEffects(e)
            selfText = ""
            otherText = ""
            ' Value2 = 1 selects a handful of skills whose damage rule is described by id; for
            ' other Value2 values only id 93 gets a special first line.
            Select Case definition.Value2
                Case 1
                    Select Case e
                        Case 125
                            result = "20固定ダメージ"
                        Case 183
                            result = "50固定ダメージ"
                        Case 20
                            result = "体力差がダメージ"
                        Case 75
                            result = "体力が多いほどダメージ"
                    End Select
                Case Else
                    If e = 93 Then
                        result = "相手の体力が半分以下だとダメージ1.5倍"
                    End If
            End Select
            ' Helpers.AppendLine builds the multi-line result one line at a time, so the lines
            ' appear in the order these checks run.
            If definition.Value3 = 0 AndAlso definition.Value2 > 0 Then
                result = Helpers.AppendLine(result, "物理ダメージ")
            End If
            ' Multi-hit count is shown only above one: Value4 = 3 appends the line "3回攻撃".
            If definition.Value4 > 1 Then
                result = Helpers.AppendLine(result, definition.Value4 & "回攻撃")
            End If
            If effectCount > 0 Then
                ' Positions run 1 to effectCount because TryGetEffect counts matching rows from 1;
                ' each call rescans the whole Effects collection.
                For index = 1 To effectCount
                    If TryGetEffect(e, index, chance, side, kind, amount) Then
                        ' Side 0 describes effects aimed at the opponent and collects them in
                        ' otherText; any other side collects into selfText.
                        If side = 0 Then
                            Select Case kind
                                Case Formation.ConditionKind.Condition2
                                    otherText = Helpers.AppendLine(otherText, "与えた状態異常に耐性")
                                Case Formation.ConditionKind.Condition3
                                    ' For most kinds the chance field only switches between two
                                    ' wordings: zero gives the plain text, non-zero the occasional
                                    ' or high-probability variant.
                                    If chance = 0 Then
                                        otherText = Helpers.AppendLine(otherText, "状態異常を受けない")
                                    Else
                                        otherText = Helpers.AppendLine(otherText, "たまに状態異常を受けない")
                                    End If
                                Case Formation.ConditionKind.Condition4
                                    If chance = 0 Then
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.1倍")
                                    Else
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.1倍（高確率）")
                                    End If
                                Case Formation.ConditionKind.Condition5
                                    If chance = 0 Then
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.1倍")
                                    Else
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.1倍（高確率）")
                                    End If
                                Case Formation.ConditionKind.Condition6
                                    If chance = 0 Then
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.5倍（高確率）")
                                    Else
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ2倍（高確率）")
                                    End If
                                Case Formation.ConditionKind.Condition7
                                    If chance = 0 Then
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.1倍")
                                    Else
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.1倍（高確率）")
                                    End If
                                Case Formation.ConditionKind.Condition8
                                    If chance = 0 Then
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.1倍")
                                    Else
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.1倍（高確率）")
                                    End If
                                Case Formation.ConditionKind.Condition9
                                    If chance = 0 Then
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ1.5倍（高確率）")
                                    Else
                                        otherText = Helpers.AppendLine(otherText, "与ダメージ2倍（高確率）")
                                    End If
                                Case Formation.ConditionKind.Condition19
                                    otherText = Helpers.AppendLine(otherText, "相手の攻撃に力と速さ習得")
                                Case Formation.ConditionKind.Condition20
                                    otherText = Helpers.AppendLine(otherText, "相手の攻撃に力と速さ習得")
                                Case Formation.ConditionKind.Condition21
                                    otherText = Helpers.AppendLine(otherText, "相手の攻撃を弱体化")
                                Case Formation.ConditionKind.Condition22
                                    otherText = Helpers.AppendLine(otherText, "相手の攻撃を弱体化")
                                Case Formation.ConditionKind.Condition1
                                    otherText = Helpers.AppendLine(otherText, "相手の攻撃を無効化")
                                Case Formation.ConditionKind.Condition18
                                    ' Condition18 has no generic text; only the listed skill ids
                                    ' produce a line, and any other id adds nothing.
                                    Select Case e
                                        Case 30
                                            otherText = Helpers.AppendLine(otherText, "魔法を受け付けない")
                                        Case 35
                                            otherText = Helpers.AppendLine(otherText, "魔法を受け付けない")
                                        Case 66
                                            otherText = Helpers.AppendLine(otherText, "相手の魔法を無効化")
                                        Case 67
                                            otherText = Helpers.AppendLine(otherText, "相手の魔法を弱体化")
                                        Case 68
                                            otherText = Helpers.AppendLine(otherText, "相手の魔法を跳ね返す")
                                        Case 69
                                            otherText = Helpers.AppendLine(otherText, "相手の魔法を跳ね返す")
                                    End Select
                                ' A range case on the enum, so it matches every kind whose
                                ' underlying value lies between Condition10 and Condition16, and
                                ' DescribeStatChange supplies the stat name and direction.
                                Case Formation.ConditionKind.Condition10 To Formation.ConditionKind.Condition16
                                    If chance = 0 Then
                                        otherText = Helpers.AppendLine(otherText, "相手の" & DescribeStatChange(kind, amount))
                                    Else
                                        otherText = Helpers.AppendLine(otherText, "たまに相手の" & DescribeStatChange(kind, amount))
                                    End If
                            End Select
                        Else
                            Select Case kind
                                Case Formation.ConditionKind.Condition23
                                    selfText = Helpers.AppendLine(selfText, "障壁を張る")
                                ' On the self side the stat-change text ignores the chance field
                                ' and always uses the plain wording.
                                Case Formation.ConditionKind.Condition10 To Formation.ConditionKind.Condition16
                                    selfText = Helpers.AppendLine(selfText, "自分の" & DescribeStatChange(kind, amount))
                                Case Formation.ConditionKind.Condition1
                                    selfText = Helpers.AppendLine(selfText, "自分の先制率が上がる")
                                Case Formation.ConditionKind.Condition18
                                    Select Case e
                                        Case 42
                                            selfText = Helpers.AppendLine(selfText, "会心率が上がる")
                                        Case 47
                                            selfText = Helpers.AppendLine(selfText, "物理ダメージを受けると反撃（高確率）")
                                        Case 63
                                            selfText = Helpers.AppendLine(selfText, "自分がダメージを受けると力上昇（高確率）")
                                        Case 151
                                            selfText = Helpers.AppendLine(selfText, "与ダメージ1.2倍")
                                        Case 152
                                            selfText = Helpers.AppendLine(selfText, "与ダメージ1.5倍（特定の条件で）")
                                    End Select
                            End Select
                        End If
                    End If
                Next index
                ' Self-targeted lines are appended before opponent-targeted lines, regardless of
                ' the order the effects were stored.
                If selfText <> "" Then
                    result = Helpers.AppendLine(result, selfText)
                End If
                If otherText <> "" Then
                    result = Helpers.AppendLine(result, otherText)
                End If
            Else
                ' The placeholder appears only when the skill has no effects at all; a skill whose
                ' effects all fall outside the cases above can still return an empty string.
                If result = "" Then
                    result = "特になし"
                End If
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

    '能力上昇の付与能力の説明テキストを返す
    Private Function DescribeStatChange(ByVal e As Formation.ConditionKind, ByVal amount As Integer) As String
        ' Combines a stat label chosen by kind with a direction suffix chosen by amount:
        ' Condition12 with -2 gives "防御が大きく下がる".
        Dim text As String
        Select Case e
            Case Formation.ConditionKind.Condition10
                text = "攻撃"
            Case Formation.ConditionKind.Condition12
                text = "防御"
            Case Formation.ConditionKind.Condition15
                text = "回避"
            Case Formation.ConditionKind.Condition11
                text = "魔攻"
            Case Formation.ConditionKind.Condition13
                text = "魔防"
            Case Formation.ConditionKind.Condition14
                text = "命中"
            Case Formation.ConditionKind.Condition16
                text = "敏捷"
            Case Else
                text = ""
        End Select
        ' Amounts other than ±1 and ±2 leave the bare stat label, and a kind outside the seven
        ' cases leaves only the suffix.
        Select Case amount
            Case 1
                text &= "が上がる"
            Case 2
                text &= "が大きく上がる"
            Case -1
                text &= "が下がる"
            Case -2
                text &= "が大きく下がる"
        End Select
        Return text
    End Function

    ''' <summary>
    ''' True when any Effects row owned by e has kind value 1 in Value4, the field TryGetEffect
    ''' returns as kind.
    ''' </summary>
    Public Function HasEffectKindOne(ByVal e As Integer) As Boolean
        For Each effect As RangeRecord In Effects
            With effect
                If .Value1 = e AndAlso .Value4 = 1 Then
                    Return True
                End If
            End With
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same scan as HasEffectKindOne but for kind value 2.
    ''' </summary>
    Public Function HasEffectKindTwo(ByVal e As Integer) As Boolean
        For Each effect As RangeRecord In Effects
            With effect
                If .Value1 = e AndAlso .Value4 = 2 Then
                    Return True
                End If
            End With
        Next
        Return False
    End Function

    Public Function GetEffectLevel(ByVal e As Integer) As Integer
        ' Returns on the first row of e whose kind is 19 to 22, mapped to 1 to 4; a row with kind
        ' 21 yields 3, and an owner with none of these yields 0.
        For Each effect As RangeRecord In Effects
            With effect
                If .Value1 = e Then
                    Select Case .Value4
                        Case 19
                            Return 1
                        Case 20
                            Return 2
                        Case 21
                            Return 3
                        Case 22
                            Return 4
                    End Select
                End If
            End With
        Next effect
        Return 0
    End Function

    ''' <summary>
    ''' Finds the position-th row (1-based) owned by e in collection order and copies its fields
    ''' out; on False the ByRef arguments are left untouched.
    ''' </summary>
    Public Function TryGetEffect(ByVal e As Integer, ByVal position As Integer, ByRef chance As Integer,
                        ByRef side As Integer, ByRef kind As Formation.ConditionKind, ByRef amount As Integer) As Boolean
        Dim found As Integer = 0
        For Each effect As RangeRecord In Effects
            With effect
                If .Value1 = e Then
                    found += 1
                    If found = position Then
                        chance = .Value2
                        side = .Value3
                        kind = .Value4
                        amount = .Value5
                        Return True
                    End If
                End If
            End With
        Next
        Return False
    End Function

    '敵の特殊能力の数を返す
    Public Function CountEffects(ByVal e As Integer) As Integer
        ' Counts the rows TryGetEffect can address for e, so valid positions are 1 through this
        ' value.
        CountEffects = 0
        For Each effect As RangeRecord In Effects
            With effect
                If .Value1 = e Then
                    CountEffects += 1
                End If
            End With
        Next
    End Function

    ''' <summary>
    ''' Only the first attribute whose Generation equals e is updated; when none matches nothing
    ''' happens.
    ''' </summary>
    Private Sub SetAttributeValue(ByVal e As Integer, ByVal value As Integer)
        For Each attribute As CharacterStats2 In Attributes
            With attribute
                If .Generation = e Then
                    .MarkUnlocked(value)
                    Return
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Grants the skill linked to a creature's pending action and returns its id as text, or an
    ''' empty string when the creature already holds it or no entry matches; isFull reports that the
    ''' grant was skipped for capacity.
    ''' </summary>
    Public Function TakeActionMessage(ByVal e As Integer, ByRef isFull As Boolean) As String
        TakeActionMessage = ""
        isFull = False
        ' The species, rank and action index all come from the creature's status fields;
        ' FreeUnlock is treated as a 1-based index into the entries this creature qualifies for.
        Dim species As Integer = GetPlayerCategoryValue(e, CharacterStats2.StatusField.Rarity)
        Dim rank As Integer = GetPlayerCategoryValue(e, CharacterStats2.StatusField.Rank)
        Dim actionIndex As Integer = GetPlayerCategoryValue(e, CharacterStats2.StatusField.FreeUnlock)
        Dim matched As Integer
        Dim unitValue As Integer
        Dim unitLevel As Integer
        For Each entry As CounterRecord In ActionEntries
            With entry
                ' Entries qualify by species and by rank threshold Value3 <= rank, so with
                ' actionIndex = 2 the second qualifying entry in collection order is used.
                If .Value1 = species AndAlso .Value3 <= rank Then
                    matched += 1
                    If matched = actionIndex Then
                        ' The entry is marked complete even when the skill turns out to be already
                        ' known and an empty string is returned.
                        If .IsComplete = False Then
                            .Complete()
                        End If
                        TakeActionMessage = CStr(.Value4)
                        Dim slot As Integer
                        ' Clearing the message here is what later skips MarkSkillUsed and
                        ' SetPetRate for a skill already present in any of the six unit slots.
                        For slot = 0 To 5
                            TryGetPlayerStat(e, slot, unitValue, unitLevel)
                            If .Value4 = unitValue Then
                                TakeActionMessage = ""
                                Exit For
                            End If
                        Next slot
                        If TakeActionMessage <> "" Then
                            MarkSkillUsed(.Value4)
                            ' The new skill's rate is only set while GetPlayerCikValue is below
                            ' six; at six or more the caller is told through isFull and no rate is
                            ' written.
                            If GetPlayerCikValue(e) < 6 Then
                                SetPetRate(e, .Value4, GetSkillValue(.Value4, EnergyRecord.EnergySlot.Value7))
                            Else
                                isFull = True
                            End If
                        End If
                        ' Runs for both the new-skill and already-known paths, passing the 0-based
                        ' form of the action index.
                        SetAttributeValue(e, actionIndex - 1)
                        Return TakeActionMessage
                    End If
                End If
            End With
        Next entry
        Return TakeActionMessage
    End Function

    ''' <summary>
    ''' Looks for the first entry of species e at exactly this level (not at or below it as
    ''' TakeActionMessage does) and returns its skill id and that skill's Value7 as cost.
    ''' </summary>
    Public Function FindActionSource(ByVal e As Integer, ByVal level As Integer, ByRef skillId As Integer, ByRef cost As Integer) As Boolean
        FindActionSource = False
        For Each entry As CounterRecord In ActionEntries
            Dim definition As EnergyRecord
            With entry
                If .Value1 = e AndAlso .Value3 = level Then
                    skillId = .Value4
                    ' Keyed lookup, so an entry pointing at a skill id absent from
                    ' SkillDefinitions throws.
                    definition = SkillDefinitions.Item("ID" & skillId)
                    cost = definition.Value7
                    Return True
                End If
            End With
        Next entry
    End Function

    Public Function IsSkillLocked(ByVal e As Integer) As Boolean
        Dim definition As EnergyRecord = SkillDefinitions.Item("ID" & e)
        ' Reports the skill's IsFull flag directly, the same flag MarkSkillUsed sets.
        IsSkillLocked = definition.IsFull
    End Function

    ''' <summary>
    ''' True as soon as one definition with Value9 = e still has IsFull False.
    ''' </summary>
    Public Function HasAvailableSkill(ByVal e As Integer) As Boolean
        HasAvailableSkill = False
        For Each definition As EnergyRecord In SkillDefinitions
            With definition
                If .Value9 = e Then
                    If .IsFull = False Then
                        HasAvailableSkill = True
                        Return True
                    End If
                End If
            End With
        Next definition
        Return HasAvailableSkill
    End Function

    Public Sub MarkSkillUsed(ByVal e As Integer)
        Dim definition As EnergyRecord = SkillDefinitions.Item("ID" & e)
        ' Finish sets the state that IsSkillLocked, HasAvailableSkill, CountUnlockedSkills and
        ' GetSkillIdsByKind read through IsFull.
        definition.Finish()
    End Sub

    Public Function CountUnlockedSkills() As Integer
        CountUnlockedSkills = 0
        For Each definition As EnergyRecord In SkillDefinitions
            With definition
                If .IsFull = True Then
                    CountUnlockedSkills += 1
                End If
            End With
        Next definition
    End Function

    ''' <summary>
    ''' Returns one random skill id of kind e (Value9), restricted to definitions with IsFull False
    ''' when availableOnly is True; at least one definition must match, since the result is read
    ''' from index 0.
    ''' </summary>
    Public Function GetSkillIdsByKind(ByVal e As Integer, ByVal availableOnly As Boolean) As Integer
        GetSkillIdsByKind = 0
        Dim matchCount As Integer
        ' Two passes with the same filter: the first sizes ids, the second fills it, so the
        ' conditions must stay identical.
        For Each definition As EnergyRecord In SkillDefinitions
            With definition
                If .Value9 = e Then
                    If availableOnly = True AndAlso .IsFull = False Then
                        matchCount += 1
                    ElseIf availableOnly = False Then
                        matchCount += 1
                    End If
                End If
            End With
        Next
        Dim ids(0 To matchCount - 1) As Integer
        Dim index As Integer = 0
        For Each definition As EnergyRecord In SkillDefinitions
            With definition
                If .Value9 = e Then
                    If availableOnly = True AndAlso .IsFull = False Then
                        ids(index) = .Id
                        index += 1
                    ElseIf availableOnly = False Then
                        ids(index) = .Id
                        index += 1
                    End If
                End If
            End With
        Next
        ' The Guid ordering shuffles all matches and the first element is taken, so each matching
        ' id is equally likely.
        Dim shuffled() As Integer = (From id As Integer In ids Order By Guid.NewGuid).ToArray
        GetSkillIdsByKind = shuffled(0)
    End Function

    Public Function GetSkillNote(ByVal e As Integer) As String
        Dim definition As EnergyRecord = SkillDefinitions.Item("ID" & e)
        Return definition.Label
    End Function

    ''' <summary>
    ''' Completes only the first entry for species e that grants skillId; later duplicates stay as
    ''' they were.
    ''' </summary>
    Public Sub ClearActionEntry(ByVal e As Integer, ByVal skillId As Integer)
        For Each entry As CounterRecord In ActionEntries
            With entry
                If .Value1 = e AndAlso .Value4 = skillId Then
                    .Complete()
                    Return
                End If
            End With
        Next entry
    End Sub

    ''' <summary>
    ''' Thin keyed accessors: each throws for an unknown id, and the kind argument chooses which
    ''' field of the stored record is read.
    ''' </summary>
    Public Function GetSkillValue(ByVal e As Integer, ByVal kind As EnergyRecord.EnergySlot) As Integer
        Dim definition As EnergyRecord = SkillDefinitions.Item("ID" & e)
        GetSkillValue = definition.GetValue(kind)
    End Function

    Public Function GetSkillLevelValue(ByVal e As Integer, ByVal kind As TrainingProgress.ProgressKind) As Integer
        Dim progress As TrainingProgress = SkillLevels.Item("ID" & e)
        Return progress.GetProgressValue(kind)
    End Function

    Public Sub ResetSkillLevel(ByVal e As Integer)
        Dim progress As TrainingProgress = SkillLevels.Item("ID" & e)
        progress.ResetGauge()
    End Sub

    Public Function GetEquipmentValue(ByVal e As Integer, ByVal kind As DojoRecord.DojoStat) As Integer
        Dim record As DojoRecord = Equipments.Item("ID" & e)
        Return record.GetStat(kind)
    End Function

    '技術カテゴリの名前
    Public Function GetSkillCategoryName(ByVal e As Integer) As String
        Select Case e
            Case 1
                Return "基本技"
            Case 2
                Return "応用技"
            Case 3
                Return "特殊技"
            Case 4
                Return "必殺技"
            Case Else
                Return ""
        End Select
    End Function

    '部位の名前
    Public Function GetBodyPartName(ByVal e As Integer) As String
        Select Case e
            Case 0
                Return "魔法"
            Case 1
                Return "口"
            Case 2
                Return "手"
            Case 3
                Return "足"
            Case 4
                Return "尻尾"
            Case 5
                Return "突進"
            Case 6
                Return "木"
            Case 7
                Return "口ばし"
            Case Else
                Return ""
        End Select
    End Function

    '技術の命中率と威力を返す
    Public Sub GetAttackParams(ByVal e As Integer, ByVal skillId As Integer, ByVal power As Integer,
                   ByRef hitRate As Integer, ByRef spirit As Integer, ByRef endurance As Integer)
        ' Hit rate is delegated to ComputeHitRate, which repeats this lookup; spirit and endurance
        ' come straight from the same record.
        Dim record As DojoRecord = Equipments.Item("ID" & skillId)
        hitRate = ComputeHitRate(e, skillId, power)
        spirit = record.Spirit
        endurance = record.Endurance
    End Sub

    Public Function ComputeHitRate(ByVal e As Integer, ByVal skillId As Integer, ByVal power As Integer) As Integer
        Dim record As DojoRecord = Equipments.Item("ID" & skillId)
        Dim secondLevel As Integer
        Dim traitLevel As Integer
        ' Zero or negative power short-circuits to 0 before any lookup of trait levels or perks.
        If power > 0 Then
            Globals.Items.GetTraitLevels(GetPlayerCategoryValue(e, CharacterStats2.StatusField.Karma), traitLevel, secondLevel)
            ' Power is scaled by seven and divided by Technique as a fraction of 100, then bonuses
            ' are added: power 5, Technique 100, Charm 2, one Grade4 perk point and trait level 1
            ' give 35 + 2 + 2 + 3 = 42, capped at 100.
            ComputeHitRate = CInt(Fix(power * 7 / (record.Technique / 100)) + GetPlayerCategoryValue(e, CharacterStats2.StatusField.Charm) + Globals.Trophies.SumPerkValues(ItemRecord.Grade.Grade4) * 2 + traitLevel * 3)
            If ComputeHitRate > 100 Then ComputeHitRate = 100
        Else
            ComputeHitRate = 0
        End If
    End Function

    '技術の命中を返す
    Public Sub ComputeAccuracy(ByVal e As Integer, ByVal skillId As Integer, ByRef accuracy As Integer)
        Dim progress As TrainingProgress = SkillLevels.Item("ID" & skillId)
        ' Points selects which stat of the creature is read and Bonus is its reference value; when
        ' Points is 1 the reference is multiplied by five, so a stat of 60 against Bonus 10 gives
        ' 60 / 50 = 1.2.
        Dim firstRatio As Double = GetPlayerStatByKind(e, progress.Points) / IIf(progress.Points = 1, progress.Bonus * 5, progress.Bonus)
        Dim secondRatio As Double = GetPlayerStatByKind(e, progress.Rating) / IIf(progress.Rating = 1, progress.Streak * 5, progress.Streak)
        ' Each ratio is scaled by 30 and truncated, then capped at 30; a bonus of 5 at ratio 2 or
        ' more, or 2 at 1.4 or more, lets a score reach 35 or 32.
        Dim firstScore As Integer = CInt(Fix(firstRatio * 30))
        Dim secondScore As Integer = CInt(Fix(secondRatio * 30))
        Dim gauge As Integer
        If firstScore > 30 Then firstScore = 30
        If firstRatio >= 2 Then
            firstScore += 5
        ElseIf firstRatio >= 1.4 Then
            firstScore += 2
        End If
        If secondScore > 30 Then secondScore = 30
        If secondRatio >= 2 Then
            secondScore += 5
        ElseIf secondRatio >= 1.4 Then
            secondScore += 2
        End If
        ' The training gauge contributes at most 10 points.
        gauge = progress.GetGauge()
        If gauge > 10 Then gauge = 10
        Dim secondLevel As Integer
        Dim traitLevel As Integer
        Globals.Items.GetTraitLevels(GetPlayerCategoryValue(e, CharacterStats2.StatusField.Karma), traitLevel, secondLevel)
        ' The stat scores are weighted by Level as a percentage: scores 32 and 30 at Level 50 give
        ' 31, plus gauge 10, perks, Charm and trait level * 3; CInt rounds the fractional part and
        ' the total is capped at 100.
        accuracy = CInt((firstScore + secondScore) * (progress.Level / 100) + gauge + Globals.Trophies.SumPerkValues(ItemRecord.Grade.Grade3) * 2 + GetPlayerCategoryValue(e, CharacterStats2.StatusField.Charm) + traitLevel * 3)
        If accuracy > 100 Then accuracy = 100
    End Sub

    '技術が使用可能か
    Public Function IsSlotUnlocked(ByVal e As Integer, ByVal slot As Integer) As Boolean
        ' The creature index e is first turned into its species, whose Spirit stat keys the
        ' FlagRecord of enabled slots.
        Dim species As Integer = GetPlayerCategoryValue(e, CharacterStats2.StatusField.Rarity)
        Dim parts As FlagRecord = Unlocks.Item("ID" & GetCreatureStat(species, CharacterStats3.StatKind.Spirit))
        Select Case slot
            ' Slot 0 is always usable, slots 1 to 7 follow Flag1 to Flag7, and any other slot
            ' number is refused.
            Case 0
                Return True
            Case 1
                Return parts.Flag1
            Case 2
                Return parts.Flag2
            Case 3
                Return parts.Flag3
            Case 4
                Return parts.Flag4
            Case 5
                Return parts.Flag5
            Case 6
                Return parts.Flag6
            Case 7
                Return parts.Flag7
            Case Else
                Return False
        End Select
    End Function

    '技術が発動可能か
    Public Function IsSkillUnlockedFor(ByVal e As Integer, ByVal skillId As Integer) As Boolean
        ' Here e is a species value passed straight to GetCreatureStat, unlike IsSlotUnlocked
        ' which receives a creature index.
        Dim parts As FlagRecord = Unlocks.Item("ID" & GetCreatureStat(e, CharacterStats3.StatKind.Spirit))
        ' The slot checked is the skill's own Value5, so a skill whose Value5 is 0 is usable by
        ' every species.
        Select Case GetSkillValue(skillId, EnergyRecord.EnergySlot.Value5)
            Case 0
                Return True
            Case 1
                Return parts.Flag1
            Case 2
                Return parts.Flag2
            Case 3
                Return parts.Flag3
            Case 4
                Return parts.Flag4
            Case 5
                Return parts.Flag5
            Case 6
                Return parts.Flag6
            Case 7
                Return parts.Flag7
            Case Else
                Return False
        End Select
    End Function

End Class
