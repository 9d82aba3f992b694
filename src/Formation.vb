''' <summary>魔術師のクラス</summary>
Public Class Formation

    ''' <summary>体力</summary>
    Private gauges(8) As BoundedCounter
    ''' <summary>各体力に対する補正値</summary>
    Private modifiers(8) As BoundedCounter
    ''' <summary>体力回復率</summary>
    Private recoveryRate As BoundedCounter
    ''' <summary>MP自動回復率</summary>
    Private autoRecovery As BoundedCounter
    ''' <summary>属性マスター率</summary>
    Private masteryRate As BoundedCounter
    ''' <summary>力の魔石（前衛）</summary>
    Private stones(5) As BoundedCounter
    ''' <summary>力の魔石（前衛）レベル</summary>
    Private stoneLevels(5) As BoundedCounter
    ''' <summary>力の魔石（前衛）最終レベル</summary>
    Private stoneFinalLevels(5) As BoundedCounter
    ''' <summary>課題の段階</summary>
    Private rankCounter As BoundedCounter

    ''' <summary>ステータスID</summary>
    Public Enum ConditionKind
        ''' <summary>(改)火属性魔法威力UPパッシブ</summary>
        Condition1 = 1
        ''' <summary>(改)水属性魔法威力UPパッシブ</summary>
        Condition2 = 2
        ''' <summary>(改)風属性魔法威力UPパッシブ</summary>
        Condition3 = 3
        ''' <summary>(改)土属性魔法威力UPパッシブ</summary>
        Condition4 = 4
        ''' <summary>(改)雷属性魔法威力UPパッシブ</summary>
        Condition5 = 5
        ''' <summary>(改)光属性魔法威力UPパッシブ</summary>
        Condition6 = 6
        ''' <summary>(改)闇属性魔法威力UPパッシブ</summary>
        Condition7 = 7
        ''' <summary>(改)雷属性魔法反撃ダメージUPパッシブ</summary>
        Condition8 = 8
        ''' <summary>(改)闇属性魔法反撃デバフUPパッシブ</summary>
        Condition9 = 9
        ''' <summary>(編)攻撃強化（指定状態異常）</summary>
        Condition10 = 10
        ''' <summary>(編)攻撃強化（鋼特効半減）</summary>
        Condition11 = 11
        ''' <summary>(編)攻撃強化（火網カット率倍化）</summary>
        Condition12 = 12
        ''' <summary>(編)攻撃強化（雷属性魔法吸収）</summary>
        Condition13 = 13
        ''' <summary>(編)攻撃強化（闇属性魔法吸収）</summary>
        Condition14 = 14
        ''' <summary>(編)貫通強化（風属性魔法威力UP）</summary>
        Condition15 = 15
        ''' <summary>(編)貫通強化（風属性魔法吸収）</summary>
        Condition16 = 16
        ''' <summary>(編)貫通強化（水属性魔法威力UP）</summary>
        Condition17 = 17
        ''' <summary>デバフOFF（選択％なし）</summary>
        Condition18 = 18
        ''' <summary>デバフOFF（指定状態異常）</summary>
        Condition19 = 19
        ''' <summary>デバフOFF（指定状態異常・以下）</summary>
        Condition20 = 20
        ''' <summary>デバフOFF（選択％以下）</summary>
        Condition21 = 21
        ''' <summary>デバフOFF+</summary>
        Condition22 = 22
        ''' <summary>デバフカット</summary>
        Condition23 = 23
        ''' <summary>コメット</summary>
        Condition24 = 24
    End Enum

    ''' <summary>力のマスター率アップ最大値</summary>
    Private masteryBonuses(6) As Integer

    ''' <summary>呼び出しファイル名</summary>
    Private labelText As String
    ''' <summary>ID</summary>
    Private id As Integer
    ''' <summary>デッキ主か</summary>
    Private isOwner As Boolean

    ''' <summary>名称</summary>
    Public ReadOnly Property Label As String
        Get
            Return Me.labelText
        End Get
    End Property
    ''' <summary>デッキ主か</summary>
    Public ReadOnly Property IsEnemy As Boolean
        Get
            ' Returns isOwner, the owner flag given to the constructor. The same flag decides
            ' which path CheckConditionChance, ComputeStat, ComputeAccuracy, SelectTarget and the
            ' bonus lookups take.
            Return Me.isOwner
        End Get
    End Property

    ''' <summary>魔法石ID</summary>
    Private stoneId As BoundedCounter
    ''' <summary>所持コメット（ID)</summary>
    Private tierValue As Integer

    ''' <summary>所持コメット</summary>
    Public ReadOnly Property Tier As Integer
        Get
            Return Me.tierValue
        End Get
    End Property

    ''' <summary>コマンドコメット</summary>
    Private conditions As New Collection

    ''' <summary>補正コマンドID1</summary>
    Private bonusTarget1 As BoundedCounter
    ''' <summary>補正コマンドID2</summary>
    Private bonusTarget2 As BoundedCounter

    ''' <summary>魔法石を設定する</summary>
    ''' <param name="shapeId">ID</param>
    Public Sub SetShape(ByVal shapeId As Integer)
        ' The ID is written first and then read back, so the ID-6 check below sees the value as
        ' the counter stores it, not the raw argument.
        Me.stoneId.WriteValue(shapeId)
        'ランダムの場合はここで補正先を決定する
        If Me.stoneId.ReadValue() = 6 Then
            'ランダム
            Dim targets As Integer() = Helpers.ShuffleRange(2, 7, 0)
            ' For stone ID 6, the first two entries of Helpers.ShuffleRange(2, 7, 0) become the
            ' front and back targets. ComputeStat uses them in place of the item table's Category3
            ' and Category4 values, so they are chosen here, before any stat is computed.
            Me.bonusTarget1.WriteValue(targets(0))
            Me.bonusTarget2.WriteValue(targets(1))
        End If
    End Sub

    ''' <summary>魔法石IDを取得する</summary>
    Public Function GetShape() As Integer
        Return Me.stoneId.ReadValue()
    End Function

    ''' <summary>コメット追加</summary>
    ''' <param name="kind">コメット</param>
    Private Sub AddCondition(ByVal kind As Formation.ConditionKind, ByVal value As Integer)
        ' The key "ID" & kind allows one entry per kind, and a kind that is already held is
        ' replaced by the new entry. RemoveCondition and TickConditions
        ' remove by the same key format, so all three must match.
        Dim entry As New UnitSlot(kind, value)
        If Me.conditions.Contains("ID" & CInt(entry.Unit)) Then Me.conditions.Remove("ID" & CInt(entry.Unit))
        Me.conditions.Add(entry, "ID" & CInt(entry.Unit))
    End Sub

    ''' <summary>体力初期化</summary>
    Public Sub Refresh()
        'HPを55%にする
        Me.RestorePercent(55 - Helpers.NextRandom(Me.masteryRate.ReadValue() \ 4, Me.masteryRate.ReadValue() \ 2))
        ' The current gauge is first restored by 55% of the maximum, minus a random amount between
        ' a quarter and a half of the mastery rate, and RestorePercent caps it at the maximum. The
        ' factor then shrinks as the mastery rate grows: a rate of 40 gives (100 - 40) \ 11 = 5,
        ' and a rate of 100 gives 0.
        Dim factor As Integer = CInt((100 - Me.masteryRate.ReadValue()) \ 11)
        ' A factor of zero or below, which any mastery rate of 90 or more gives, is raised to 1.
        ' This keeps the level-up chance from being wiped out by the factor alone.
        If factor <= 0 Then factor = 1


        ' GetTraitLevels fills baseRate and bonusRate through its ByRef arguments for the current
        ' stone ID. Only bonusRate is used in this method.
        Dim bonusRate, baseRate As Integer
        'ME腕属性魔石を取得
        Globals.Items.GetTraitLevels(CType(Me.stoneId.ReadValue(), CharacterStats2.SkillSlot), baseRate, bonusRate)
        ' Each slot holding a stone gets a number of tries. Each try raises the slot's level by
        ' one when bonusRate * factor is at least a roll from NextRandom(0, 100).
        For slot As Integer = 0 To 5
            If Me.stones(slot).ReadValue() > 0 Then
                '属性マスター率によってチャンスを増やす
                Dim tries As Integer = 11 - Globals.Items.GetSkillValue(CInt(Me.stones(slot).ReadValue()), EnergyRecord.EnergySlot.Value7) * 2
                'ME腕属性魔石を取得
                Dim element As Integer = Globals.Items.GetSkillValue(CInt(Me.stones(slot).ReadValue()), EnergyRecord.EnergySlot.Value1)
                ' The try count starts at 11 minus twice the stone's Value7 entry, and element 3
                ' halves it. For example, Value7 = 2 gives 7 tries, which integer division halves
                ' to 3.
                If element = 3 Then
                    '闇ならば回数半減
                    tries = tries \ 2
                End If
                ' Tries are capped at half the level's Maximum, which SetUnit sets to the slot's
                ' gauge. A gauge of 4 allows at most 2 tries.
                If tries > Me.stoneLevels(slot).Maximum \ 2 Then tries = CInt(Me.stoneLevels(slot).Maximum \ 2)
                ' The floor of one try keeps a chance open when the count falls to zero or below.
                ' This happens with a large Value7, a halved small count, or a Maximum below 2.
                If tries < 1 Then tries = 1
                For attempt As Integer = 1 To tries
                    ' Example: bonusRate 4 and factor 5 give 20, so a try succeeds when the roll
                    ' is 20 or less.
                    If bonusRate * factor >= Helpers.NextRandom(0, 100) Then
                        Me.stoneLevels(slot).Advance(1)
                    End If
                Next
            End If
        Next
        '所持コメットをクリアする
        Me.conditions.Clear()


        ' After the conditions are cleared, all nine stat modifiers go back to zero. So nothing
        ' added through ApplyConditionValue survives a refresh, whether a modifier or a stored
        ' condition.
        For index As Integer = 0 To 8
            Me.modifiers(index).WriteValue(0)
        Next
    End Sub

    ''' <summary>力の魔石が有効か確認する</summary>
    ''' <param name="slot">ループカウント</param>
    Public Function IsSlotActive(ByVal slot As Integer) As Boolean
        ' A slot counts as active when any stone ID is stored, whatever its level.
        If Me.stones(slot).ReadValue() > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>力の魔石が空であるか調べる</summary>
    Public Function HasNoActiveUnits() As Boolean
        '空か
        Dim isEmpty As Boolean = True
        ' The unit only counts as non-empty when the current gauge is above zero and at least one
        ' slot has a positive level. A gauge at or below zero yields True even while levels
        ' remain.
        If Me.gauges(1).ReadValue() > 0 Then
            For slot As Integer = 0 To 5
                If Me.stoneLevels(slot).ReadValue() > 0 Then
                    isEmpty = False
                    Exit For
                End If
            Next
        End If
        Return isEmpty
    End Function

    ''' <summary>属性コメットをチェック</summary>
    Public Function HasBlockingCondition() As Boolean
        Dim found As Boolean = False
        ' Only kinds 5 and 8 count here, and the loop stops at the first match.
        For Each entry As UnitSlot In Me.conditions
            With entry
                '補助属性魔法攻撃力UPいずれかのコメットがある
                If .Unit = Formation.ConditionKind.Condition5 Then
                    found = True
                    Exit For
                End If
                If .Unit = Formation.ConditionKind.Condition8 Then
                    found = True
                    Exit For
                End If
            End With
        Next
        Return found
    End Function

    ''' <summary>体力設定</summary>
    ''' <param name="value">設定体力</param>
    Public Sub SetCurrentGauge(ByVal value As Integer)
        '設定
        Me.gauges(1).Retreat(value)
    End Sub

    ''' <summary>体力を変動させる</summary>
    ''' <param name="percent">変動させる体力の%</param>
    ''' <returns>変動値</returns>
    Public Function SpendPercent(ByVal percent As Integer) As Integer
        ' The amount is a percentage of the maximum, gauges(0), truncated toward zero: a maximum
        ' of 200 at 15% gives 30. Unlike RestorePercent, it is not limited by the current value
        ' before being passed to Retreat and returned.
        Dim amount As Integer = CInt(Fix(Me.gauges(0).ReadValue() * (percent / 100)))
        Me.gauges(1).Retreat(amount)
        Return amount
    End Function
    ''' <summary>体力を回復させる</summary>
    ''' <param name="percent">回復させる体力の%</param>
    Public Function RestorePercent(ByVal percent As Integer) As Integer
        ' Uses the same percentage of the maximum as SpendPercent, e.g. 20% of 200 is 40.
        Dim amount As Integer = CInt(Fix(Me.gauges(0).ReadValue() * (percent / 100)))
        ' The amount is capped at the room left below the maximum: with current 180 and maximum
        ' 200, the 40 becomes 20. That capped amount is both applied and returned.
        If Me.gauges(1).ReadValue() + amount > Me.gauges(0).ReadValue() Then
            amount = CInt(Me.gauges(0).ReadValue() - Me.gauges(1).ReadValue())
        End If
        Me.gauges(1).Advance(amount)
        Return amount
    End Function

    ''' <summary>集中発動中か</summary>
    Public Function HasNoHarmfulCondition() As Boolean
        ' True unless any held condition is one of kinds 3 to 9, the same group that
        ' CheckConditionChance rolls for.
        Dim result As Boolean = True
        For Each entry As UnitSlot In Me.conditions
            With entry
                '役割系か
                Select Case .Unit
                    Case Formation.ConditionKind.Condition3, Formation.ConditionKind.Condition4, Formation.ConditionKind.Condition5, Formation.ConditionKind.Condition6, Formation.ConditionKind.Condition7, Formation.ConditionKind.Condition8, Formation.ConditionKind.Condition9
                        result = False
                        Exit For
                End Select
            End With
        Next
        Return result
    End Function

    ''' <summary>指定コマンドを所持しているか調べる</summary>
    ''' <param name="kind">コマンドID</param>
    Public Function HasCondition(ByVal kind As Formation.ConditionKind) As Boolean
        Dim found As Boolean = False
        For Each entry As UnitSlot In Me.conditions
            With entry
                If .Unit = kind Then
                    found = True
                    Exit For
                End If
            End With
        Next
        Return found
    End Function

    ''' <summary>パッシブコメットは有効か</summary>
    ''' <param name="kind">種類</param>
    Public Function CheckConditionChance(ByVal kind As Formation.ConditionKind) As Boolean
        ' Only kinds 3 to 9 can return True, and only for a non-owner whose relevant mastery bonus
        ' is positive. Every other kind, and any owner, gets False.
        Dim result As Boolean = False
        Select Case kind
            ' Kinds 3, 4 and 5 each read a different flag from the equipment that
            ' masteryBonuses(1) refers to.
            Case Formation.ConditionKind.Condition3, Formation.ConditionKind.Condition4, Formation.ConditionKind.Condition5
                '攻撃状態ならば
                'スロット3
                If Me.masteryBonuses(1) > 0 AndAlso Not Me.isOwner Then
                    If kind = Formation.ConditionKind.Condition5 Then
                        '雷属性魔法威力UP
                        result = Globals.Monsters.GetEquipmentFlag(Me.masteryBonuses(1), SaveData.ItemFlag.Equipped)
                    ElseIf kind = Formation.ConditionKind.Condition3 Then
                        'サンダー
                        result = Globals.Monsters.GetEquipmentFlag(Me.masteryBonuses(1), SaveData.ItemFlag.Locked)
                    ElseIf kind = Formation.ConditionKind.Condition4 Then
                        '火属性魔法威力UP
                        result = Globals.Monsters.GetEquipmentFlag(Me.masteryBonuses(1), SaveData.ItemFlag.Cursed)
                    End If
                End If

            ' Kinds 6 to 9 each read a different flag from the equipment that masteryBonuses(4)
            ' refers to. ComputeStat adds that same entry to Defense.
            Case Formation.ConditionKind.Condition6, Formation.ConditionKind.Condition7, Formation.ConditionKind.Condition8, Formation.ConditionKind.Condition9
                '防御系ならば
                'スロット6
                If Me.masteryBonuses(4) > 0 AndAlso Not Me.isOwner Then
                    If kind = Formation.ConditionKind.Condition6 Then
                        '献身
                        result = Globals.Monsters.GetEquipmentFlag(Me.masteryBonuses(4), SaveData.ItemFlag.Favorite)
                    ElseIf kind = Formation.ConditionKind.Condition8 Then
                        'バリアブーストアップ
                        result = Globals.Monsters.GetEquipmentFlag(Me.masteryBonuses(4), SaveData.ItemFlag.Hidden)
                    ElseIf kind = Formation.ConditionKind.Condition9 Then
                        '魔神鉄壁
                        result = Globals.Monsters.GetEquipmentFlag(Me.masteryBonuses(4), SaveData.ItemFlag.Broken)
                    ElseIf kind = Formation.ConditionKind.Condition7 Then
                        '自己入れ替え
                        result = Globals.Monsters.GetEquipmentFlag(Me.masteryBonuses(4), SaveData.ItemFlag.Stackable)
                    End If
                End If
        End Select
        Return result
    End Function

    ''' <summary>コメット削除</summary>
    ''' <param name="kind">コメット</param>
    Public Sub RemoveCondition(ByVal kind As Formation.ConditionKind)
        '基本コメット枠を検索
        For Each entry As UnitSlot In Me.conditions
            ' Keys are unique per kind, so at most one entry can match. Exit Sub leaves right
            ' after the removal, before the enumeration moves on over the changed collection.
            With entry
                If .Unit = kind Then
                    'コメットを削除する
                    Me.conditions.Remove("ID" & CInt(.Unit))

                    Exit Sub
                End If
            End With
        Next
    End Sub

    ''' <summary>各体力設定</summary>
    ''' <param name="kind">種類</param>
    ''' <param name="value">設定体力</param>
    Public Sub ApplyConditionValue(ByVal kind As Formation.ConditionKind, ByVal value As Integer)
        ' Kinds 10 to 17 each add to one stat modifier, at a fixed index not in kind order: 10 to
        ' 2, 11 to 6, 12 to 4, 13 to 7, 14 to 3, 15 to 5, 16 to 8, 17 to 0. Kinds 1, 2 and 18 to
        ' 22 fall through with no effect.
        Select Case kind
            Case Formation.ConditionKind.Condition10
                Me.modifiers(2).Advance(value)
            Case Formation.ConditionKind.Condition11
                Me.modifiers(6).Advance(value)
            Case Formation.ConditionKind.Condition12
                Me.modifiers(4).Advance(value)
            Case Formation.ConditionKind.Condition13
                Me.modifiers(7).Advance(value)
            Case Formation.ConditionKind.Condition14
                Me.modifiers(3).Advance(value)
            Case Formation.ConditionKind.Condition15
                Me.modifiers(5).Advance(value)
            Case Formation.ConditionKind.Condition16
                Me.modifiers(8).Advance(value)
            Case Formation.ConditionKind.Condition17
                Me.modifiers(0).Advance(value)

            ' Kinds 3 to 9, 23 and 24 are stored as condition entries through AddCondition instead
            ' of changing a modifier. TickConditions later removes each one once its Slot reaches
            ' 0.
            Case Formation.ConditionKind.Condition3, Formation.ConditionKind.Condition4, Formation.ConditionKind.Condition5, Formation.ConditionKind.Condition6, Formation.ConditionKind.Condition7, Formation.ConditionKind.Condition8, Formation.ConditionKind.Condition9, Formation.ConditionKind.Condition23, Formation.ConditionKind.Condition24
                ' Applying a kind that is already held replaces it with the new value in
                ' AddCondition.
                Me.AddCondition(kind, value)
        End Select
    End Sub

    ''' <summary>腕属性が一致する解放済みの力の魔石（前衛）から1つを選び、消費済みにする</summary>
    ''' <param name="armType">腕属性</param>
    Public Function MarkLowestId(ByVal armType As Integer) As Integer
        ' Returns 0 when no slot with a stone and a positive level has a Value5 equal to armType.
        ' Otherwise it returns the stone ID that was picked.
        Dim result As Integer = 0
        '解放済みの魔石数を取得
        Dim count, slot As Integer
        ' The first pass only counts matches, so the candidate array can be sized exactly. The
        ' second pass must apply the same three conditions, or the array would be left short or
        ' overrun.
        For slot = 0 To 5
            If Me.stones(slot).ReadValue() > 0 AndAlso Me.stoneLevels(slot).ReadValue() > 0 Then
                '力の魔石が填められている
                '腕属性が一致する
                If Globals.Items.GetSkillValue(CInt(Me.stones(slot).ReadValue()), EnergyRecord.EnergySlot.Value5) = armType Then
                    count = count + 1
                End If
            End If
        Next
        If count > 0 Then
            ' Declaring the bound as count - 1 gives exactly count entries, and position ends
            ' equal to count.
            Dim candidates(count - 1) As Integer, position As Integer = 0
            For slot = 0 To 5
                If Me.stones(slot).ReadValue() > 0 AndAlso Me.stoneLevels(slot).ReadValue() > 0 Then
                    '力の魔石が填められている
                    '腕属性が一致する
                    If Globals.Items.GetSkillValue(CInt(Me.stones(slot).ReadValue()), EnergyRecord.EnergySlot.Value5) = armType Then
                        candidates(position) = Me.stones(slot).ReadValue()
                        position = position + 1
                    End If
                End If
            Next
            'ランダムに対象を決定
            Dim shuffled() As Integer
            ' With several candidates, ordering by a fresh Guid per element shuffles them and the
            ' first one is taken. A single candidate is used directly.
            If count > 1 Then
                shuffled = (From c In candidates Order By Guid.NewGuid()).ToArray()
                result = shuffled(0)
            Else
                result = candidates(0)
            End If

            '対象の力の魔石を消費済みに切り替える
            For slot = 0 To 5
                ' Every slot holding the chosen ID is lowered by 2 through Retreat. This includes
                ' duplicates of that ID and any such slot that was not counted as a candidate.
                If Me.stones(slot).ReadValue() = result Then
                    Me.stoneLevels(slot).Retreat(2)
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>ヘイトコメットのターンを消費する</summary>
    Public Sub TickConditions()
        ' Each entry is counted down once per call. It is removed by its "ID" key, the same format
        ' AddCondition uses, when its Slot reaches 0.
        For Each entry As UnitSlot In Me.conditions
            entry.CountDown()
            '0になればコメットを捨てる
            If entry.Slot = 0 Then

                'コメットを削除する
                Me.conditions.Remove("ID" & CInt(entry.Unit))
            End If
        Next
    End Sub
    ''' <summary>コメットを削除</summary>
    Public Sub ClearConditions()
        ' Unlike Refresh, this leaves the stat modifiers and gauges as they are.
        Me.conditions.Clear()
    End Sub

    ''' <summary>リーダー補正を前提にしたHP設定</summary>
    Public Function ComputeRecovery() As Integer
        '分母値
        Dim divisor As Integer = CInt(30 - Fix(Math.Sqrt(Me.masteryRate.ReadValue()) * 2))
        ' The divisor falls as the mastery rate rises: rate 25 gives 30 - Fix(5 * 2) = 20, and
        ' rate 100 gives 10. From rate 169 on it would drop below 5, so it is held at 5. The
        ' recovery is that percentage of the maximum, so 20% of 200 is 40.
        If divisor < 5 Then divisor = 5
        '変動値
        Dim amount As Integer = CInt((Fix(Me.gauges(0).ReadValue() / 100 * divisor)))
        '結果値
        If Me.gauges(1).ReadValue() + amount > Me.gauges(0).ReadValue() Then
            ' This caps the amount like RestorePercent does: with maximum 200, divisor 20 and
            ' current 190, the 40 becomes 10, which is applied and returned.
            amount = CInt(Me.gauges(0).ReadValue() - Me.gauges(1).ReadValue())
        End If
        Me.gauges(1).Advance(amount)
        Return amount
    End Function

    ''' <summary>体力設定</summary>
    ''' <param name="value">設定体力</param>
    Public Sub SetCurrentValue(ByVal value As Integer)
        '設定
        Me.gauges(1).Advance(value)
    End Sub
    ''' <summary>体力設定</summary>
    ''' <param name="kind">種類</param>
    ''' <param name="value">設定体力</param>
    Public Sub SetGauge(ByVal kind As CharacterStats2.StatKind, ByVal value As Integer)
        ' gauges is indexed directly by the StatKind value, so any kind passed must fall within 0
        ' to 8.
        Me.gauges(kind).WriteValue(value)
        ' Setting Hp also writes the maximum, gauges(0). SpendPercent, RestorePercent,
        ' ComputeRecovery and GetPercent all scale against that maximum.
        If kind = CharacterStats2.StatKind.Hp Then
            '立ちだった場合は体力UP量が斬術UP量になる
            Me.gauges(0).WriteValue(value)
        End If
    End Sub

    ''' <summary>体力ゲージ返す</summary>
    ''' <param name="useCoefficient">補正係数利用するか</param>
    Public Function GetPercent(Optional ByVal useCoefficient As Boolean = False) As Integer
        ' With the coefficient, the ratio of current to maximum is scaled to 150 instead of 100:
        ' current 50 of 200 gives 37 rather than 25.
        If useCoefficient Then
            '補正係数を利用する%を算出
            'この場合、追加。負けゲージの最低%は1にする
            Dim result As Integer = CInt(Fix(Me.gauges(1).ReadValue() / Me.gauges(0).ReadValue() * 150))
            ' Truncation can turn a small positive gauge into 0; for example, 1 of 200 gives
            ' Fix(0.75) = 0. It is raised to 1, so on this path only an empty gauge reads as 0.
            If Me.gauges(1).ReadValue() > 0 AndAlso result = 0 Then
                result = 1
            End If
            Return result
        Else
            ' The plain path truncates without a floor, so 1 of 200 reads as 0 here.
            Return CInt((Fix((Me.gauges(1).ReadValue() / Me.gauges(0).ReadValue()) * 100)))
        End If
    End Function
    ''' <summary>体力返す</summary>
    Public Function GetMaxValue() As Integer
        Return Me.gauges(0).ReadValue()
    End Function

    ''' <summary>行動速度計算</summary>
    ''' <param name="stoneKey">速度</param>
    ''' <param name="isSharp">尖っているか</param>
    Public Function ComputeAccuracy(ByVal stoneKey As Integer, ByVal isSharp As Boolean) As Integer
        'まず敏捷を補正値を足す
        Dim result As Integer = Globals.Items.GetSkillValue(stoneKey, EnergyRecord.EnergySlot.Value6)
        ' The stone's Value6 entry is the base, plus modifiers(0), the entry that
        ' ApplyConditionValue raises for kind 17.
        result = CInt(result + Me.modifiers(0).ReadValue())

        '尖っていた場合は+2
        If isSharp Then result = result + 2

        '速隊コメット追加
        If Me.recoveryRate.ReadValue() > 0 Then
            ' Makes one roll per point of recoveryRate. Each roll adds 1 when 5 plus the rate is
            ' at least NextRandom(1, 100), so a rate of 3 makes three rolls that each succeed at 8
            ' or less.
            For attempt As Integer = 1 To CInt(Me.recoveryRate.ReadValue())
                If 5 + Me.recoveryRate.ReadValue() >= Helpers.NextRandom(1, 100) Then
                    result = result + 1
                End If
            Next
        End If

        '力の魔石の速ステータスアップが有効か
        Dim bonusSlot As Integer
        ' The stone's Value5 entry picks a mastery bonus slot through TryGetBonusSlot. Only
        ' non-owners with a positive bonus there get its Weight stat added.
        If Me.TryGetBonusSlot(Globals.Items.GetSkillValue(stoneKey, EnergyRecord.EnergySlot.Value5), bonusSlot) Then
            If Me.masteryBonuses(bonusSlot) > 0 AndAlso Not Me.isOwner Then
                result = result + Globals.Monsters.GetEquipmentStat(Me.masteryBonuses(bonusSlot), SaveData.ItemStat.Weight)
            End If
        End If

        '計算
        result = result * 4

        ' After multiplying by 4, the total is capped at 36, so any total of 9 or more before the
        ' multiply ends at the cap: 8 gives 32, and 10 gives 36.
        If result > 36 Then result = 36
        Return result
    End Function

    ''' <summary>指定ステータスの上昇下降状況を返す</summary>
    Public Function GetStatColor(ByVal kind As CharacterStats2.StatKind) As Color
        ' White means unchanged. Hp always stays White because ComputeStat never alters it.
        Dim result As Color = Color.White
        Select Case kind
            Case CharacterStats2.StatKind.Hp
                '立ちは下降なし
            Case Else

                '基礎ステータス値
                Dim baseValue As Integer = Me.gauges(CInt(kind)).ReadValue()
                '変動値
                Dim currentValue As Integer = Me.ComputeStat(kind)

                ' Compares against ComputeStat for the same kind: Red when the effective value is
                ' below the base, Aqua when above.
                If baseValue > currentValue Then
                    result = Color.Red
                ElseIf baseValue < currentValue Then
                    result = Color.Aqua
                End If

        End Select
        Return result
    End Function
    ''' <summary>指定ステータスの変動値を返す</summary>
    ''' <param name="kind">返すステータス</param>
    Public Function ComputeStat(ByVal kind As CharacterStats2.StatKind) As Integer
        '基礎ステータス値
        Dim result As Integer = Me.gauges(CInt(kind)).ReadValue()

        Dim modifier, frontKind, backKind As Integer

        ' Agility adds its modifier with a floor of 1, and Hp stays at its base. Every other kind
        ' first has its modifier lowered by held conditions: 7 takes 3 from Attack and 2 from
        ' Defense, 9 takes 2 from Evasion and Defense, 5 takes 3 from Evasion, 3 takes 2 from
        ' Accuracy. The modifier is then clamped to -6..6 and applied through the ladder below.
        Select Case kind
            Case CharacterStats2.StatKind.Agility

                '立ち判定の場合は補正値を足して返す
                result = CInt(result + Me.modifiers(CInt(kind)).ReadValue())
                ' Example: base 3 with modifier -4 gives -1, which is raised to 1.
                If result < 1 Then result = 1
            Case CharacterStats2.StatKind.Hp
                '変動なし
            Case Else
                '各種ステータス

                '補正値を取得
                modifier = Me.modifiers(CInt(kind)).ReadValue()
                '腕力低下
                If kind = CharacterStats2.StatKind.Attack AndAlso Me.HasCondition(Formation.ConditionKind.Condition7) Then modifier = CInt(modifier - 3)
                '魔力低下
                If kind = CharacterStats2.StatKind.Defense AndAlso Me.HasCondition(Formation.ConditionKind.Condition7) Then modifier = CInt(modifier - 2)
                '丈夫低下
                If kind = CharacterStats2.StatKind.Evasion AndAlso Me.HasCondition(Formation.ConditionKind.Condition9) Then modifier = CInt(modifier - 2)
                '魔力低下
                If kind = CharacterStats2.StatKind.Defense AndAlso Me.HasCondition(Formation.ConditionKind.Condition9) Then modifier = CInt(modifier - 2)
                '丈夫低下
                If kind = CharacterStats2.StatKind.Evasion AndAlso Me.HasCondition(Formation.ConditionKind.Condition5) Then modifier = CInt(modifier - 3)
                '根性低下
                If kind = CharacterStats2.StatKind.Accuracy AndAlso Me.HasCondition(Formation.ConditionKind.Condition3) Then modifier = CInt(modifier - 2)

                '下限は-6
                If modifier < -6 Then modifier = -6
                '上限は6
                If modifier > 6 Then modifier = 6

                '補正率を乗算する
                Select Case modifier
                    ' The ladder scales by (3 + n) / 3 for positive n and by 3 / (3 - n) for
                    ' negative n, truncated. Base 90 at +2 gives Fix(90 * 5 / 3) = 150, and at -2
                    ' gives Fix(90 * 3 / 5) = 54.
                    Case 6
                        'RGB:255,255,0
                        result = CInt(Fix(result * 9 / 3))

                    Case 5
                        'RGB:204,255,0
                        result = CInt(Fix(result * 8 / 3))
                    Case 4
                        'RGB:153,255,0
                        result = CInt(Fix(result * 7 / 3))
                    Case 3
                        'RGB:102,255,0
                        result = CInt(Fix(result * 6 / 3))
                    Case 2
                        'RGB:51,255,0
                        result = CInt(Fix(result * 5 / 3))
                    Case 1
                        'RGB:0,255,0
                        result = CInt(Fix(result * 4 / 3))
                    Case 0
                        'RGB:255,255,255
                        result = CInt(Fix(result * 3 / 3))
                    Case -1
                        'RGB:255,204,204
                        result = CInt(Fix(result * 3 / 4))
                    Case -2
                        'RGB:255,153,153
                        result = CInt(Fix(result * 3 / 5))
                    Case -3
                        'RGB:255,102,102
                        result = CInt(Fix(result * 3 / 6))
                    Case -4
                        'RGB:255,51,51
                        result = CInt(Fix(result * 3 / 7))
                    Case -5
                        'RGB:255,0,0
                        result = CInt(Fix(result * 3 / 8))
                    Case -6
                        'RGB:102,0,0
                        result = CInt(Fix(result * 3 / 9))
                End Select

                ' Only non-owners get the stone's front and back adjustments. The kind matching
                ' frontKind gains 10% and the one matching backKind loses 10%, both truncated, so
                ' 150 becomes 165 or 135. When both name the same kind, only the front bonus
                ' applies.
                If Not Me.isOwner Then
                    '洗礼ステータスなど
                    '前衛時
                    frontKind = Globals.Items.GetSkillValue(CInt(Me.stoneId.ReadValue()), ItemData.ItemCategory.Category3)
                    '後衛時
                    backKind = Globals.Items.GetSkillValue(CInt(Me.stoneId.ReadValue()), ItemData.ItemCategory.Category4)
                    ' For stone ID 6, the targets drawn in SetShape or the constructor replace the
                    ' table values.
                    If Me.stoneId.ReadValue() = 6 Then
                        frontKind = Me.bonusTarget1.ReadValue()
                        backKind = Me.bonusTarget2.ReadValue()
                    End If

                    '前衛時補正
                    If frontKind = CInt(kind) Then
                        result = CInt(Fix(result * 1.1))
                    ElseIf backKind = CInt(kind) Then
                        result = CInt(Fix(result * 0.9))
                    End If
                End If

        End Select

        ' Defense and MagicDefense get a flat addition after all scaling, so neither the ladder
        ' nor the front/back factor multiplies it. Owners read the addition through
        ' GetManuscriptValue and non-owners through GetEquipmentStat.
        If kind = CharacterStats2.StatKind.Defense Then
            '魔力の場合は+補正
            '力の魔石の魔力ステータスアップが有効か
            If Me.masteryBonuses(4) > 0 Then
                If Not Me.isOwner Then
                    result = CInt(result + Globals.Monsters.GetEquipmentStat(Me.masteryBonuses(4), SaveData.ItemStat.Magic))
                Else
                    result = CInt(result + Globals.Monsters.GetManuscriptValue(Me.masteryBonuses(4), ItemDefinition.DefinitionStat.Magic))
                End If
            End If

        ElseIf kind = CharacterStats2.StatKind.MagicDefense Then
            '精神の場合は+補正
            '力の魔石の精神ステータスアップが有効か
            If Me.masteryBonuses(1) > 0 Then
                If Not Me.isOwner Then
                    result = CInt(result + Globals.Monsters.GetEquipmentStat(Me.masteryBonuses(1), SaveData.ItemStat.Luck))
                Else
                    result = CInt(result + Globals.Monsters.GetManuscriptValue(Me.masteryBonuses(1), ItemDefinition.DefinitionStat.Rarity))
                End If
            End If

        End If

        Return result
    End Function

    ''' <summary>回避率計算</summary>
    Public Function SelectTarget(Optional ByVal index As Integer = 0) As Integer
        '回避可能か
        Dim canEvade As Boolean = True
        Dim result As Integer = 0

        ' When canEvade ends False, the stone at index is returned instead of a random pick. For
        ' non-owners that index is the caller's argument; for owners the loop below replaces it
        ' with the slot it finds.
        If Not Me.isOwner Then
            'デッキだがデッキ主ではない場合

            '300%率
            If Me.stoneId.ReadValue() = 13 Then
                ' Stone ID 13 skips the roll: without kind 4, the indexed stone is always used.
                If Not Me.HasCondition(Formation.ConditionKind.Condition4) Then
                    '0%
                    canEvade = False
                End If
            Else
                'それ以外の場合
                Dim baseRate, bonusRate As Integer
                Globals.Items.GetTraitLevels(CType(Me.stoneId.ReadValue(), CharacterStats2.SkillSlot), baseRate, bonusRate)
                ' Other non-owners lose the random pick when they lack kind 4 and the roll
                ' succeeds. For example, autoRecovery 50, bonusRate 4 and baseRate 2 give 50 - 6 +
                ' 6 = 50, so a roll of 50 or less fixes the result.
                If Not Me.HasCondition(Formation.ConditionKind.Condition4) AndAlso Me.autoRecovery.ReadValue() - (6 - bonusRate) * 3 + baseRate * 3 >= Helpers.NextRandom(1, 100) Then
                    '87％率
                    canEvade = False
                End If
            End If
        Else
            '回避決定
            If Not Me.HasCondition(Formation.ConditionKind.Condition4) Then
                '魔石チェック
                For slot As Integer = 0 To 5
                    ' Owners without kind 4 take the first slot that has a stone, a positive level
                    ' and HasEffectKindTwo. This only happens while GetPercent(False) is below 50.
                    If Me.stones(slot).ReadValue() > 0 AndAlso Me.stoneLevels(slot).ReadValue() > 0 AndAlso Globals.Items.HasEffectKindTwo(Me.stones(slot).ReadValue()) AndAlso Me.GetPercent(False) < 50 Then
                        '貫通状態なら回避しない
                        '瀕死状態なら回避しない
                        canEvade = False
                        index = slot
                        Exit For
                    End If
                Next

            End If
        End If

        ' The random pick draws from slots with a positive level, counting first and then filling,
        ' as MarkLowestId does. Callers need at least one such slot, because the first element of
        ' the shuffled array is read.
        If canEvade Then
            Dim count As Integer = 0
            For slot As Integer = 0 To 5
                If Me.stoneLevels(slot).ReadValue() > 0 Then
                    count = count + 1
                End If
            Next
            Dim candidates(count - 1) As Integer
            Dim position As Integer = 0
            For slot As Integer = 0 To 5
                If Me.stoneLevels(slot).ReadValue() > 0 Then
                    candidates(position) = Me.stones(slot).ReadValue()
                    position = position + 1
                End If
            Next
            'ランダムに並べ替える
            Dim shuffled As Integer() = (From c In candidates Order By Guid.NewGuid()).ToArray()
            result = shuffled(0)
        Else
            ' Returns the stone ID in the chosen slot, which is 0 if that slot holds no stone.
            result = Me.stones(index).ReadValue()
        End If

        Return result
    End Function

    ''' <summary>力の魔石のスロットを設定する</summary>
    ''' <param name="slot">ループ番号</param>
    ''' <param name="unitId">設定対象石ID</param>
    ''' <param name="gauge">ゲージ値</param>
    Public Sub SetUnit(ByVal slot As Integer, ByVal unitId As Integer, ByVal gauge As Integer)
        ' Maximum is assigned before the level is written with the same gauge. Refresh later caps
        ' its tries at half this Maximum, and Deploy and MarkLowestId lower the level from here.
        Me.stones(slot).WriteValue(unitId)
        Me.stoneLevels(slot).Maximum = gauge
        Me.stoneLevels(slot).WriteValue(gauge)
    End Sub

    ''' <summary>力の魔石IDを返す</summary>
    ''' <param name="slot">ループ番号</param>
    Public Function GetUnitId(ByVal slot As Integer) As Integer
        Return Me.stones(slot).ReadValue()
    End Function

    ''' <summary>力の魔石の解放段階を返す</summary>
    ''' <param name="slot">ループ番号</param>
    Public Function GetTotal(ByVal slot As Integer) As Integer
        ' Deploy advances this by one each time it lowers the slot's level. Apart from the
        ' constructor, nothing else in the class changes it.
        Return Me.stoneFinalLevels(slot).ReadValue()
    End Function

    ''' <summary>速が有効であるか返す</summary>
    ''' <param name="armType">ID</param>
    ''' <param name="bonusSlot">ID変換先</param>
    ''' <returns></returns>
    Private Function TryGetBonusSlot(ByVal armType As Integer, ByRef bonusSlot As Integer) As Boolean
        ' bonusSlot is reset first, so an unmatched armType leaves it at 0 and the function
        ' returns False. The mapping (1 to 6, 2 to 2, 3 to 3, 4 to 5) never yields 1 or 4, the
        ' entries that ComputeStat and CheckConditionChance read directly.
        bonusSlot = 0
        Select Case armType
            Case 1
                '魔法
                bonusSlot = 6
            Case 2
                '神気
                bonusSlot = 2
            Case 3
                '光
                bonusSlot = 3
            Case 4
                '雷
                bonusSlot = 5
        End Select

        If bonusSlot > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>速ステータスを計算する</summary>
    ''' <param name="slot">ID</param>
    ''' <returns></returns>
    Public Function GetUnitAttack(ByVal slot As Integer) As Integer
        Dim result As Integer
        ' Empty slots give 0. Otherwise the result is the stone's Value2 entry, plus the bonus's
        ' Attack value when its Value5 maps to a positive mastery bonus: from GetEquipmentStat for
        ' non-owners, or from GetManuscriptValue for owners.
        If Me.stones(slot).ReadValue() > 0 Then
            '魔石属性が戦闘用なら
            'レベル
            result = Globals.Items.GetSkillValue(CInt(Me.stones(slot).ReadValue()), EnergyRecord.EnergySlot.Value2)
            '力の魔石の速ステータスアップが有効か
            Dim bonusSlot As Integer
            If Me.TryGetBonusSlot(Globals.Items.GetSkillValue(CInt(Me.stones(slot).ReadValue()), EnergyRecord.EnergySlot.Value5), bonusSlot) Then
                If Me.masteryBonuses(bonusSlot) > 0 Then
                    If Not Me.isOwner Then
                        result = result + Globals.Monsters.GetEquipmentStat(Me.masteryBonuses(bonusSlot), SaveData.ItemStat.Attack)
                    Else
                        result = result + Globals.Monsters.GetManuscriptValue(Me.masteryBonuses(bonusSlot), ItemDefinition.DefinitionStat.Attack)
                    End If
                End If
            End If
        Else
            result = 0
        End If
        Return result
    End Function

    ''' <summary>力の魔石（前衛）のループ番号を返す</summary>
    ''' <param name="unitId">ID</param>
    Public Function FindUnitIndex(ByVal unitId As Integer) As Integer
        ' Returns the first slot holding unitId, or -1 when none does. A unitId of 0 matches the
        ' first empty slot.
        Dim result As Integer = -1
        For slot As Integer = 0 To 5
            If Me.stones(slot).ReadValue() = unitId Then
                result = slot
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>会心率計算</summary>
    ''' <param name="slot">ID</param>
    ''' <param name="gutsBase">根性修正値</param>
    ''' <param name="limitCheck">上限チェック</param>
    ''' <returns></returns>
    Public Function ComputeHit(ByVal slot As Integer, ByVal gutsBase As Integer, Optional ByVal limitCheck As Boolean = True) As Integer
        Dim critical As Integer
        '必中かどうか
        Dim isCertain As Boolean = False

        ' result starts as the stone's Value3 entry plus any mastery bonus, or 0 for an empty
        ' slot. It is then scaled by a level derived from the Accuracy stat.
        Dim result As Integer = 0
        Dim bonusSlot As Integer
        '力の魔石の有無で分岐する
        If Me.stones(slot).ReadValue() > 0 Then
            '会心値
            critical = Globals.Items.GetSkillValue(CInt(Me.stones(slot).ReadValue()), EnergyRecord.EnergySlot.Value3)
            ' A Value3 of 0 marks the hit as certain, and it also skips the bonus lookup below.
            If critical = 0 Then
                isCertain = True
            End If

            ' The bonus is looked up only for a positive critical. Its Defense value is added from
            ' GetEquipmentStat for non-owners or from GetManuscriptValue for owners; without a
            ' positive bonus, the raw critical is kept.
            If critical > 0 AndAlso Me.TryGetBonusSlot(Globals.Items.GetSkillValue(CInt(Me.stones(slot).ReadValue()), EnergyRecord.EnergySlot.Value5), bonusSlot) Then
                'それ以外の会心率アップ
                If Me.masteryBonuses(bonusSlot) > 0 Then
                    If Not Me.isOwner Then
                        result = critical + Globals.Monsters.GetEquipmentStat(Me.masteryBonuses(bonusSlot), SaveData.ItemStat.Defense)
                    Else
                        '％UP
                        result = critical + Globals.Monsters.GetManuscriptValue(Me.masteryBonuses(bonusSlot), ItemDefinition.DefinitionStat.Defense)
                    End If
                Else
                    result = critical
                End If
            Else
                result = critical
            End If

        Else
            result = 0

        End If

        '根性補正を足す
        Dim ratio As Double
        ' ratio is a floating-point division of the effective Accuracy by gutsBase, e.g. 60 / 100
        ' = 0.6.
        ratio = Me.ComputeStat(CharacterStats2.StatKind.Accuracy) / gutsBase

        Dim compareValue As Double = ratio
        '補正倍率
        Dim level As Integer
        ' Each band maps ratio to a level from -6 to 6, so 0.6 falls within 0.65 and gives -2. The
        ' lower bands include their bound and the upper ones exclude it, so exactly 0.85 is -1 and
        ' exactly 1.15 is +1.
        Select Case compareValue
            Case Is <= 0.1
                level = -6
            Case Is <= 0.2
                level = -5
            Case Is <= 0.35
                level = -4
            Case Is <= 0.5
                level = -3
            Case Is <= 0.65
                level = -2
            Case Is <= 0.85
                level = -1
            Case Is < 1.15
                level = 0
            Case Is < 1.35
                level = 1
            Case Is < 1.55
                level = 2
            Case Is < 1.75
                level = 3
            Case Is < 1.95
                level = 4
            Case Is < 2.2
                level = 5
            Case Else
                level = 6
        End Select

        '下限は-6
        If level < -6 Then level = -6
        '上限は6
        If level > 6 Then level = 6

        '補正率を乗算する
        Select Case level
            ' Uses the same ladder as ComputeStat: a critical of 20 at level -2 gives Fix(20 * 3 /
            ' 5) = 12.
            Case -6
                'RGB:102,0,0
                result = CInt(Fix(result * 3 / 9))
            Case -5
                'RGB:255,0,0
                result = CInt(Fix(result * 3 / 8))
            Case -4
                'RGB:255,51,51
                result = CInt(Fix(result * 3 / 7))
            Case -3
                'RGB:255,102,102
                result = CInt(Fix(result * 3 / 6))
            Case -2
                'RGB:255,153,153
                result = CInt(Fix(result * 3 / 5))
            Case -1
                'RGB:255,204,204
                result = CInt(Fix(result * 3 / 4))
            Case 0
                'RGB:255,255,255
                result = CInt(Fix(result * 3 / 3))
            Case 1
                'RGB:0,255,0
                result = CInt(Fix(result * 4 / 3))
            Case 2
                'RGB:51,255,0
                result = CInt(Fix(result * 5 / 3))
            Case 3
                'RGB:102,255,0
                result = CInt(Fix(result * 6 / 3))
            Case 4
                'RGB:153,255,0
                result = CInt(Fix(result * 7 / 3))
            Case 5
                'RGB:204,255,0
                result = CInt(Fix(result * 8 / 3))
            Case 6
                'RGB:255,255,0
                result = CInt(Fix(result * 9 / 3))
        End Select


        '根性の結果
        If limitCheck Then
            ' With limitCheck, any result above 100, a result of 0, and a certain hit all become
            ' 100. This means an empty slot also reads as 100.
            If result > 100 OrElse result = 0 OrElse isCertain = True Then
                '100%
                result = 100
            End If
        Else
            ' Without limitCheck, the scaled value is returned without bounds, except that a
            ' certain hit is forced to 0.
            If isCertain = True Then
                '0%
                result = 0
            End If
        End If

        Return result
    End Function

    ''' <summary>力の魔石の数を返す</summary>
    Public Function CountAlive() As Integer
        Dim count As Integer = 0
        Dim slot As Integer
        For slot = 0 To 5
            ' Counts slots holding any stone ID regardless of level, unlike SelectTarget's pool,
            ' which goes by level only.
            If Me.stones(slot).ReadValue() > 0 Then
                count = count + 1
            End If
        Next
        Return count
    End Function

    ''' <summary>力の魔石のレベルが上がる</summary>
    ''' <param name="unitId">石ID</param>
    Public Sub Deploy(ByVal unitId As Integer)
        Dim slot As Integer
        For slot = 0 To 5
            ' Only the first slot holding unitId changes: its level is lowered by 1 and its final
            ' level advanced by 1. GetCharges and GetTotal return these two values.
            If Me.stones(slot).ReadValue() = unitId Then
                Me.stoneLevels(slot).Retreat(1)
                Me.stoneFinalLevels(slot).Advance(1)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>力の魔石のレベルを返す</summary>
    ''' <param name="slot">ID</param>
    Public Function GetCharges(ByVal slot As Integer) As Integer
        Return Me.stoneLevels(slot).ReadValue()
    End Function

    ''' <summary>各力の魔石のマスター率アップ値を設定</summary>
    ''' <param name="kind">種類</param>
    ''' <param name="value">アップ値</param>
    Public Sub SetEquipment(ByVal kind As CharacterStats2.AptitudeKind, ByVal value As Integer)
        ' masteryBonuses has entries 0 to 6 and is indexed by the AptitudeKind value. The class
        ' reads entries 1 and 4 directly, and entries 2, 3, 5 and 6 through TryGetBonusSlot.
        Me.masteryBonuses(kind) = value
    End Sub

    ''' <summary>洗礼率アップ値を設定</summary>
    ''' <param name="value">アップ値</param>
    Public Sub SetExtraHits(ByVal value As Integer)
        ' recoveryRate sets the number of extra rolls in ComputeAccuracy, as well as their success
        ' threshold.
        Me.recoveryRate.WriteValue(value)
    End Sub
    ''' <summary>自動回復を設定</summary>
    ''' <param name="value">アップ値</param>
    Public Sub SetMorale(ByVal value As Integer)
        ' autoRecovery is the base of the non-owner roll in SelectTarget.
        Me.autoRecovery.WriteValue(value)
    End Sub
    ''' <summary>マスター率を設定</summary>
    ''' <param name="value">値</param>
    Public Sub SetPower(ByVal value As Integer)
        ' masteryRate drives the restore amount and the level-up factor in Refresh, and the
        ' divisor in ComputeRecovery.
        Me.masteryRate.WriteValue(value)
    End Sub

    ''' <summary>マスター率を返す</summary>
    Public Function GetPower() As Integer
        Return Me.masteryRate.ReadValue()
    End Function

    ''' <summary>課題の段階を設定</summary>
    ''' <param name="value">種類</param>
    Public Sub SetRank(ByVal value As Integer)
        ' rankCounter is only stored here and read back by GetRank within this class.
        Me.rankCounter.WriteValue(value)
    End Sub

    ''' <summary>課題の段階を返す</summary>
    Public Function GetRank() As Integer
        Return Me.rankCounter.ReadValue()
    End Function



    ''' <summary>コンストラクタ</summary>
    Public Sub New(ByVal formationId As Integer, ByVal labelName As String, ByVal tierId As Integer, ByVal owner As Boolean)
        Me.labelText = labelName
        Me.id = formationId
        Me.isOwner = owner
        '所持コメットバージョン
        Me.tierValue = tierId

        '各要素を初期化
        '体力
        Dim index As Integer
        ' gauges and modifiers share the same nine entries, so one loop creates both, each counter
        ' built with the label.
        For index = 0 To Me.gauges.Length() - 1
            Me.gauges(index) = New BoundedCounter(Me.labelText, 0, "")
            Me.modifiers(index) = New BoundedCounter(Me.labelText, 0, "")
            '補正値の範囲は-6～6
            Me.modifiers(index).WriteValue(0)
            ' -6 to 6 is the same band that ComputeStat clamps its modifier to.
            Me.modifiers(index).Minimum = -6
            Me.modifiers(index).Maximum = 6
        Next
        Me.recoveryRate = New BoundedCounter(Me.labelText, 0, "")
        Me.autoRecovery = New BoundedCounter(Me.labelText, 0, "")
        Me.stoneId = New BoundedCounter(Me.labelText, 0, "")
        Me.rankCounter = New BoundedCounter(Me.labelText, 0, "")
        Me.masteryRate = New BoundedCounter(Me.labelText, 0, "")

        ' stones, stoneLevels and stoneFinalLevels share six entries and are created together.
        For index = 0 To Me.stoneLevels.Length() - 1
            Me.stoneLevels(index) = New BoundedCounter(Me.labelText, 0, "")
            Me.stones(index) = New BoundedCounter(Me.labelText, 0, "")
            Me.stoneFinalLevels(index) = New BoundedCounter(Me.labelText, 0, "")
        Next

        ' Both targets must exist before the stone draw below, which may write them.
        Me.bonusTarget1 = New BoundedCounter(Me.labelText, 0, "")
        Me.bonusTarget2 = New BoundedCounter(Me.labelText, 0, "")

        '魔法石
        If Me.isOwner Then
            '抽選する
            Me.stoneId.WriteValue(Helpers.NextRandom(1, 25))
            '補正値設定（ランダム先）
            If Me.stoneId.ReadValue() = 6 Then
                'ランダム
                Dim targets As Integer() = Helpers.ShuffleRange(2, 7, 0)
                ' Owners draw a stone ID with NextRandom(1, 25) and, for ID 6, get their two
                ' targets the same way SetShape does. Non-owners keep their initial stone ID until
                ' SetShape is called.
                Me.bonusTarget1.WriteValue(targets(0))
                Me.bonusTarget2.WriteValue(targets(1))
            End If
        End If

    End Sub


End Class
