' Answers per-player queries and keeps a small set of slot assignments for a roster of
' CharacterStats2 entries held in Me.Attributes. Almost every query scans Attributes for the first
' entry whose Generation equals the given id, reads one value or builds rows from it, and returns
' a default (0, empty text or an empty list) when no entry matches. Row builders turn buff slots
' into SortableRow objects by looking up each skill in SkillDefinitions under the key "ID" &
' skillId. A separate group of methods works on the four-element _slots array, matched by OwnerId,
' and on the Labels collection of id/value rows keyed "ID" & id.
Partial Public Class CreatureRoster


    ''' <summary>
    ''' Returns False as soon as any character has any of aptitudes 1 through 6 equal to value. An
    ''' empty roster returns True.
    ''' </summary>
    Public Function IsFreeOfValue(ByVal value As Integer) As Boolean
        Dim result As Boolean = True
        Dim isFree As Boolean = True
        For Each item As CharacterStats2 In Me.Attributes
            isFree = True
            ' The loop counter is cast to AptitudeKind, so the enum members checked are the ones
            ' with values 1 to 6.
            For aptitude As Integer = 1 To 6
                ' "Not a <> b" is an equality test; the same form is used for every id match in
                ' this class.
                If Not item.GetAptitude(CType(aptitude, CharacterStats2.AptitudeKind)) <> value Then
                    isFree = False
                    Exit For
                End If
            Next
            ' The inner Exit For only leaves the aptitude loop, so this check is what stops the
            ' outer scan once a match is found.
            If Not isFree Then
                result = False
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the Name of the first entry whose Generation equals id, or an empty string when none
    ''' matches.
    ''' </summary>
    Public Function GetPlayerName(ByVal id As Integer) As String
        Dim result As String = ""
        For Each item As CharacterStats2 In Me.Attributes
            If Not item.Generation <> id Then
                result = item.Name
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps a key to a player id by matching Potential and returning that entry's Generation. A
    ''' miss returns 0, so a found id of 0 cannot be told apart from a miss.
    ''' </summary>
    Public Function GetPlayerIdByKey(ByVal key As Integer) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Potential <> key Then
                    result = .Generation
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds one nine-column row per buff slot 0 through 5 that TryGetBuff reports as filled, for
    ''' the first entry whose Generation equals id. Only that one entry is used, because of the Exit
    ''' For after its slots are read.
    ''' </summary>
    Public Function BuildEntryRows(ByVal id As Integer) As ArrayList
        Dim row As SortableRow
        Dim entry As EnergyRecord
        Dim rows As New ArrayList
        Dim level As Integer
        Dim skillId As Integer
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    For i As Integer = 0 To 5
                        ' The empty Then branch skips slots where TryGetBuff returns False. On
                        ' True, skillId and level have been filled through ByRef.
                        If Not .TryGetBuff(i, skillId, level) Then
                        Else
                            ' The lookup key is built from the skill id, e.g. skillId 12 reads
                            ' SkillDefinitions.Item("ID12").
                            entry = Me.SkillDefinitions.Item("ID" & skillId)
                            row = New SortableRow(9)
                            row.SetText(0, entry.Label)
                            row.SetText(1, entry.Value1)
                            row.SetText(2, entry.Value2)
                            ' A Value3 of zero or less shows as a blank cell rather than as the
                            ' number.
                            If Not entry.Value3 <= 0 Then
                                row.SetText(3, entry.Value3)
                            Else
                                row.SetText(3, "")
                            End If
                            ' Column 4 holds the level returned by TryGetBuff, not a value from
                            ' the definition.
                            row.SetText(4, level)
                            row.SetText(5, entry.Value6)
                            row.SetText(6, GetBodyPartName(entry.Value5))
                            row.SetText(7, entry.Value8)
                            row.SetText(8, GetSkillCategoryName(entry.Value9))
                            ' The raw skill id is placed in the last column.
                            row.SetText(9, skillId)
                            rows.Add(row)
                        End If
                    Next
                    Exit For
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Same as the other overload, with the columns shifted right by one and a leading 0 in column
    ''' 0. A Value3 of zero or less shows "100" instead of blank. A non-empty extraKey adds one more
    ''' row after the buff rows.
    ''' </summary>
    Public Function BuildEntryRows(ByVal id As Integer, ByVal extraKey As String) As ArrayList
        Dim row As SortableRow
        Dim entry As EnergyRecord
        Dim rows As New ArrayList
        Dim level As Integer
        Dim skillId As Integer
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    For i As Integer = 0 To 5
                        If Not .TryGetBuff(i, skillId, level) Then
                        Else
                            entry = Me.SkillDefinitions.Item("ID" & skillId)
                            row = New SortableRow(10)
                            ' Column 0 is always set to 0 here.
                            row.SetText(0, 0)
                            row.SetText(1, entry.Label)
                            row.SetText(2, entry.Value1)
                            row.SetText(3, entry.Value2)
                            If Not entry.Value3 <= 0 Then
                                row.SetText(4, entry.Value3)
                            Else
                                ' Unlike the single-argument overload, a non-positive Value3 is
                                ' shown as the text "100".
                                row.SetText(4, "100")
                            End If
                            row.SetText(5, level)
                            row.SetText(6, entry.Value6)
                            row.SetText(7, GetBodyPartName(entry.Value5))
                            row.SetText(8, entry.Value8)
                            row.SetText(9, GetSkillCategoryName(entry.Value9))
                            row.SetText(10, skillId)
                            rows.Add(row)
                        End If
                    Next
                    ' The extra row is added only inside the matched entry's branch, so no extra
                    ' row appears when id matches nothing.
                    If extraKey <> "" Then
                        ' extraKey is appended to "ID" just like a skill id, e.g. "7" gives the
                        ' key "ID7".
                        entry = Me.SkillDefinitions.Item("ID" & extraKey)
                        row = New SortableRow(10)
                        row.SetText(0, 0)
                        row.SetText(1, entry.Label)
                        row.SetText(2, entry.Value1)
                        row.SetText(3, entry.Value2)
                        If Not entry.Value3 <= 0 Then
                            row.SetText(4, entry.Value3)
                        Else
                            row.SetText(4, "100")
                        End If
                        ' The extra row takes its level column from the definition's Value7,
                        ' because there is no buff slot to read a level from.
                        row.SetText(5, entry.Value7)
                        row.SetText(6, entry.Value6)
                        row.SetText(7, GetBodyPartName(entry.Value5))
                        row.SetText(8, entry.Value8)
                        row.SetText(9, GetSkillCategoryName(entry.Value9))
                        ' The id column comes from entry.Id rather than from extraKey itself.
                        row.SetText(10, entry.Id)
                        rows.Add(row)
                    End If
                    Exit For
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Returns CountActiveBuffs of the matching entry, or 0 when no entry matches.
    ''' </summary>
    Public Function GetPlayerCikValue(ByVal id As Integer) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    result = .CountActiveBuffs
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns SumActiveBuffValues of the matching entry, or 0 when no entry matches.
    ''' </summary>
    Public Function GetPlayerCilValue(ByVal id As Integer) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    result = .SumActiveBuffValues
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fills skillId, level and extra for buff slot index through the four-output TryGetBuff
    ''' overload. It returns True whenever the id is found, even if TryGetBuff itself reports an
    ''' empty slot, because TryGetBuff's return value is not used here.
    ''' </summary>
    Public Function TryGetPlayerStat(ByVal id As Integer, ByVal index As Integer, ByRef skillId As Integer, ByRef level As Integer, ByRef extra As Integer) As Boolean
        Dim found As Boolean = False
        For Each item As CharacterStats2 In Me.Attributes
            If Not item.Generation <> id Then
                item.TryGetBuff(index, skillId, level, extra)
                found = True
                Exit For
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' Returns the skill note and level for one buff slot, but only when the entry's GetHp is 0 or
    ''' its flag 4 equals 1. Otherwise it returns a fixed placeholder text. When no entry matches,
    ''' or the slot is empty, the initial text is returned.
    ''' </summary>
    Public Function GetPlayerStatusText(ByVal id As Integer, ByVal index As Integer) As String
        Dim result As String = "未修得"
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    Dim visible As Boolean = False
                    If .GetHp = 0 Then
                        visible = True
                    Else
                        If .GetFlag(4) = 1 Then
                            visible = True
                        Else
                            ' This placeholder replaces the default text only when the buff
                            ' details are hidden; visible stays False, so no lookup follows.
                            result = "不明"
                        End If
                    End If
                    If visible Then
                        Dim skillId As Integer
                        Dim level As Integer
                        ' When TryGetBuff fails on a visible entry, result keeps the initial text.
                        If .TryGetBuff(index, skillId, level) Then
                            ' Example: skill note "X" with level 3 gives "X 3".
                            result = GetSkillNote(skillId) & " " & level
                        End If
                    End If
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Unlike the five-argument overload, this returns TryGetBuff's own result, so an empty slot on
    ''' a found entry gives False.
    ''' </summary>
    Public Function TryGetPlayerStat(ByVal id As Integer, ByVal index As Integer, ByRef skillId As Integer, ByRef level As Integer) As Boolean
        Dim found As Boolean = False
        For Each item As CharacterStats2 In Me.Attributes
            If Not item.Generation <> id Then
                found = item.TryGetBuff(index, skillId, level)
                Exit For
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' Returns GetBuffTurns for the slot index of the matching entry, or 0 when no entry matches.
    ''' </summary>
    Public Function GetPlayerStatValue(ByVal id As Integer, ByVal index As Integer) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            If Not item.Generation <> id Then
                result = item.GetBuffTurns(index)
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns CountActions of the matching entry, or 0 when no entry matches.
    ''' </summary>
    Public Function GetPlayerMetricA(ByVal id As Integer) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            If Not item.Generation <> id Then
                result = item.CountActions
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns CountUnfinishedActions of the matching entry, or 0 when no entry matches.
    ''' </summary>
    Public Function GetPlayerMetricB(ByVal id As Integer) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            If Not item.Generation <> id Then
                result = item.CountUnfinishedActions
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns CountConsecutiveActions of the matching entry, or 0 when no entry matches.
    ''' </summary>
    Public Function GetPlayerMetricC(ByVal id As Integer) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            If Not item.Generation <> id Then
                result = item.CountConsecutiveActions
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns CountFinishedActions of the matching entry, or 0 when no entry matches.
    ''' </summary>
    Public Function GetPlayerMetricD(ByVal id As Integer) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            If Not item.Generation <> id Then
                result = item.CountFinishedActions
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Passes kind and the shared Globals.Trophies.TurnIndex to CountMatchingActions, so the result
    ''' depends on that global turn position at the time of the call.
    ''' </summary>
    Public Function GetPlayerMetricWithConfig(ByVal id As Integer, ByVal kind As Integer) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            If Not item.Generation <> id Then
                result = item.CountMatchingActions(kind, Globals.Trophies.TurnIndex)
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Buckets GetGrowthRate into grades 0 to 5 and returns either a letter or a longer sentence
    ''' for that grade. If no entry matches, grade keeps its default of 0, so the lowest grade's
    ''' text is returned instead of an empty string.
    ''' </summary>
    Private Function GetStatGradeText(ByVal id As Integer, ByVal kind As CharacterStats2.StatKind, Optional ByVal shortForm As Boolean = True) As String
        Dim grade As Integer
        Dim result As String = ""
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    ' Bounds are inclusive and checked in order. For example, a rate of 8 fails
                    ' "<= 7" and matches "<= 11", giving grade 2 (letter "C"). Rates of 19 or more
                    ' give grade 5, and negative rates fall into grade 0.
                    Select Case .GetGrowthRate(kind)
                        Case Is <= 3
                            grade = 0
                        Case Is <= 7
                            grade = 1
                        Case Is <= 11
                            grade = 2
                        Case Is <= 15
                            grade = 3
                        Case Is <= 18
                            grade = 4
                        Case Else
                            grade = 5
                    End Select
                    Exit For
                End If
            End With
        Next
        If shortForm Then
            Select Case grade
                Case 0
                    result = "E"
                Case 1
                    result = "D"
                Case 2
                    result = "C"
                Case 3
                    result = "B"
                Case 4
                    result = "A"
                Case 5
                    result = "S"
            End Select
        Else
            Select Case grade
                Case 0
                    result = "あまり期待できません"
                Case 1
                    result = "少し期待できます"
                Case 2
                    result = "それなりに期待できます"
                Case 3
                    result = "かなり可能性を感じます"
                Case 4
                    result = "群を抜く素質の持ち主です"
                Case 5
                    result = "圧倒的な風格を持っています"
            End Select
        End If
        Return result
    End Function

    ''' <summary>
    ''' Buckets GetBaseStat into grades 0 to 4 and returns a symbol or a sentence for that grade. Hp
    ''' uses wider bounds than the other kinds. Unlike GetStatGradeText, the text is chosen inside
    ''' the match branch, so a miss returns an empty string.
    ''' </summary>
    Private Function GetStatGradeSymbol(ByVal id As Integer, ByVal kind As CharacterStats2.StatKind, Optional ByVal shortForm As Boolean = True) As String
        Dim grade As Integer
        Dim result As String = ""
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    Select Case kind
                        Case CharacterStats2.StatKind.Hp
                            Dim value As Integer
                            value = .GetBaseStat(kind)
                            ' Hp bounds are 200, 400, 700 and 1000, all inclusive. For example, a
                            ' base Hp of 450 gives grade 2.
                            If value <= 200 Then
                                grade = 0
                            ElseIf value <= 400 Then
                                grade = 1
                            ElseIf value <= 700 Then
                                grade = 2
                            ElseIf value <= 1000 Then
                                grade = 3
                            Else
                                grade = 4
                            End If
                        Case Else
                            Dim value As Integer
                            value = .GetBaseStat(kind)
                            ' The other stats use bounds of 75, 150, 225 and 300. For example, a
                            ' base value of 151 gives grade 1.
                            If value <= 75 Then
                                grade = 0
                            ElseIf value <= 150 Then
                                grade = 1
                            ElseIf value <= 225 Then
                                grade = 2
                            ElseIf value <= 300 Then
                                grade = 3
                            Else
                                grade = 4
                            End If
                    End Select
                    If shortForm Then
                        Select Case grade
                            Case 0
                                result = "×"
                            Case 1
                                result = "△"
                            Case 2
                                result = "○"
                            Case 3
                                result = "◎"
                            Case 4
                                result = "☆"
                        End Select
                    Else
                        Select Case grade
                            Case 0
                                result = "非常に低いです"
                            Case 1
                                result = "低いです"
                            Case 2
                                result = "普通です"
                            Case 3
                                result = "高いです"
                            Case 4
                                result = "非常に高いです"
                        End Select
                    End If
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps a 1-based index to a StatKind (1 is Hp through 8 is Agility) and returns an empty
    ''' string for any other index. The shown text is built from the current value and, except for
    ''' Agility, from a grade part in parentheses. Entries whose GetHp is not 0 show a value only
    ''' when the matching GetMemberStage group equals 1.
    ''' </summary>
    Public Function GetStatDisplay(ByVal id As Integer, ByVal index As Integer) As String
        Dim result As String = ""
        Dim kind As CharacterStats2.StatKind
        Select Case index
            Case 1
                kind = CharacterStats2.StatKind.Hp
            Case 2
                kind = CharacterStats2.StatKind.Attack
            Case 3
                kind = CharacterStats2.StatKind.Defense
            Case 4
                kind = CharacterStats2.StatKind.Accuracy
            Case 5
                kind = CharacterStats2.StatKind.Evasion
            Case 6
                kind = CharacterStats2.StatKind.MagicAttack
            Case 7
                kind = CharacterStats2.StatKind.MagicDefense
            Case 8
                kind = CharacterStats2.StatKind.Agility
            Case Else
                Return result
        End Select
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    ' When GetHp is 0, every stat is shown without checking member stage.
                    If .GetHp = 0 Then
                        If Not kind = CharacterStats2.StatKind.Agility Then
                            ' With perk 32 active and a positive GetPetAge, the raw base value
                            ' replaces the grade symbol. For example, current 120 with base 100
                            ' and letter C gives "120(100/C)".
                            If Globals.Trophies.IsPerkActive(32) AndAlso Me.GetPetAge(id) > 0 Then
                                result = .GetCurrentStat(kind) & "(" & .GetBaseStat(kind) & "/" & GetStatGradeText(id, kind) & ")"
                            Else
                                result = .GetCurrentStat(kind) & "(" & GetStatGradeSymbol(id, kind) & "/" & GetStatGradeText(id, kind) & ")"
                            End If
                        Else
                            ' Agility is always shown as the bare current value, with no grade
                            ' part.
                            result = .GetCurrentStat(kind)
                        End If
                        ' Leaves the loop here so the stage-gated branch below runs only for
                        ' entries whose GetHp is not 0.
                        Exit For
                    End If
                    ' Stats share stage groups: 0 for Hp, 1 for Attack and Defense, 2 for Accuracy
                    ' and Evasion, 3 for MagicAttack and MagicDefense. A group stage other than 1
                    ' gives the fixed placeholder text.
                    Select Case kind
                        Case CharacterStats2.StatKind.Hp
                            If Not Me.GetMemberStage(id, 0) = 1 Then
                                result = "不明"
                            Else
                                result = .GetCurrentStat(kind) & "(" & GetStatGradeSymbol(id, kind) & "/" & GetStatGradeText(id, kind) & ")"
                            End If
                        Case CharacterStats2.StatKind.Attack, CharacterStats2.StatKind.Defense
                            If Not Me.GetMemberStage(id, 1) = 1 Then
                                result = "不明"
                            Else
                                result = .GetCurrentStat(kind) & "(" & GetStatGradeSymbol(id, kind) & "/" & GetStatGradeText(id, kind) & ")"
                            End If
                        Case CharacterStats2.StatKind.Accuracy, CharacterStats2.StatKind.Evasion
                            If Not Me.GetMemberStage(id, 2) = 1 Then
                                result = "不明"
                            Else
                                result = .GetCurrentStat(kind) & "(" & GetStatGradeSymbol(id, kind) & "/" & GetStatGradeText(id, kind) & ")"
                            End If
                        Case CharacterStats2.StatKind.MagicAttack, CharacterStats2.StatKind.MagicDefense
                            If Not Me.GetMemberStage(id, 3) = 1 Then
                                result = "不明"
                            Else
                                result = .GetCurrentStat(kind) & "(" & GetStatGradeSymbol(id, kind) & "/" & GetStatGradeText(id, kind) & ")"
                            End If
                        Case CharacterStats2.StatKind.Agility
                            result = .GetCurrentStat(kind)
                    End Select
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns GetCurrentStat for kind on the matching entry, or 0 when no entry matches.
    ''' </summary>
    Public Function GetPlayerStatByKind(ByVal id As Integer, ByVal kind As CharacterStats2.StatKind) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    result = .GetCurrentStat(kind)
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns GetBaseStat for kind, the value the grade symbols are computed from, or 0 when no
    ''' entry matches.
    ''' </summary>
    Public Function GetPlayerStatRaw(ByVal id As Integer, ByVal kind As CharacterStats2.StatKind) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    result = .GetBaseStat(kind)
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns GetField for the given StatusField on the matching entry, or 0 when no entry
    ''' matches.
    ''' </summary>
    Public Function GetPlayerCategoryValue(ByVal id As Integer, ByVal field As CharacterStats2.StatusField) As Integer
        Dim result As Integer = 0
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    result = .GetField(field)
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a four-column row for each GridRecord returned by the matching entry's GetActions.
    ''' The columns are a date formatted from Value3, a tournament name and value taken from Value2,
    ''' and a round text from Value4.
    ''' </summary>
    Public Function GetPlayerResults(ByVal id As Integer) As ArrayList
        Dim rows As New ArrayList
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    Dim actions As ArrayList
                    actions = .GetActions
                    For Each record As GridRecord In actions
                        With record
                            Dim row As SortableRow
                            row = New SortableRow(3)
                            row.SetText(0, Globals.Trophies.FormatDate(.Value3))
                            row.SetText(1, Globals.Trophies.GetTournamentName(.Value2))
                            ' The value read from the tournament's Value1 progress slot is shown
                            ' minus one, e.g. a stored 5 is shown as 4.
                            row.SetText(2, Globals.Trophies.GetTournamentValue(.Value2, ProgressRecord.ProgressSlot.Value1) - 1)
                            ' A Value4 of 0 leaves the round column blank; any other number is
                            ' followed by a fixed suffix text.
                            If .Value4 = 0 Then
                                row.SetText(3, "")
                            Else
                                row.SetText(3, .Value4 & "回戦敗退")
                            End If
                            rows.Add(row)
                        End With
                    Next
                    Exit For
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Counts every entry in Attributes, whatever its Generation.
    ''' </summary>
    Public Function GetPlayerCount() As Integer
        Return Me.Attributes.Count
    End Function

    Public Function GetSlotCount() As Integer
        Return SlotCount
    End Function

    ''' <summary>
    ''' Returns the smallest value from 0 to 3 that no entry uses in its Potential field. The search
    ''' stops after 3, so if 0 through 3 are all taken, the result is 0 just as when 0 is free.
    ''' </summary>
    Public Function FindFirstUnusedValue() As Integer
        Dim result As Integer = 0
        Dim used As Boolean
        Dim candidate As Integer = 0
        Do
            used = False
            For Each item As CharacterStats2 In Me.Attributes
                If Not item.GetField(CharacterStats2.StatusField.Potential) <> candidate Then
                    used = True
                    Exit For
                End If
            Next
            If Not used Then
                result = candidate
                Exit Do
            End If
            candidate += 1
            ' Example: entries using 0 and 1 make the loop test 0, then 1, then return 2.
            If candidate > 3 Then
                Exit Do
            End If
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Returns GetStat for kind from the first of the four slots whose OwnerId equals ownerId, or 0
    ''' when none does.
    ''' </summary>
    Public Function GetSlotValue(ByVal ownerId As Integer, ByVal kind As CharacterStats.StatKind) As Integer
        Dim result As Integer = 0
        For i As Integer = 0 To 3
            If Not Me._slots(i).OwnerId <> ownerId Then
                result = Me._slots(i).GetStat(kind)
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the Phase of the owner's slot, or Stage0 when no slot has that owner.
    ''' </summary>
    Public Function GetSlotStatus(ByVal ownerId As Integer) As CharacterStats.Phase2
        Dim result As CharacterStats.Phase2 = CharacterStats.Phase2.Stage0
        For i As Integer = 0 To 3
            If Not Me._slots(i).OwnerId <> ownerId Then
                result = Me._slots(i).Phase
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes a new phase and its values into the first slot owned by ownerId and does nothing when
    ''' no slot matches. Wins receives a fresh Helpers.NextRandom(1, 100) value on each call, and
    ''' Losses is set to the same value as defense.
    ''' </summary>
    Public Sub SetSlotAssignment(ByVal ownerId As Integer, ByVal phase As CharacterStats.Phase2, ByVal attack As Integer, ByVal defense As Integer, Optional ByVal speed As Integer = 0, Optional ByVal stamina As Integer = 0)
        For i As Integer = 0 To 3
            If Not Me._slots(i).OwnerId <> ownerId Then
                Me._slots(i).Phase = phase
                Me._slots(i).Attack = attack
                Me._slots(i).Defense = defense
                Me._slots(i).Speed = speed
                Me._slots(i).Stamina = stamina
                Me._slots(i).Wins = Helpers.NextRandom(1, 100)
                Me._slots(i).Losses = defense
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects every slot, out of the four, whose Phase equals phase, in slot order.
    ''' </summary>
    Public Function GetAssignmentsByStatus(ByVal phase As CharacterStats.Phase2) As ArrayList
        Dim result As New ArrayList
        For i As Integer = 0 To 3
            With Me._slots(i)
                If Not .Phase <> phase Then
                    ' The object created here is replaced on the next line by the slot itself, so
                    ' the list holds the _slots elements.
                    Dim slot As New CharacterStats("ID" & i)
                    slot = Me._slots(i)
                    result.Add(slot)
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds display text for the slot at index, which must be 0 to 3 for the array access. For
    ''' several phases Attack holds an id that is resolved to a name and Defense holds a number
    ''' shown in parentheses. Unlisted phases give an empty string.
    ''' </summary>
    Public Function DescribeSlot(ByVal index As Integer) As String
        With Me._slots(index)
            Select Case .Phase
                Case CharacterStats.Phase2.Stage0
                    Return "自由"
                Case CharacterStats.Phase2.Stage2
                    Return Globals.Monsters.GetResearchName(.Attack) & "(" & .Defense & ")"
                Case CharacterStats.Phase2.Stage1
                    Return Globals.Trophies.GetItemName(.Attack) & "(" & .Defense & ")"
                Case CharacterStats.Phase2.Stage3
                    Return Globals.Trophies.GetTournamentName(.Attack)
                Case CharacterStats.Phase2.Stage4
                    Dim text As String
                    text = "訓練中"
                    ' A Defense of 99 shows the text alone; any other value is appended, e.g. 3
                    ' adds "(3)".
                    If Not .Defense <> 99 Then
                    Else
                        text = text & "(" & .Defense & ")"
                    End If
                    Return text
                Case CharacterStats.Phase2.Stage5
                    Return "育児期間"
                Case CharacterStats.Phase2.Stage6
                    Return "特訓中(" & .Defense & ")"
                Case CharacterStats.Phase2.Stage7
                    Return "道場(" & .Defense & ")"
                Case CharacterStats.Phase2.Stage8
                    Return "遭難"
                Case CharacterStats.Phase2.Stage9
                    Return "怪我(" & .Defense & "週)"
                Case Else
                    Return ""
            End Select
        End With
    End Function

    ''' <summary>
    ''' Adds a one-column row holding id and value under the key "ID" &amp; id. RemoveRow later uses
    ''' that same key to delete it.
    ''' </summary>
    Public Sub AddRow(ByVal id As Integer, ByVal value As Integer)
        Dim row As New SortableRow(1)
        With row
            .SetText(0, id)
            .SetText(1, value)
        End With
        Me.Labels.Add(row, "ID" & id, , )
    End Sub

    ''' <summary>
    ''' Looks at the first row whose column 0 equals id and returns True only when its column 1 is
    ''' greater than 0. A missing row returns False.
    ''' </summary>
    Public Function HasActiveRow(ByVal id As Integer) As Boolean
        Dim result As Boolean = False
        For Each row As SortableRow In Me.Labels
            With row
                If Not .GetText(0) <> id Then
                    If Not .GetText(1) <= 0 Then
                        result = True
                    End If
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Removes by key rather than by the enumerated row, and exits right after so enumeration does
    ''' not continue over the changed collection.
    ''' </summary>
    Public Sub RemoveRow(ByVal id As Integer)
        For Each row As SortableRow In Me.Labels
            If Not row.GetText(0) <> id Then
                Me.Labels.Remove("ID" & id)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives the slot at index a new owner and clears its phase, Attack and Defense. Speed,
    ''' Stamina, Wins and Losses keep their old values.
    ''' </summary>
    Public Sub ResetSlotToId(ByVal index As Integer, ByVal ownerId As Integer)
        With Me._slots(index)
            .OwnerId = ownerId
            .Phase = CharacterStats.Phase2.Stage0
            .Attack = 0
            .Defense = 0
        End With
    End Sub

    ''' <summary>
    ''' Frees the owner's slot by setting OwnerId to 0, leaving its phase and values untouched.
    ''' </summary>
    Private Sub ClearSlotId(ByVal ownerId As Integer)
        For i As Integer = 0 To 3
            With Me._slots(i)
                If Not .OwnerId <> ownerId Then
                    .OwnerId = 0
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Clears Phase, Attack, Defense and Speed for the owner's slot but keeps the owner. Stamina,
    ''' Wins and Losses are left as they are.
    ''' </summary>
    Public Sub ResetSlotStatus(ByVal ownerId As Integer)
        For i As Integer = 0 To 3
            With Me._slots(i)
                If Not .OwnerId <> ownerId Then
                    .Phase = CharacterStats.Phase2.Stage0
                    .Attack = 0
                    .Defense = 0
                    .Speed = 0
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns seven values: 0, then Hp, Attack, Accuracy, Defense and Evasion, with the sum of
    ''' MagicAttack and MagicDefense last. When no entry matches, all seven stay 0.
    ''' </summary>
    Public Function GetPlayerStatsVector(ByVal id As Integer) As Integer()
        Dim result As Integer() = New Integer(6) {}
        For Each item As CharacterStats2 In Me.Attributes
            With item
                If Not .Generation <> id Then
                    result(0) = 0
                    result(1) = .GetCurrentStat(CharacterStats2.StatKind.Hp)
                    result(2) = .GetCurrentStat(CharacterStats2.StatKind.Attack)
                    ' Accuracy is placed before Defense here, which differs from the StatKind
                    ' order used in GetStatDisplay.
                    result(3) = .GetCurrentStat(CharacterStats2.StatKind.Accuracy)
                    result(4) = .GetCurrentStat(CharacterStats2.StatKind.Defense)
                    result(5) = .GetCurrentStat(CharacterStats2.StatKind.Evasion)
                    ' Example: MagicAttack 40 and MagicDefense 35 put 75 in the last element.
                    result(6) = .GetCurrentStat(CharacterStats2.StatKind.MagicAttack) + .GetCurrentStat(CharacterStats2.StatKind.MagicDefense)
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

End Class
