''' <summary>
''' Holds one character's stats, progression, buffs, flags and action history, and converts all of
''' it to and from one semicolon-separated save string. Most numeric values live in BoundedCounter
''' objects that InitializeCounters creates, so both constructors set the name first and call it
''' before any counter is touched. Experience gains flow from AddExperience through AddStatProgress
''' into the current stats, which are capped by the base stats that RollBaseStat grows. Calling
''' SaveStatSnapshot before those gains lets BuildLevelUpMessage report the differences. Buffs
''' occupy six parallel slots keyed by a nonzero id, and GetField exposes most values plus counts
''' derived from the action list.
''' </summary>
Public Class CharacterStats2
    ''' <summary>
    ''' Passed to every BoundedCounter in InitializeCounters, so it must be assigned before that
    ''' call.
    ''' </summary>
    Private _charName As String = ""
    ''' <summary>
    ''' Declared without New, so these stay Nothing until InitializeCounters runs.
    ''' </summary>
    Private _totalExp, _experience, _stamina, _focus, _hp As BoundedCounter
    Private _rarity, _generation, _bonus, _maxHp, _luck As Integer
    ''' <summary>
    ''' Current and base stats hold nine entries (0 to 8) and growth rates eight (0 to 7); StatKind
    ''' values are used directly as indexes into them.
    ''' </summary>
    Private _currentStats(8), _baseStats(8), _growthRates(7) As BoundedCounter
    ''' <summary>
    ''' Three parallel arrays for six buff slots: slot i's id, value and remaining turns share index
    ''' i, and an id of 0 marks the slot as free.
    ''' </summary>
    Private _buffIds(5), _buffValues(5), _buffTurns(5) As BoundedCounter
    Private _level, _rank, _mana, _charm As BoundedCounter
    Private _karma, _fatigue, _hunger, _sleep As BoundedCounter
    ''' <summary>
    ''' Only indexes 1 to 6 are read, written and saved, matching AptitudeKind; index 0 stays
    ''' unused.
    ''' </summary>
    Private _aptitudes(6) As Integer
    Private _potential As Integer
    ''' <summary>
    ''' Per-stat accumulator that AddStatProgress converts into stat increases in steps of 5.
    ''' </summary>
    Private _statProgress(7) As BoundedCounter
    ''' <summary>
    ''' Five entries of 0 or 1, set through SetFlag or SetAllFlags and saved as save field 7.
    ''' </summary>
    Private _flags(4) As Integer
    ''' <summary>
    ''' Holds GridRecord entries; Value1 is the generation, Value2 the kind, Value3 the time and
    ''' Value4 the state, as filled by AddAction.
    ''' </summary>
    Private _actions As New ArrayList
    ''' <summary>
    ''' Four entries where 0 means still locked; FindFirstFreeUnlock scans them in order.
    ''' </summary>
    Private _unlocks(3) As Integer
    Const ActionLimit = 999
    ''' <summary>
    ''' Copy of current stats 0 to 7 taken by SaveStatSnapshot and compared against in
    ''' BuildLevelUpMessage.
    ''' </summary>
    Private _statSnapshot(7) As Integer

    ''' <summary>
    ''' Starts at 1, so each member doubles as an index into the stat arrays, and index 0 is never
    ''' reached through the enum.
    ''' </summary>
    Enum StatKind
        Hp = 1
        Attack
        Accuracy
        Defense
        Evasion
        MagicAttack
        MagicDefense
        Agility
    End Enum

    Enum AptitudeKind
        Aptitude1 = 1
        Aptitude2
        Aptitude3
        Aptitude4
        Aptitude5
        Aptitude6
    End Enum

    ''' <summary>
    ''' Selector for GetField; some members read stored values and others are computed from HP or
    ''' from the action list.
    ''' </summary>
    Enum StatusField
        Level = 1
        Potential
        Stamina
        HpPercent
        TotalExp
        Focus
        Rarity
        Rank
        Mana
        CurrentHp
        Charm
        Luck
        Karma
        Fatigue
        Hunger
        Sleep
        HpLossPercent
        ActionCount
        UnfinishedActions
        FinishedActions
        ConsecutiveActions
        FreeUnlock
    End Enum

    Enum SkillSlot
        Slot1 = 1
        Slot2
        Slot3
        Slot4
        Slot5
        Slot6
        Slot7
        Slot8
        Slot9
        Slot10
        Slot11
        Slot12
        Slot13
        Slot14
        Slot15
        Slot16
        Slot17
        Slot18
        Slot19
        Slot20
        Slot21
        Slot22
        Slot23
        Slot24
        Slot25
    End Enum

    ''' <summary>
    ''' Covers all five flag entries, the full range of _flags.
    ''' </summary>
    Public Sub SetAllFlags()
        For i = 0 To 4
            Me._flags(i) = 1
        Next
    End Sub

    ''' <summary>
    ''' Loads a string produced by Serialize. Nothing is loaded and no counters are created unless
    ''' the string splits into exactly 35 parts.
    ''' </summary>
    Public Sub New(ByVal data As String)
        'プロパティに値をセットする
        Dim parts(), values() As String


        'すべて配列にする
        parts = data.Split(";"c)
        ' The counters are created only inside this branch, after the name is set, so each one
        ' receives the loaded name.
        If parts.Length = 35 Then
            Me._charName = parts(0)
            InitializeCounters()

            _totalExp.WriteValue(CInt(parts(1)))
            _experience.WriteValue(CInt(parts(2)))
            _stamina.WriteValue(CInt(parts(3)))
            _focus.WriteValue(CInt(parts(4)))
            _hp.WriteValue(CInt(parts(5)))

            ' Inner values are separated by backslashes; parts 6, 19 and 20 to 23 each hold one
            ' value per array slot.
            values = parts(6).Split("\"c)
            For i = 0 To 8
                _baseStats(i).WriteValue(CInt(values(i)))
            Next

            values = parts(7).Split("\"c)
            For i = 0 To Me._flags.Length - 1
                Me._flags(i) = CInt(values(i))
            Next

            ' An empty field means no actions were saved. Skipping it avoids converting the single
            ' empty string that Split would return.
            If parts(8) <> "" Then
                Dim rec As GridRecord
                values = parts(8).Split("\"c)
                ' Reads four values per record, and a trailing group of fewer than four is
                ' dropped: with 9 values the loop runs for i = 0 and 4, giving two records.
                For i = 0 To values.Length - 4 Step 4
                    rec = New GridRecord
                    With rec
                        .Value1 = CInt(values(i))
                        .Value2 = CInt(values(i + 1))
                        .Value3 = CInt(values(i + 2))
                        .Value4 = CInt(values(i + 3))
                    End With
                    Me._actions.Add(rec)

                Next

            End If

            If parts(9) <> "" Then
                values = parts(9).Split("\"c)
                For i = 0 To Me._unlocks.Length - 1
                    Me._unlocks(i) = CInt(values(i))
                Next
            End If

            ' Parts 10 to 13 are never read; Serialize leaves them empty, so the string still
            ' splits into 35 parts.
            _rarity = CInt(parts(14))
            _generation = CInt(parts(15))
            _bonus = CInt(parts(16))
            _maxHp = CInt(parts(17))
            _luck = CInt(parts(18))

            values = parts(19).Split("\"c)
            If values.Length <> 9 Then
                'エラー
            End If
            For i = 0 To values.Length - 1
                Me._currentStats(i).WriteValue(CInt(values(i)))
            Next

            values = parts(20).Split("\"c)
            If values.Length <> 8 Then
                'エラー
            End If
            For i = 0 To values.Length - 1
                _growthRates(i).WriteValue(CInt(values(i)))
            Next

            values = parts(21).Split("\"c)
            If values.Length <> 6 Then
                'エラー
            End If
            For i = 0 To values.Length - 1
                _buffIds(i).WriteValue(CInt(values(i)))
            Next

            values = parts(22).Split("\"c)
            If values.Length <> 6 Then
                'エラー
            End If
            For i = 0 To values.Length - 1
                _buffValues(i).WriteValue(CInt(values(i)))
            Next

            values = parts(23).Split("\"c)
            If values.Length <> 6 Then
                'エラー
            End If
            For i = 0 To values.Length - 1
                _buffTurns(i).WriteValue(CInt(values(i)))
            Next

            _level.WriteValue(CInt(parts(24)))
            _rank.WriteValue(CInt(parts(25)))
            _mana.WriteValue(CInt(parts(26)))
            _charm.WriteValue(CInt(parts(27)))

            ' Value i goes to aptitude index i + 1, keeping index 0 unused as in SetAptitude.
            values = parts(28).Split("\"c)
            For i = 0 To values.Length - 1
                Me._aptitudes(1 + i) = CInt(values(i))
            Next

            _potential = CInt(parts(29))

            _karma.WriteValue(CInt(parts(30)))
            _fatigue.WriteValue(CInt(parts(31)))
            _hunger.WriteValue(CInt(parts(32)))
            _sleep.WriteValue(CInt(parts(33)))

            values = parts(34).Split("\"c)
            For i = 0 To values.Length - 1
                Me._statProgress(i).WriteValue(CInt(values(i)))
            Next


        End If


    End Sub

    ''' <summary>
    ''' Builds the exact 35-part layout the data constructor expects: ';' between parts, '\' between
    ''' values inside a part.
    ''' </summary>
    Public Function Serialize() As String
        ' Upper bound 34 gives 35 entries; those never assigned (10 to 13) are Nothing, which Join
        ' writes as empty text.
        Dim fields(34) As String

        fields(0) = Me._charName
        fields(1) = CStr(Me._totalExp.ReadValue)
        fields(2) = CStr(Me._experience.ReadValue)
        fields(3) = CStr(Me._stamina.ReadValue)
        fields(4) = CStr(Me._focus.ReadValue)
        fields(5) = CStr(Me._hp.ReadValue)

        For i = 0 To 8
            ' Each value is followed by a separator, and RemoveLastChar is applied once the loop
            ' ends to strip the trailing one.
            fields(6) = fields(6) & CStr(Me._baseStats(i).ReadValue) & "\"
        Next
        fields(6) = Helpers.RemoveLastChar(fields(6))

        For i = 0 To Me._flags.Length - 1
            fields(7) = fields(7) & CStr(Me._flags(i)) & "\"
        Next
        fields(7) = Helpers.RemoveLastChar(fields(7))

        ' Each record writes its own text through ToSaveString; the constructor reads these back
        ' in groups of four values.
        For Each rec As GridRecord In Me._actions
            fields(8) = fields(8) & rec.ToSaveString() & "\"
        Next
        fields(8) = Helpers.RemoveLastChar(fields(8))

        For i = 0 To Me._unlocks.Length - 1
            fields(9) = fields(9) & CStr(Me._unlocks(i)) & "\"
        Next
        fields(9) = Helpers.RemoveLastChar(fields(9))

        fields(14) = CStr(_rarity)
        fields(15) = CStr(_generation)
        fields(16) = CStr(_bonus)
        fields(17) = CStr(_maxHp)
        fields(18) = CStr(_luck)

        For i = 0 To 8
            fields(19) = fields(19) & CStr(_currentStats(i).ReadValue) & "\"
        Next
        fields(19) = Helpers.RemoveLastChar(fields(19))

        For i = 0 To 7
            fields(20) = fields(20) & CStr(_growthRates(i).ReadValue) & "\"
        Next
        fields(20) = Helpers.RemoveLastChar(fields(20))

        ' The three buff fields are built in one pass because they share slot indexes.
        For i = 0 To 5
            fields(21) = fields(21) & CStr(_buffIds(i).ReadValue) & "\"
            fields(22) = fields(22) & CStr(_buffValues(i).ReadValue) & "\"
            fields(23) = fields(23) & CStr(_buffTurns(i).ReadValue) & "\"
        Next
        fields(21) = Helpers.RemoveLastChar(fields(21))
        fields(22) = Helpers.RemoveLastChar(fields(22))
        fields(23) = Helpers.RemoveLastChar(fields(23))

        fields(24) = CStr(Me._level.ReadValue)
        fields(25) = CStr(Me._rank.ReadValue)
        fields(26) = CStr(Me._mana.ReadValue)
        fields(27) = CStr(Me._charm.ReadValue)

        ' Writes aptitude indexes 1 to 6 only, the same range the constructor fills.
        For i = 1 To 6
            fields(28) = fields(28) & CStr(Me._aptitudes(i)) & "\"
        Next
        fields(28) = Helpers.RemoveLastChar(fields(28))

        fields(29) = CStr(_potential)

        fields(30) = CStr(Me._karma.ReadValue)
        fields(31) = CStr(Me._fatigue.ReadValue)
        fields(32) = CStr(Me._hunger.ReadValue)
        fields(33) = CStr(Me._sleep.ReadValue)

        For i = 0 To 7
            fields(34) = fields(34) & CStr(Me._statProgress(i).ReadValue) & "\"
        Next
        fields(34) = Helpers.RemoveLastChar(fields(34))

        Return Join(fields, ";")
    End Function

    ''' <summary>
    ''' Any value outside StatKind's 1 to 8, including 0, yields an empty label.
    ''' </summary>
    Private Function GetStatLabel(ByVal kind As StatKind) As String
        Select Case kind
            Case StatKind.Hp
                Return "体力"
            Case StatKind.Attack
                Return "攻撃"
            Case StatKind.Accuracy
                Return "命中"
            Case StatKind.Evasion
                Return "回避"
            Case StatKind.Defense
                Return "防御"
            Case StatKind.MagicAttack
                Return "魔攻"
            Case StatKind.MagicDefense
                Return "魔防"
            Case StatKind.Agility
                Return "敏捷"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Values outside AptitudeKind match no case and are ignored.
    ''' </summary>
    Public Sub SetAptitude(ByVal kind As AptitudeKind, ByVal value As Integer)
        Select Case kind
            Case AptitudeKind.Aptitude1
                _aptitudes(1) = value
            Case AptitudeKind.Aptitude2
                _aptitudes(2) = value
            Case AptitudeKind.Aptitude3
                _aptitudes(3) = value
            Case AptitudeKind.Aptitude4
                _aptitudes(4) = value
            Case AptitudeKind.Aptitude5
                _aptitudes(5) = value
            Case AptitudeKind.Aptitude6
                _aptitudes(6) = value
        End Select
    End Sub

    ''' <summary>
    ''' Unknown kinds return 0, the same as an unset aptitude.
    ''' </summary>
    Public Function GetAptitude(ByVal kind As AptitudeKind) As Integer
        Select Case kind
            Case AptitudeKind.Aptitude1
                Return _aptitudes(1)
            Case AptitudeKind.Aptitude2
                Return _aptitudes(2)
            Case AptitudeKind.Aptitude4
                Return _aptitudes(4)
            Case AptitudeKind.Aptitude3
                Return _aptitudes(3)
            Case AptitudeKind.Aptitude5
                Return _aptitudes(5)
            Case AptitudeKind.Aptitude6
                Return _aptitudes(6)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Unlisted selectors fall to Case Else, where Nothing converts to 0 for an Integer result.
    ''' </summary>
    Public Function GetField(ByVal kind As StatusField) As Integer
        Select Case kind
            Case StatusField.Level
                Return _level.ReadValue
            Case StatusField.Potential
                Return _potential
            Case StatusField.Stamina
                Return _stamina.ReadValue
            Case StatusField.HpPercent
                'HP
                If Me._hp.ReadValue = 0 Then
                    Return _experience.ReadValue
                End If
                ' Percentage of HP missing, truncated before subtracting: HP 31 of 120 gives
                ' Fix(25.83) = 25, so 75 is returned.
                Return 100 - Fix(Me._hp.ReadValue / _maxHp * 100)
            Case StatusField.TotalExp
                Return Me._totalExp.ReadValue
            Case StatusField.Focus
                Return Me._focus.ReadValue
            Case StatusField.Rarity
                Return Me._rarity
            Case StatusField.Rank
                Return Me._rank.ReadValue
            Case StatusField.Mana
                Return Me._mana.ReadValue
            Case StatusField.CurrentHp
                Return Me._hp.ReadValue
            Case StatusField.Charm
                Return Me._charm.ReadValue
            Case StatusField.Luck
                Return Me._luck
            Case StatusField.Karma
                Return Me._karma.ReadValue
            Case StatusField.Fatigue
                Return Me._fatigue.ReadValue
            Case StatusField.Hunger
                Return Me._hunger.ReadValue
            Case StatusField.Sleep
                Return Me._sleep.ReadValue

            Case StatusField.HpLossPercent
                '与ダメージ
                Return Fix((_maxHp - Me._hp.ReadValue) / _maxHp * 100)
            Case StatusField.ActionCount
                Return CountActions()
            Case StatusField.UnfinishedActions
                '達成クエスト数
                Return CountUnfinishedActions()
            Case StatusField.ConsecutiveActions
                '現在のクエスト連鎖
                Return CountConsecutiveActions()
            Case StatusField.FinishedActions
                '継続クエスト数
                Return CountFinishedActions()

            Case StatusField.FreeUnlock
                '次の連番
                Return FindFirstFreeUnlock()
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Stamps the record with the character's current generation, so records stay tied to the
    ''' generation that created them.
    ''' </summary>
    Public Sub AddAction(ByVal time As Integer, ByVal kind As Integer, ByVal state As Integer)
        Dim rec As New GridRecord
        With rec
            .Value2 = kind
            .Value4 = state
            .Value3 = time
            .Value1 = Me._generation
        End With
        Me._actions.Add(rec)
    End Sub

    ''' <summary>
    ''' True only when, for every kind 81, 82, 83 and 84, some record has state 0 and a time in the
    ''' same 48-wide block as the current TurnIndex.
    ''' </summary>
    Public Function CheckCompletion() As Boolean
        Dim completed As Boolean = False
        Dim found(3) As Boolean
        ' Integer division groups turn indexes into blocks of 48; turns 100 and 130 both fall in
        ' block 2.
        Dim day As Integer = Globals.Trophies.TurnIndex \ 48
        For Each rec As GridRecord In Me._actions
            With rec
                If .Value4 = 0 Then
                    Select Case .Value2
                        Case 81
                            ' Records from other blocks are skipped, so older entries of the same
                            ' kind never count.
                            If day <> .Value3 \ 48 Then
                                Continue For
                            Else
                                found(0) = True
                            End If
                        Case 82
                            If day <> .Value3 \ 48 Then
                                Continue For
                            Else
                                found(1) = True
                            End If
                        Case 83
                            If day <> .Value3 \ 48 Then
                                Continue For
                            Else
                                found(2) = True
                            End If
                        Case 84
                            If day <> .Value3 \ 48 Then
                                Continue For
                            Else
                                found(3) = True
                            End If
                    End Select
                End If
            End With
        Next
        If found(0) AndAlso found(1) AndAlso found(2) AndAlso found(3) Then
            completed = True
        End If
        Return completed

    End Function

    ''' <summary>
    ''' Returns the list itself rather than a copy, so changes made by the caller show up in the
    ''' counts and in Serialize.
    ''' </summary>
    Public Function GetActions() As ArrayList
        GetActions = Me._actions
    End Function

    Public Function CountActions() As Integer
        CountActions = Me._actions.Count
    End Function

    ''' <summary>
    ''' Counts records whose state is exactly 0; negative states are counted by neither this nor
    ''' CountFinishedActions.
    ''' </summary>
    Public Function CountUnfinishedActions() As Integer
        Dim count As Integer = 0
        For Each rec As GridRecord In Me._actions
            With rec
                If .Value4 = 0 Then
                    count += 1
                End If
            End With
        Next
        Return count
    End Function

    Public Function CountFinishedActions() As Integer
        Dim count As Integer = 0
        For Each rec As GridRecord In Me._actions
            With rec
                If .Value4 > 0 Then
                    count += 1
                End If
            End With
        Next
        Return count
    End Function

    ''' <summary>
    ''' Length of the run of state-0 records at the end of the list: any nonzero state resets it, so
    ''' states 0, 2, 0, 0 give 2.
    ''' </summary>
    Public Function CountConsecutiveActions() As Integer
        Dim count As Integer = 0
        For Each rec As GridRecord In Me._actions
            With rec
                If .Value4 = 0 Then
                    count += 1
                Else
                    count = 0
                End If
            End With
        Next
        Return count

    End Function

    ''' <summary>
    ''' Walks back from time in steps of 48, up to 11 steps, counting how many consecutive steps
    ''' have a state-0 record of this kind. For time 200, records at 200 and 152 but none at 104
    ''' give 2.
    ''' </summary>
    Public Function CountMatchingActions(ByVal kind As Integer, ByVal time As Integer) As Integer
        Dim count As Integer = 0
        CountMatchingActions = 0
        For period As Integer = 0 To 10
            Dim found As Boolean = False
            For Each rec As GridRecord In Me._actions
                With rec
                    ' Only one record per step is counted, because Exit For leaves the inner loop
                    ' at the first match.
                    If .Value2 = kind AndAlso .Value4 = 0 AndAlso .Value3 = time - 48 * period Then
                        found = True
                        count += 1
                        Exit For
                    End If
                End With
            Next
            ' The first step with no match ends the count, so gaps are never skipped over.
            If found = False Then Exit For
        Next
        CountMatchingActions = count

    End Function

    ''' <summary>
    ''' Out-of-range indexes are ignored rather than raising an error.
    ''' </summary>
    Public Sub SetFlag(ByVal index As Integer)
        If index < Me._flags.Length AndAlso index >= 0 Then
            Me._flags(index) = 1
        End If
    End Sub

    ''' <summary>
    ''' Out-of-range indexes read as 0, the same as an unset flag.
    ''' </summary>
    Public Function GetFlag(ByVal index As Integer) As Integer
        If index < Me._flags.Length AndAlso index >= 0 Then
            Return Me._flags(index)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Indexes by the enum's numeric value, 1 to 8.
    ''' </summary>
    Public Function GetCurrentStat(ByVal kind As StatKind) As Integer
        GetCurrentStat = Me._currentStats(kind).ReadValue()
    End Function

    Public Sub RaiseSleep()
        Me._sleep.Advance(1)
    End Sub

    ''' <summary>
    ''' Call before levelling or stat changes so BuildLevelUpMessage can compute each stat's
    ''' increase.
    ''' </summary>
    Public Sub SaveStatSnapshot()
        For i As Integer = 0 To 7
            Me._statSnapshot(i) = Me._currentStats(i).ReadValue()
        Next
    End Sub

    Public Function BuildLevelUpMessage() As String
        ' Wraps the name in a color tag for the caller's text display.
        Dim message As String = "<color=#bfbfdf>" & Me._charName & "</color>のレベルが" & Me._level.ReadValue & "になった"
        For i = 0 To 7
            ' Only stats higher than their snapshot add a line: 12 against a snapshot of 9 adds a
            ' line ending "(+3)".
            If Me._currentStats(i).ReadValue > Me._statSnapshot(i) Then
                message = Helpers.AppendLine(message, Me.GetStatLabel(i) & "が" & Me._currentStats(i).ReadValue & "になった(+" & Me._currentStats(i).ReadValue - Me._statSnapshot(i) & ")")
            End If
        Next
        Return message
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first locked entry, so entries 1, 1, 0, 0 give 3. When
    ''' none is locked the result is 6.
    ''' </summary>
    Public Function FindFirstFreeUnlock() As Integer
        Dim result As Integer = 0
        For i As Integer = 0 To Me._unlocks.Length - 1
            If Me._unlocks(i) = 0 Then
                result = i + 1
                Exit For
            End If
        Next
        If result = 0 Then
            result = 6
        End If
        Return result
    End Function

    ''' <summary>
    ''' Takes a 0-based index, unlike FindFirstFreeUnlock's 1-based result.
    ''' </summary>
    Public Sub MarkUnlocked(ByVal index As Integer)
        Me._unlocks(index) = 1
    End Sub

    ''' <summary>
    ''' Replaces the first slot holding oldId with newId and value and resets its turns to 0; if no
    ''' slot matches, nothing changes.
    ''' </summary>
    Public Sub SetBuff(ByVal oldId As Integer, ByVal newId As Integer, ByVal value As Integer)
        For i = 0 To 5
            If Me._buffIds(i).ReadValue = oldId Then
                Me._buffIds(i).WriteValue(newId)
                Me._buffValues(i).WriteValue(value)
                Me._buffTurns(i).WriteValue(0)
                Exit For
            ElseIf i = 5 Then
                'エラー
            End If
        Next
    End Sub

    ''' <summary>
    ''' A slot below 6 is overwritten directly; the default 6 picks the first free slot and does
    ''' nothing when all six are taken. Turns are not changed in either case.
    ''' </summary>
    Public Sub AddBuff(ByVal buffId As Integer, ByVal value As Integer, Optional ByVal slot As Integer = 6)
        If slot < 6 Then
            Me._buffIds(slot).WriteValue(buffId)
            Me._buffValues(slot).WriteValue(value)
        Else
            Dim freeSlot As Integer = Me.FindFreeBuffSlot()
            If freeSlot < 6 Then
                Me._buffIds(freeSlot).WriteValue(buffId)
                Me._buffValues(freeSlot).WriteValue(value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes turns to Advance on the first slot holding buffId only; later slots with the same id
    ''' are untouched.
    ''' </summary>
    Public Sub SetBuffTurns(ByVal buffId As Integer, ByVal turns As Integer)
        For i As Integer = 0 To 5
            If Me._buffIds(i).ReadValue = buffId Then
                Me._buffTurns(i).Advance(turns)
                Exit For
            ElseIf i = 5 Then
                'エラー
            End If
        Next
    End Sub

    Public Sub SetBuffValue(ByVal buffId As Integer, ByVal amount As Integer)
        For i As Integer = 0 To 5
            If Me._buffIds(i).ReadValue = buffId Then
                Me._buffValues(i).Advance(amount)
                Exit For
            ElseIf i = 5 Then
                'エラー
            End If
        Next
    End Sub

    ''' <summary>
    ''' A slot counts as active when its id is greater than 0; the same test is used by
    ''' SumActiveBuffValues and TryGetBuff.
    ''' </summary>
    Public Function CountActiveBuffs() As Integer
        Dim count As Integer = 0
        For i = 0 To 5
            If Me._buffIds(i).ReadValue > 0 Then
                count += 1
            End If
        Next
        Return count
    End Function

    Public Function SumActiveBuffValues() As Integer
        Dim total As Integer = 0
        For i = 0 To 5
            If Me._buffIds(i).ReadValue > 0 Then
                total += Me._buffValues(i).ReadValue
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' The output arguments are changed only when the slot is active; otherwise they keep whatever
    ''' the caller passed in.
    ''' </summary>
    Public Function TryGetBuff(ByVal slot As Integer, ByRef buffId As Integer, ByRef value As Integer) As Boolean
        If Me._buffIds(slot).ReadValue > 0 Then
            'ひとつ目のアクションが登録してある場合
            TryGetBuff = True
            buffId = Me._buffIds(slot).ReadValue
            value = Me._buffValues(slot).ReadValue
        Else
            TryGetBuff = False
        End If
    End Function

    Public Function TryGetBuff(ByVal slot As Integer, ByRef buffId As Integer, ByRef value As Integer, ByRef turns As Integer) As Boolean
        If Me._buffIds(slot).ReadValue > 0 Then
            '一つ目のアクションが登録してある場合
            TryGetBuff = True
            buffId = Me._buffIds(slot).ReadValue
            value = Me._buffValues(slot).ReadValue
            turns = Me._buffTurns(slot).ReadValue
        Else
            TryGetBuff = False
        End If
    End Function

    Public Sub ClearBuffTurns(ByVal buffId As Integer)
        For i As Integer = 0 To 5
            If Me._buffIds(i).ReadValue = buffId Then
                Me._buffTurns(i).WriteValue(0)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 both when no slot holds buffId and when the matching slot has 0 turns, so callers
    ''' cannot tell the two apart.
    ''' </summary>
    Public Function GetBuffTurns(ByVal buffId As Integer) As Integer
        GetBuffTurns = 0
        For i As Integer = 0 To 5
            If Me._buffIds(i).ReadValue = buffId Then
                GetBuffTurns = Me._buffTurns(i).ReadValue
                Exit For
            End If
        Next


    End Function

    ''' <summary>
    ''' Returns 6 when every slot has a nonzero id, the value AddBuff checks against.
    ''' </summary>
    Public Function FindFreeBuffSlot() As Integer
        Dim slot As Integer = 6
        For i As Integer = 0 To 5
            If Me._buffIds(i).ReadValue = 0 Then
                slot = i
                Exit For
            End If
        Next
        Return slot
    End Function

    Public Sub IncreaseRank()
        Me._rank.Advance(1)
    End Sub

    Public Sub AddFatigue(ByVal amount As Integer)
        Me._fatigue.Advance(amount)
    End Sub

    Public Sub ReduceFatigue(ByVal amount As Integer)
        Me._fatigue.Retreat(amount)
    End Sub

    Public Sub AddHunger(ByVal amount As Integer)
        Me._hunger.Advance(amount)
    End Sub

    Public Sub ReduceHunger(ByVal amount As Integer)
        Me._hunger.Retreat(amount)
    End Sub

    ''' <summary>
    ''' Sets both current and maximum HP, which the two HP percentage fields in GetField divide by.
    ''' </summary>
    Public Sub SetHp(ByVal value As Integer)
        Me._hp.WriteValue(value)
        Me._maxHp = value
    End Sub

    Public Function GetHp() As Integer
        GetHp = Me._hp.ReadValue
    End Function

    Public Sub ReduceHp(ByVal amount As Integer)
        Me._hp.Retreat(amount)
    End Sub

    Public Sub SetMana(ByVal value As Integer)
        Me._mana.WriteValue(value)
    End Sub

    Public Function GetMana() As Integer
        GetMana = Me._mana.ReadValue
    End Function

    Public Sub SetTotalExp(ByVal value As Integer)
        Me._totalExp.WriteValue(value)
    End Sub

    Public Sub ReduceTotalExp(ByVal amount As Integer)
        Me._totalExp.Retreat(amount)
    End Sub

    Public Function GetTotalExp() As Integer
        GetTotalExp = Me._totalExp.ReadValue
    End Function

    Public Function GetStamina() As Integer
        GetStamina = Me._stamina.ReadValue
    End Function

    Public Sub AddStamina(ByVal amount As Integer)
        Me._stamina.Advance(amount)
    End Sub

    Public Sub ReduceStamina(ByVal amount As Integer)
        Me._stamina.Retreat(amount)
    End Sub

    ''' <summary>
    ''' Luck, Bonus and Potential are plain integers, while Charm, Focus and Karma go through
    ''' counters.
    ''' </summary>
    Public Property Luck() As Integer
        Get
            Return Me._luck
        End Get
        Set(ByVal Value As Integer)
            Me._luck = Value
        End Set
    End Property

    Public Property Charm() As Integer
        Get
            Return Me._charm.ReadValue
        End Get
        Set(ByVal Value As Integer)
            Me._charm.WriteValue(Value)
        End Set
    End Property


    Public Property Bonus() As Integer
        Get
            Return Me._bonus
        End Get
        Set(ByVal Value As Integer)
            Me._bonus = Value
        End Set
    End Property

    Public Property Focus() As Integer
        Get
            Return Me._focus.ReadValue
        End Get
        Set(ByVal Value As Integer)
            Me._focus.WriteValue(Value)
        End Set
    End Property

    Public Property Potential() As Integer
        Get
            Return Me._potential
        End Get
        Set(ByVal Value As Integer)
            Me._potential = Value
        End Set
    End Property

    Public Sub SetGrowthRate(ByVal kind As StatKind, ByVal value As Integer)
        Me._growthRates(kind).WriteValue(value)
    End Sub

    Public Function GetGrowthRate(ByVal kind As StatKind) As Integer
        GetGrowthRate = Me._growthRates(kind).ReadValue
    End Function

    Public Sub SetBaseStat(ByVal kind As StatKind, ByVal value As Integer)
        Me._baseStats(kind).WriteValue(value)
    End Sub

    Public Function GetBaseStat(ByVal kind As StatKind) As Integer
        GetBaseStat = Me._baseStats(kind).ReadValue
    End Function

    ''' <summary>
    ''' The written value is capped at the base stat, so Attack set to 70 with base 50 ends at 50.
    ''' Agility is the exception: base and current are both set to the value.
    ''' </summary>
    Public Sub SetCurrentStat(ByVal kind As StatKind, ByVal value As Integer)
        Me._currentStats(kind).WriteValue(value)
        If Me._currentStats(kind).ReadValue > Me._baseStats(kind).ReadValue Then
            Me._currentStats(kind).WriteValue(Me._baseStats(kind).ReadValue)
        End If

        If kind = StatKind.Agility Then
            Me._baseStats(kind).WriteValue(value)
            Me._currentStats(kind).WriteValue(value)
        End If
    End Sub

    ''' <summary>
    ''' For every stat except Agility, the gain is growth rate × (NextRandom(40, 60) + bonus × 10) /
    ''' 100, truncated. HP doubles it, and the minimum is 2. Growth 20, a roll of 50 and bonus 1
    ''' give 12, or 24 for HP.
    ''' </summary>
    Public Function RollBaseStat(ByVal kind As StatKind, ByVal bonus As Double) As Integer
        Dim value As Integer
        If kind = StatKind.Agility Then
            ' Agility always grows by exactly 1 and skips the growth-rate lookup.
            value = 1
        Else
            value = Fix(Me._growthRates(kind).ReadValue)
            value = Fix(value * (Helpers.NextRandom(40, 60) + bonus * 10) / 100)
            If kind = StatKind.Hp Then
                value *= 2
            End If
            If value < 2 Then
                value = 2
            End If

        End If
        ' Only the base grows here; apart from Agility, current stats rise later through
        ' AddStatProgress up to this base.
        Me._baseStats(kind).Advance(value)
        '敏捷の場合は現在値も加算
        If kind = StatKind.Agility Then
            Me._currentStats(kind).Advance(value)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Converts whole multiples of 5 in the accumulator into stat gains. A reading of 12 gives gain
    ''' 2, adds 2 to the current stat (8 for HP), then retreats the accumulator by 10.
    ''' </summary>
    Private Sub AddStatProgress(ByVal kind As StatKind, ByVal points As Integer)
        Dim gain As Integer
        With Me._statProgress(kind)
            .Advance(points)
            gain = Fix(.ReadValue \ 5)
            If gain > 0 Then
                If kind = StatKind.Hp Then
                    Me._currentStats(kind).Advance(gain * 4)
                Else
                    Me._currentStats(kind).Advance(gain)
                End If
                ' The current stat never ends above its base, even when the gain would push it
                ' past.
                If Me._currentStats(kind).ReadValue > Me._baseStats(kind).ReadValue Then
                    Me._currentStats(kind).WriteValue(Me._baseStats(kind).ReadValue)
                End If
                .Retreat(gain * 5)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns True when at least one level was gained. For 80 stored plus 150 added, levels = 230
    ''' \ 100 = 2 and experience is retreated by 200.
    ''' </summary>
    Public Function AddExperience(ByVal amount As Integer, ByVal rate As Double) As Boolean
        AddExperience = False
        Me._experience.Advance(amount)
        If Me._experience.ReadValue >= 100 Then
            AddExperience = True
            Dim levels As Integer = Fix(Me._experience.ReadValue \ 100)
            Me._level.Advance(levels)
            Me._experience.Retreat(levels * 100)
            For n = 1 To levels
                ' Stats 1 to 7 get progress once per level gained, so Agility (8) never grows this
                ' way.
                For stat = 1 To 7
                    ' Points per stat are the growth rate times rate, truncated, plus
                    ' NextRandom(0, 2).
                    Me.AddStatProgress(stat, Fix(Me._growthRates(stat).ReadValue * rate) + Helpers.NextRandom(0, 2))
                Next
            Next
        End If
        Return AddExperience
    End Function


    ''' <summary>
    ''' Creates every counter for this instance; nothing else allocates them, so it must run before
    ''' any counter is read or written.
    ''' </summary>
    Private Sub InitializeCounters()
        For i = 0 To 8
            Me._currentStats(i) = New BoundedCounter(Me._charName)
            Me._currentStats(i).WriteValue(0)
            Me._baseStats(i) = New BoundedCounter(Me._charName)
            Me._baseStats(i).WriteValue(0)
        Next

        For i = 0 To 7
            Me._growthRates(i) = New BoundedCounter(Me._charName)
            Me._growthRates(i).WriteValue(0)
            Me._statProgress(i) = New BoundedCounter(Me._charName)
            Me._statProgress(i).WriteValue(0)
        Next

        For i = 0 To 5
            Me._buffIds(i) = New BoundedCounter(Me._charName)
            Me._buffValues(i) = New BoundedCounter(Me._charName)
            Me._buffTurns(i) = New BoundedCounter(Me._charName)
            Me._buffIds(i).WriteValue(0)
            Me._buffValues(i).WriteValue(0)
            Me._buffTurns(i).WriteValue(0)
        Next

        _totalExp = New BoundedCounter(Me._charName)
        Me._experience = New BoundedCounter(Me._charName)
        Me._experience.WriteValue(0)
        _stamina = New BoundedCounter(Me._charName)
        ' Stamina, level, fatigue and hunger get a Maximum here; counters not written here, such
        ' as total experience or focus, start at whatever BoundedCounter defaults to.
        Me._stamina.Maximum = 100
        Me._stamina.WriteValue(0)
        _focus = New BoundedCounter(Me._charName)

        Me._level = New BoundedCounter(Me._charName)
        _level.Maximum = 99
        ' Level and rank start at 1, while the other written counters start at 0.
        Me._level.WriteValue(1)
        Me._rank = New BoundedCounter(Me._charName)
        Me._rank.WriteValue(1)
        Me._mana = New BoundedCounter(Me._charName)
        Me._hp = New BoundedCounter(Me._charName)
        Me._hp.WriteValue(0)
        Me._charm = New BoundedCounter(Me._charName)
        Me._charm.WriteValue(0)

        _karma = New BoundedCounter(Me._charName)
        _fatigue = New BoundedCounter(Me._charName)
        _hunger = New BoundedCounter(Me._charName)
        Me._fatigue.Maximum = 1000
        Me._hunger.Maximum = 100

        _sleep = New BoundedCounter(Me._charName)
        _sleep.WriteValue(0)

    End Sub

    ''' <summary>
    ''' New-character path: luck, bonus, potential, aptitudes, flags and unlocks keep their zero
    ''' defaults.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal rarity As Integer, ByVal generation As Integer)
        'ニューゲーム時
        Me._charName = name
        Me._rarity = rarity
        Me._generation = generation
        Call InitializeCounters()
    End Sub

    ''' <summary>
    ''' Stamped into every action record that AddAction creates.
    ''' </summary>
    Public ReadOnly Property Generation() As Integer
        Get
            Return Me._generation
        End Get
    End Property

    Public ReadOnly Property Level() As Integer
        Get
            Return Me._level.ReadValue
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me._charName
        End Get
    End Property

    Public ReadOnly Property Rarity() As Integer
        Get
            Return Me._rarity
        End Get
    End Property

    Public Property Karma() As Integer
        Get
            Return Me._karma.ReadValue()
        End Get
        Set(ByVal Value As Integer)
            Me._karma.WriteValue(Value)
        End Set
    End Property

    Public ReadOnly Property Rank() As Integer
        Get
            Return Me._rank.ReadValue()
        End Get
    End Property

    Public ReadOnly Property Sleep() As Integer
        Get
            Return Me._sleep.ReadValue()
        End Get
    End Property

    Public ReadOnly Property Fatigue() As Integer
        Get
            Return Me._fatigue.ReadValue()
        End Get
    End Property

    Public ReadOnly Property Hunger() As Integer
        Get
            Return Me._hunger.ReadValue()
        End Get
    End Property

    Public ReadOnly Property Mana() As Integer
        Get
            Return Me._mana.ReadValue()
        End Get
    End Property
End Class
