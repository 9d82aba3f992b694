' Builds creature companions for a roster and answers queries about them. Catalog entries in Flags
' are looked up under the key "ID" plus a number. Each entry holds a creature's stats and its
' completion state. Most queries scan the entries, filtering by IsComplete, by Strength2 and by
' Rank2, which is grouped four ranks to a slot. CreateCompanion is the main path: it takes a free
' Generation number, rolls kind and HP, rolls individual, effort and current values for seven
' stats, picks buffs, and then registers the companion in Attributes and with a facility. ClearAll
' wipes the shared collections, and ResetAndCreate then builds a fresh companion.
Option Explicit On

Partial Public Class CreatureRoster
    'ブック


    Public Sub ResetCreature(ByVal id As Integer)
        ' Looks up the entry keyed "ID" plus id and calls Advance on it. Any failure, such as a
        ' missing key or an entry of another type, is swallowed and the call simply returns.
        Try
            '念のため
            Dim book As CharacterStats3 = DirectCast(Flags.Item("ID" + id.ToString), CharacterStats3)
            book.Advance()
        Catch ex As Exception
            Return
        End Try
    End Sub


    ''' <summary>
    ''' Adds up Progress over every entry in Flags; an empty collection gives 0.
    ''' </summary>
    Public Function SumEssence() As Integer
        'ブックの所持数を返す
        Dim total As Integer = 0
        Dim book As CharacterStats3
        For Each book In Flags
            total += book.Progress
        Next
        Return total
    End Function

    ''' <summary>
    ''' The unlock record is keyed by the creature's Spirit stat, not by the creature id. Aptitude1
    ''' and Aptitude4 are always True, while Aptitude2, 3, 5 and 6 read Flag2, Flag3, Flag4 and
    ''' Flag1 respectively. Any other aptitude value keeps the default False.
    ''' </summary>
    Public Function CheckCompatibility(ByVal id As Integer, ByVal kind As CharacterStats2.AptitudeKind) As Boolean
        'レスト狙いとかのフラグをみて出力する
        'TRUE＝ＯＫ、FALSE＝ダメ
        Dim result As Boolean = False

        Dim flagSet As FlagRecord = DirectCast(Unlocks.Item("ID" + GetCreatureStat(id, CharacterStats3.StatKind.Spirit).ToString), FlagRecord)

        Select Case kind
            Case CharacterStats2.AptitudeKind.Aptitude1
                result = True
            Case CharacterStats2.AptitudeKind.Aptitude5
                result = flagSet.Flag4
            Case CharacterStats2.AptitudeKind.Aptitude6
                result = flagSet.Flag1
            Case CharacterStats2.AptitudeKind.Aptitude2
                result = flagSet.Flag2
            Case CharacterStats2.AptitudeKind.Aptitude4
                result = True
            Case CharacterStats2.AptitudeKind.Aptitude3
                result = flagSet.Flag3
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Returns Title2 of the entry for id. Unlike ResetCreature there is no guard here, so a
    ''' missing or mistyped entry raises out of this call.
    ''' </summary>
    Public Function GetCreatureName(ByVal id As Integer) As String
        'ブック名称を返す
        Dim book As CharacterStats3
        book = DirectCast(Flags.Item("ID" + id.ToString), CharacterStats3)
        Return book.Title2
    End Function

    ''' <summary>
    ''' Shared lookup used by CheckCompatibility, DescribeCompatibility, FindMoveAtLevel and
    ''' CreateCompanion. It delegates to GetStatValue on the matching entry and has no guard for a
    ''' missing id.
    ''' </summary>
    Public Function GetCreatureStat(ByVal id As Integer, ByVal kind As CharacterStats3.StatKind) As Integer
        'パラメータ番号を返す
        Dim book As CharacterStats3 = DirectCast(Flags.Item("ID" + id.ToString), CharacterStats3)
        Return book.GetStatValue(kind)
    End Function


    ''' <summary>
    ''' Starts from a fixed header plus CRLF. It adds one line for each ActionEntries record whose
    ''' Value1 equals id and that is complete, formatted as "Lv", Value3, a space, and the note
    ''' GetSkillNote returns for Value4. With no matches only the header comes back.
    ''' </summary>
    Public Function BuildLearnableMoves(ByVal id As Integer) As String
        'スキル習得一覧の出力
        Dim str As String = "覚える技" + vbCr + vbLf
        Dim entry As CounterRecord
        For Each entry In ActionEntries
            Dim current As CounterRecord = entry
            If (current.Value1 = id AndAlso current.IsComplete) Then
                str = Helpers.AppendLine(str, "Lv" + current.Value3.ToString + " " + GetSkillNote(current.Value4))
            End If
            current = Nothing
        Next
        Return str
    End Function

    ''' <summary>
    ''' Calls Begin on the entry for id; CreateCompanion performs the same step on its chosen entry
    ''' before rolling stats.
    ''' </summary>
    Public Sub RefreshCreature(ByVal id As Integer)
        Dim book As CharacterStats3
        book = DirectCast(Flags.Item("ID" + id.ToString), CharacterStats3)
        book.Begin()
    End Sub
    ''' <summary>
    ''' Uses the same Spirit-keyed unlock record as CheckCompatibility. It appends one line through
    ''' Helpers.AppendLine for each set flag, checked in the order Flag1, Flag7, Flag2, Flag3,
    ''' Flag4, Flag5, Flag6. An exception in the lookup leaves the string at its header.
    ''' </summary>
    Public Function DescribeCompatibility(ByVal id As Integer) As String
        'レスト用技一覧の出力
        Dim str As String = "覚えられる対象技" + vbCr + vbLf + vbCr + vbLf + "魔法"
        Try
            Dim flagSet As FlagRecord = DirectCast(Unlocks.Item("ID" + GetCreatureStat(id, CharacterStats3.StatKind.Spirit).ToString), FlagRecord)
            Dim current As FlagRecord = flagSet
            If (current.Flag1) Then
                str = Helpers.AppendLine(str, "")
            End If
            If (current.Flag7) Then
                str = Helpers.AppendLine(str, "")
            End If
            If (current.Flag2) Then
                str = Helpers.AppendLine(str, "")
            End If
            If (current.Flag3) Then
                str = Helpers.AppendLine(str, "")
            End If
            If (current.Flag4) Then
                str = Helpers.AppendLine(str, "")
            End If
            If (current.Flag5) Then
                str = Helpers.AppendLine(str, "")
            End If
            If (current.Flag6) Then
                str = Helpers.AppendLine(str, "")
            End If
            current = Nothing

        Catch ex As Exception

        End Try

        Return str
    End Function


    ''' <summary>
    ''' Returns an empty string when the entry for id cannot be fetched. Part 1 gives the first four
    ''' labelled values, and any other part gives the second four, each prefixed with a space. Lines
    ''' are joined by CRLF, with none after the last.
    ''' </summary>
    Public Function DescribeStats(ByVal id As Integer, ByVal part As Integer) As String
        'パラメータ一覧の出力
        Dim book As CharacterStats3
        Dim str As String = ""

        Try
            book = DirectCast(Flags.Item("ID" + id.ToString), CharacterStats3)
        Catch ex As Exception
            Return str
        End Try

        If (part = 1) Then
            '基本５値
            str += "体力 " + book.Technique2.ToString + vbCr + vbLf
            str += "攻撃 " + book.Power2.ToString + vbCr + vbLf
            str += "命中 " + book.Guard2.ToString + vbCr + vbLf
            str += "魔攻 " + book.Charm2.ToString
        Else
            '残りの５値
            str += " 敏捷 " + book.Fortune2.ToString + vbCr + vbLf
            str += " 防御 " + book.Evasion2.ToString + vbCr + vbLf
            str += " 回避 " + book.Wisdom2.ToString + vbCr + vbLf
            str += " 魔防 " + book.Luck2.ToString
        End If

        Return str
    End Function

    ''' <summary>
    ''' Builds one SortableRow per complete entry, in collection order. Column 1 gets the raw
    ''' Strength2 value through the indexer, while the other columns go through SetText as strings.
    ''' Column 10 is Progress and column 11 is Grade2.
    ''' </summary>
    Public Function BuildActiveReport() As ArrayList
        '初期制作者用のブック確認
        Dim ar As New ArrayList
        Dim row As SortableRow

        Dim book As CharacterStats3
        For Each book In Flags
            With book
                If (.IsComplete) Then
                    row = New SortableRow(11)
                    row.SetText(0, .Title2)
                    row(1) = .Strength2
                    row.SetText(2, .Technique2.ToString)
                    row.SetText(3, .Power2.ToString)
                    row.SetText(4, .Evasion2.ToString)
                    row.SetText(5, .Guard2.ToString)
                    row.SetText(6, .Wisdom2.ToString)
                    row.SetText(7, .Charm2.ToString)
                    row.SetText(8, .Luck2.ToString)
                    row.SetText(9, .Fortune2.ToString)
                    row.SetText(10, .Progress.ToString)
                    row.SetText(11, .Grade2.ToString)
                    ar.Add(row)
                    row = Nothing
                End If
            End With
        Next
        Return ar
    End Function


    Public Function GetLevelUpMoves(ByVal id As Integer, ByVal level As Integer) As ArrayList
        'Lvがlevel（単位PTにつき）まで「覚えられるブック」一覧、返す
        Dim row As SortableRow
        ' lmt turns a level into a rank ceiling at four ranks per level, so level 3 admits Rank2
        ' values 1 through 12.
        Dim lmt As Integer = level * 4
        Dim ar As New ArrayList


        Dim book As CharacterStats3
        For Each book In Flags
            With book
                ' Only complete entries whose Strength2 equals id and whose Rank2 fits under the
                ' ceiling pass. Column 0 of each row is the fixed text "0" and column 9 carries
                ' Grade2.
                If (.Strength2 = id AndAlso .IsComplete AndAlso .Rank2 <= lmt) Then
                    row = New SortableRow(9)
                    row.SetText(0, 0.ToString)
                    row.SetText(1, .Title2)
                    row.SetText(2, .Technique2.ToString)
                    row.SetText(3, .Power2.ToString)
                    row.SetText(4, .Evasion2.ToString)
                    row.SetText(5, .Guard2.ToString)
                    row.SetText(6, .Wisdom2.ToString)
                    row.SetText(7, .Charm2.ToString)
                    row.SetText(8, .Luck2.ToString)
                    row.SetText(9, .Grade2.ToString)

                    ar.Add(row)
                    row = Nothing
                End If
            End With
        Next
        Return ar
    End Function

    Public Function FindMoveAtLevel(ByVal id As Integer, ByVal skillValue As Integer) As Integer
        '指定パーティーの次のモンスターが覚えるS技の内、最も初期に取得するもの＝ID
        'id=パーティー、skillValue=パーティーの技値
        Dim family As Integer
        ' family is the creature's Strength stat, matched against each entry's Strength2. Ranks
        ' are tried from 1 up to 20, and at each rank the first incomplete entry of that family
        ' wins, but only while rank is at most skillValue * 4. Example: skillValue 2 limits the
        ' search to ranks 1 to 8, so an entry at rank 9 is never returned. The result is Grade2 of
        ' the winner, or 0 when nothing qualifies.
        family = GetCreatureStat(id, CharacterStats3.StatKind.Strength)
        Dim found As Boolean = False
        Dim moveId As Integer = 0
        Dim rank As Integer = 1

        Do
            found = False
            Dim book As CharacterStats3
            For Each book In Flags
                With book
                    If (.Strength2 = family AndAlso .Rank2 = rank AndAlso rank <= skillValue * 4 AndAlso (.IsComplete = False)) Then
                        found = True
                        moveId = .Grade2
                        Exit For
                    End If
                End With
            Next
            If (found) Then Exit Do
            rank += 1
        Loop Until rank > 5 * 4

        Return moveId
    End Function


    Public Function HasSlotOccupant(ByVal slot As Integer) As Boolean
        'モンスターID＝slotに一つでも習得してないスキルがあればTRUE
        Dim found As Boolean = False
        Dim book As CharacterStats3
        For Each book In Flags
            Dim current As CharacterStats3 = book
            With book
                ' Maps Rank2 to a slot with (Rank2 - 1) \ 4 + 1, so ranks 1 to 4 fall in slot 1,
                ' and rank 6 gives 5 \ 4 + 1 = 2. The loop stops at the first incomplete entry in
                ' the requested slot.
                If (.IsComplete = False AndAlso ((.Rank2 - 1) \ 4 + 1) = slot) Then
                    found = True
                    Exit For
                End If
            End With
            current = Nothing
        Next
        Return found
    End Function

    Public Function CountActive() As Integer
        Dim count As Integer = 0
        Dim book As CharacterStats3
        For Each book In Flags
            With book
                ' Counts only entries whose IsComplete is True.
                If (.IsComplete) Then
                    count += 1
                End If
            End With
        Next
        Return count
    End Function

    Public Function GetLowestMoveInSlot(ByVal slot As Integer) As Integer
        'モンスターID＝slotの未習得の技IDを返す
        Dim count As Integer

        '習得してないスキル数をカウント
        Dim book As CharacterStats3
        ' Uses the same rank-to-slot grouping as HasSlotOccupant. This first pass sizes the array,
        ' and the second pass must apply the identical condition or j would run past the end.
        For Each book In Flags
            Dim current As CharacterStats3 = book
            With book
                If (.IsComplete = False AndAlso ((.Rank2 - 1) \ 4 + 1) = slot) Then
                    count += 1
                End If
            End With
            current = Nothing
        Next

        Dim ids() As Integer
        ' With no match count is 0, so this creates an empty array and shuffled(0) below throws.
        ' Callers are expected to confirm a match with HasSlotOccupant first.
        ReDim ids(count - 1)
        Dim j As Integer = 0

        For Each book In Flags
            Dim current As CharacterStats3 = book
            With current
                If (.IsComplete = False AndAlso ((.Rank2 - 1) \ 4 + 1) = slot) Then
                    ids(j) = .Grade2
                    j += 1
                End If
            End With
            current = Nothing
        Next

        ' A fresh Guid per element gives a random permutation, so element 0 is a random pick among
        ' the slot's incomplete entries rather than the lowest one.
        Dim shuffled() As Integer = ids.OrderBy(AddressOf CreateNonce).ToArray()


        Return shuffled(0)
    End Function

    ''' <summary>
    ''' The parameter is ignored; only the new Guid matters as a sort key.
    ''' </summary>
    Private Function CreateNonce(ByVal id As Integer) As Guid
        '並べ替え用の使い捨てキーを返す（呼ぶたびに別の値なのでOrderByがシャッフルになる）
        Return Guid.NewGuid()
    End Function


    ''' <summary>
    ''' Returns the smallest number from 1 to 4 that no companion in Attributes uses as its
    ''' Generation, or 0 when all four are taken. Example: with Generations 1 and 3 in use, it
    ''' returns 2.
    ''' </summary>
    Public Function FindFreeCompanionId() As Integer
        '新規レストパーティー番号を作る（現在存在する番号＋１）
        '１～４を返す
        Dim used As Boolean
        Dim result As Integer = 0
        Dim candidate As Integer = 1

        Do
            used = False
            For Each companion As CharacterStats2 In Attributes
                If (companion.Generation = candidate) Then
                    used = True
                    Exit For
                End If
            Next
            If (used = False) Then
                result = candidate
                Exit Do
            End If
            candidate += 1
        Loop Until candidate > 4

        Return result
    End Function

    Public Sub RollBaseStats(ByRef core As CoreData, ByRef kind As Integer, ByRef hp As Integer)
        '引数がクリーチャー、返り値が種別と時間
        'キャラクターの種＝core(Species)
        Dim unit As UnitData
        Dim rate As Double

        '初動ブック案

        Dim roll As Integer = Helpers.NextRandom(1, 100)

        ' Slot8 below 4 gives kinds 1 to 3, and 4 to 9 gives kinds 2 to 6 or 12. From 10 to 21 it
        ' gives 4 to 6, 12 or 13, and from 22 to 27 it gives 4 to 6 or 13. Anything higher gives 7
        ' to 11 in equal 20-point bands.
        Select Case core(CoreData.StatSlot.Slot8)
            Case Is < 4
                Select Case roll
                    Case Is <= 50
                        kind = 1
                    Case Is <= 75
                        kind = 2
                    Case Else : kind = 3
                End Select

            Case 4 To 9
                Select Case roll
                    Case Is <= 25
                        kind = 2
                    Case Is <= 50
                        kind = 3
                    Case Is <= 60
                        kind = 3
                    Case Is <= 70
                        kind = 4
                    Case Is <= 80
                        kind = 5
                    Case Is <= 90
                        kind = 6
                    Case Else : kind = 12
                End Select

            Case 10 To 21
                Select Case roll
                    Case Is <= 25
                        kind = 4
                    Case Is <= 50
                        kind = 5
                    Case Is <= 75
                        kind = 6
                    Case Is <= 88
                        kind = 12
                    Case Else : kind = 13
                End Select

            Case 22 To 27
                Select Case roll
                    Case Is <= 10
                        kind = 4
                    Case Is <= 20
                        kind = 5
                    Case Is <= 30
                        kind = 6
                    Case Is <= 40
                        kind = 13
                    Case Is <= 60
                        kind = 4
                    Case Is <= 80
                        kind = 5
                    Case Else : kind = 6
                End Select

            Case Else
                Select Case roll
                    Case Is <= 20
                        kind = 7
                    Case Is <= 40
                        kind = 8
                    Case Is <= 60
                        kind = 9
                    Case Is <= 80
                        kind = 10
                    Case Else : kind = 11
                End Select
        End Select


        ' The chance of kinds 14 to 17 falls as Slot12 rises. Example: Slot12 10 gives 55, which
        ' must exceed a fresh draw from 1 to 120. At Slot12 38 or more the left side is at most
        ' -1, so the override never happens.
        If 75 - core(CoreData.StatSlot.Slot12) * 2 > Helpers.NextRandom(1, 120) Then
            Select Case roll Mod 4
                Case 0
                    kind = 14
                Case 1
                    kind = 15
                Case 2
                    kind = 16
                Case 3
                    kind = 17
            End Select
        End If


        ' Traits must hold a UnitData under "ID" plus every kind this method can produce, 1
        ' through 17.
        unit = DirectCast(Traits.Item("ID" + kind.ToString), UnitData)

        hp = unit.MaxHp

        ' rate is half of (40 - Slot12), taken as a percent; an even roll raises MaxHp by it and
        ' an odd roll lowers it. Example: Slot12 10 gives 0.15, so MaxHp 300 becomes 345 on an
        ' even roll or 255 on an odd one, before the clamp to 150..528.
        rate = CDbl((40 - core(CoreData.StatSlot.Slot12))) / 2 / 100


        If (roll Mod 2) = 0 Then
            rate = 1 + rate
        Else
            rate = 1 - rate
        End If

        hp = CInt(hp * rate)
        If hp < 150 Then hp = 150
        If hp > 528 Then hp = 528
    End Sub

    Public Function ApplyStatModifier(ByVal kind As Integer, ByVal stat As CharacterStats2.StatKind, ByVal level As Integer) As Integer
        'kind=キャラクター、stat=技の属性、level=習得時点でのＬｖ
        Dim bel As Integer

        '属性によって、UP幅が違う
        bel = level * 4

        ' The base gain of level * 4 is multiplied by 5 and capped at 200 for HP, or capped at 50
        ' for every other stat. Example: level 10 gives 40 for a non-HP stat and 200 for HP.
        If (stat = CharacterStats2.StatKind.Hp) Then
            bel = bel * 5
            If (bel > 200) Then bel = 200
        Else
            If (bel > 50) Then bel = 50
        End If

        ' Kinds 1 to 3 gain 25 to 50 percent and kinds 7 to 11 lose 25 to 50 percent. All other
        ' kinds move up or down 5 to 20 percent on a coin flip. Fix then truncates toward zero.
        ' Example: 40 for kind 2 with a draw of 30 becomes Fix(40 * 1.3) = 52.
        Select Case kind
            Case 1, 2, 3
                '加速上限をしっかり使い切る
                bel = Fix(bel * (1 + Helpers.NextRandom(25, 50) / 100))
            Case 7 To 11
                '増速上限をしっかり使い切る
                bel = Fix(bel * (1 - Helpers.NextRandom(25, 50) / 100))
            Case Else
                'ぶれ幅±５～２０％
                If (Helpers.NextRandom(1, 100) Mod 2) = 0 Then
                    bel = Fix(bel * (1 + Helpers.NextRandom(5, 20) / 100))
                Else
                    bel = Fix(bel * (1 - Helpers.NextRandom(5, 20) / 100))
                End If
        End Select
        Return bel
    End Function

    Private Function RollIndividualValue(ByVal stat As CharacterStats2.StatKind, ByVal talent As Integer, ByVal bookId As Integer, ByVal baseValue As Integer) As Integer
        '戦闘パラメータ、stat=パラメータ種類、talent=キャラクター、bookId＝生物ＩＤ、baseValue＝使用ＳＰ
        Dim bonus As Integer
        Dim book As CharacterStats3 = DirectCast(Flags.Item("ID" + bookId.ToString), CharacterStats3)
        Dim result As Integer
        Dim roll As Integer = Helpers.NextRandom(1, 100)
        ' Sets a mood bonus from -3 to +3. talent, which CreateCompanion fills from core Slot12,
        ' can cancel a negative bonus. A lower talent makes the extra high-end lift likelier,
        ' because the threshold is 33 - talent. Example: a roll of 90 gives bonus 2, and with
        ' talent 13 a further draw of 40 or more raises it to 4.
        Select Case roll
            Case Is <= 5
                'カオス
                bonus = -3
                If talent * 3 >= Helpers.NextRandom(1, 100) Then bonus = 0 '運にも左右される
            Case Is <= 15
                '極度不安定
                bonus = -2
                If talent * 2 >= Helpers.NextRandom(1, 100) Then bonus = 0
            Case Is <= 35
                '不安定
                bonus = -1
                If talent >= Helpers.NextRandom(1, 100) Then bonus = 0
            Case Is <= 65
                '平均
                bonus = 0
            Case Is <= 85
                '高揚
                bonus = 1
                If (33 - talent) <= Helpers.NextRandom(1, 100) Then bonus += 1
            Case Is <= 95
                '絶好
                bonus = 2
                If (33 - talent) * 2 <= Helpers.NextRandom(1, 100) Then bonus += 2
            Case Else
                '絶頂
                bonus = 3
                If (33 - talent) * 3 <= Helpers.NextRandom(1, 100) Then bonus += 3
        End Select

        ' Each stat averages one entry field with baseValue plus the bonus using integer division,
        ' and the result is clamped to 1..21. Example: Power2 10, baseValue 8 and bonus 2 give 20
        ' \ 2 = 10 for Attack. Stats outside the seven listed get 2.
        Select Case stat
            'とどのつまり素値の平均に色々付け加える感じ
            Case CharacterStats2.StatKind.Hp
                'HPは最大値
                result = (book.Technique2 + baseValue + bonus) \ 2
            Case CharacterStats2.StatKind.Attack
                'AT
                result = (book.Power2 + baseValue + bonus) \ 2
            Case CharacterStats2.StatKind.Defense
                'DF
                result = (book.Evasion2 + baseValue + bonus) \ 2
            Case CharacterStats2.StatKind.Accuracy
                'RE
                result = (book.Guard2 + baseValue + bonus) \ 2
            Case CharacterStats2.StatKind.Evasion
                'AV
                result = (book.Wisdom2 + baseValue + bonus) \ 2
            Case CharacterStats2.StatKind.MagicAttack
                'MA
                result = (book.Charm2 + baseValue + bonus) \ 2
            Case CharacterStats2.StatKind.MagicDefense
                'MD
                result = (book.Luck2 + baseValue + bonus) \ 2
            Case Else
                'SPだけど出力しないと思う
                result = 2
        End Select
        If result > 21 Then result = 21
        If result < 1 Then result = 1
        Return result
    End Function

    Private Function GetBaseExperience(ByVal kind As Integer) As Integer
        '生物レベルの素MAX値
        Dim result As Integer = 0
        ' Kinds 1 to 3 draw from 110 to 130 and kinds 7 to 11 draw from 400 to 460. The 4, 6
        ' branch and the Else branch share 220 to 260, so every other kind gets that range.
        ' CreateCompanion feeds the result to SetHp.
        Select Case kind
            Case 1 To 3
                '加速系
                result = Helpers.NextRandom(110, 130)
            Case 7 To 11
                '増速系
                result = Helpers.NextRandom(400, 460)
            Case 4, 6
                '居理速
                result = Helpers.NextRandom(220, 260)
            Case Else
                '回復系
                result = Helpers.NextRandom(220, 260)
        End Select

        Return result
    End Function

    Private Function RollGrowthIndex(ByVal diet As Integer, ByVal appetite As Integer) As Integer
        '食性
        'appetite＝１～３　植・肉＋、肉・植＋
        Dim result, dietValue, appetiteValue As Integer
        dietValue = diet
        appetiteValue = appetite
        result = 0

        '属性振り
        Select Case Helpers.NextRandom(1, 100) Mod 6
            '属性なしｕｐ
            Case 0
                dietValue -= 1
            Case 1
                dietValue += 1
            Case 2
                dietValue -= 2
            Case 3
                dietValue += 2
            Case 4
                dietValue -= 3
            Case 5
                dietValue += 3
        End Select

        '種族属性振り
        Select Case Helpers.NextRandom(1, 100) Mod 6
            Case 0
                appetiteValue += 3
            Case 1
                appetiteValue -= 3
            Case 2
                appetiteValue += 2
            Case 3
                appetiteValue -= 2
            Case 4
                appetiteValue += 1
            Case 5
                appetiteValue -= 1
        End Select
        ' The two bucket scales differ: diet breaks at 6, 13, 20 and 26, appetite at 6, 12, 19 and
        ' 26. Example: diet 14 shifted by +2 is 16, bucket 3; appetite 8 shifted by -1 is 7,
        ' bucket 2; the table then gives 12.
        Select Case dietValue
            Case Is <= 6
                dietValue = 1
            Case Is <= 13
                dietValue = 2
            Case Is <= 20
                dietValue = 3
            Case Is <= 26
                dietValue = 4
            Case Else
                dietValue = 5
        End Select
        Select Case appetiteValue
            Case Is <= 6
                appetiteValue = 1
            Case Is <= 12
                appetiteValue = 2
            Case Is <= 19
                appetiteValue = 3
            Case Is <= 26
                appetiteValue = 4
            Case Else
                appetiteValue = 5
        End Select

        '表作成
        Select Case dietValue
            Case 1
                Select Case appetiteValue
                    Case 1
                        result = 1
                    Case 2
                        result = 2
                    Case 3
                        result = 3
                    Case 4
                        result = 4
                    Case 5
                        result = 5
                End Select
            Case 2
                Select Case appetiteValue
                    Case 1
                        result = 6
                    Case 2
                        result = 7
                    Case 3
                        result = 8
                    Case 4
                        result = 9
                    Case 5
                        result = 10
                End Select
            Case 3
                Select Case appetiteValue
                    Case 1
                        result = 11
                    Case 2
                        result = 12
                    Case 3
                        result = 13
                    Case 4
                        result = 14
                    Case 5
                        result = 15
                End Select
            Case 4
                Select Case appetiteValue
                    Case 1
                        result = 16
                    Case 2
                        result = 17
                    Case 3
                        result = 18
                    Case 4
                        result = 19
                    Case 5
                        result = 20
                End Select
            Case 5
                Select Case appetiteValue
                    Case 1
                        result = 21
                    Case 2
                        result = 22
                    Case 3
                        result = 23
                    Case 4
                        result = 24
                    Case 5
                        result = 25
                End Select
        End Select

        Return result
    End Function

    Private Function RollEffortValue(ByVal stat As CharacterStats2.StatKind, ByVal bookId As Integer, ByVal level As Integer, ByVal growth As Integer) As Integer
        'stat=値種類、bookId=キャラ、level=Lv、growth＝使用SP
        Dim book As CharacterStats3 = DirectCast(Flags.Item("ID" + bookId.ToString), CharacterStats3)
        Dim bnd As Integer = 20
        Dim result As Integer
        Dim roll As Integer
        Dim threshold As Integer = level * 2
        Dim step1 As Integer = 1
        ' bnd starts at 20, takes 18 - level \ 2 random steps, and is then clamped to 1..40; at
        ' level 36 or more no steps run. A step whose roll is at most level * 2 adds 0 to 2, and
        ' any other step moves bnd by -2 to +2. A higher level therefore both shortens the walk
        ' and pushes it upward.
        For step1 = 1 To 18 - level \ 2
            roll = Helpers.NextRandom(1, 100)
            If threshold >= roll Then
                Select Case roll Mod 4
                    Case 0
                        bnd += 2
                    Case 1
                        bnd += 1
                End Select
            Else
                Select Case roll Mod 4
                    Case 0
                        bnd += 1
                    Case 1
                        bnd -= 1
                    Case 2
                        bnd -= 2
                    Case 3
                        bnd += 2
                End Select
            End If
        Next

        If bnd < 1 Then
            bnd = 1
        ElseIf bnd > 40 Then
            bnd = 40
        End If

        ' Agility skips the walk and copies Fortune2. HP is growth * 80 times (0.1 + bnd over a
        ' divisor drawn from 18 to 22), with a floor drawn from 100 to 120 when the product is
        ' under 100. Other stats use growth * 20. Example: growth 5, bnd 20 and divisor 20 give 5
        ' * 20 * 1.1 = 110.
        Select Case stat
            Case CharacterStats2.StatKind.Agility
                result = book.Fortune2
            Case CharacterStats2.StatKind.Hp
                'HP
                result = CInt(growth * 80 * (0.1 + (bnd / Helpers.NextRandom(18, 22))))
                If result < 100 Then result = Helpers.NextRandom(100, 120)
            Case Else
                result = CInt(growth * 20 * (0.1 + (bnd / Helpers.NextRandom(18, 22))))
        End Select
        Return result
    End Function


    Public Function CreateCompanion(ByVal monsterId As Integer, ByVal bookId As Integer, ByVal name As String, Optional ByVal isRest As Boolean = True) As Integer
        'レストパーティー（存在しないpIDに作る）, Lv, ブック, SPか肉寄りか
        '成功したら新規レストペットIDを返す

        Dim companion As CharacterStats2
        ' Returns the new Generation. The order in the With block matters: growth rates are rolled
        ' first, base stats read them, and current stats add growth rate to the entry's own stat
        ' before ApplyStatModifier.
        Dim core As CoreData = Globals.Monsters.GetFacility(monsterId)

        ' The Generation is taken before the companion is registered. When all four numbers are in
        ' use, FindFreeCompanionId yields 0 and that is what the constructor receives.
        companion = New CharacterStats2(name, bookId, FindFreeCompanionId())

        Dim kind As Integer
        Dim book As CharacterStats3 = DirectCast(Flags.Item("ID" + bookId.ToString), CharacterStats3)
        Dim result As Integer = 0

        book.Begin()

        Dim totalExp As Integer
        Dim skillId As Integer
        Dim skillLevel As Integer

        With companion
            .Bonus = monsterId

            'レベル決定
            RollBaseStats(core, kind, totalExp)
            .SetTotalExp(totalExp)
            .Focus = kind
            .Karma = RollGrowthIndex(core(CoreData.StatSlot.Slot10), core(CoreData.StatSlot.Slot11))
            .SetMana(Globals.Trophies.TurnIndex)

            '\値
            For growthIndex As Integer = 1 To 7
                ' Slot12 goes in as talent and core(i) as the base value for stat i, with the
                ' index used as a CharacterStats2.StatKind.
                .SetGrowthRate(growthIndex, RollIndividualValue(growthIndex, core(CoreData.StatSlot.Slot12), bookId, core(growthIndex)))
            Next

            '基本値
            For baseIndex As Integer = 1 To 7
                ' Slot12 is passed as the level of RollEffortValue, so the same core value sets
                ' the length and bias of its walk.
                .SetBaseStat(baseIndex, RollEffortValue(baseIndex, bookId, core(CoreData.StatSlot.Slot12), .GetGrowthRate(baseIndex)))
            Next

            '素値
            For currentIndex As Integer = 1 To 7
                .SetCurrentStat(currentIndex, ApplyStatModifier(kind, currentIndex, .GetGrowthRate(currentIndex) + book.GetStat(currentIndex)))
            Next
            ' Overwrites the Agility value set by the loop with the creature's Speed stat.
            .SetCurrentStat(CharacterStats2.StatKind.Agility, GetCreatureStat(bookId, CharacterStats3.StatKind.Speed))

            .Charm = core.GetStatValue(CoreData.CoreAttribute.Bonus)

            '成長
            Dim c As Integer = 0
            Dim rangeIndex As Integer

            ' Each of up to six ranges may yield a skill id and level. An unlocked skill is added
            ' when Slot12 * 3 + Charm * 5 reaches a draw from 1 to 100, and c hands each accepted
            ' skill the next buff index. Example: Slot12 10 and Charm 4 give 50, so the skill is
            ' added when the draw is 50 or less.
            For rangeIndex = 0 To 5
                If core.TryGetRange(rangeIndex, skillId, skillLevel) Then
                    If (IsSkillUnlockedFor(bookId, skillId)) Then
                        '資質判定、跳ね上がる資質を持つ確率UP
                        If (core(CoreData.StatSlot.Slot12) * 3 + .Charm * 5 >= Helpers.NextRandom(1, 100)) Then
                            .AddBuff(skillId, skillLevel, c)
                            c += 1

                        End If
                    End If
                End If
            Next
            ' With fewer than six active buffs, a skill found for this Rarity is cleared from the
            ' action entries and index 0 is unlocked. If the skill is not already among buffs 0 to
            ' 5, it is added at index 6 and marked used. With six or more buffs, the entry is
            ' cleared only when the skill is already held.
            If .CountActiveBuffs() < 6 Then
                If (FindActionSource(.Rarity, 1, skillId, skillLevel) = True) Then
                    ClearActionEntry(.Rarity, skillId)
                    .MarkUnlocked(0)
                    Dim isNew As Boolean = True
                    Dim buffIndex As Integer
                    Dim buffId As Integer
                    Dim buffLevel As Integer
                    For buffIndex = 0 To 5
                        If .TryGetBuff(buffIndex, buffId, buffLevel) Then
                            If (buffId = skillId) Then
                                isNew = False
                                Exit For
                            End If
                        End If
                    Next
                    If (isNew) Then
                        'TPから消す
                        .AddBuff(skillId, skillLevel, 6)
                        MarkSkillUsed(skillId)
                    End If
                End If
            Else
                If (FindActionSource(.Rarity, 1, skillId, skillLevel) = True) Then
                    Dim buffId As Integer
                    Dim buffLevel As Integer
                    Dim buffIndex As Integer
                    For buffIndex = 0 To 5
                        If .TryGetBuff(buffIndex, buffId, buffLevel) Then
                            If (buffId = skillId) Then
                                ClearActionEntry(.Rarity, skillId)
                                .MarkUnlocked(0)
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

            ' Rest companions get HP from GetBaseExperience for their kind; the others get
            ' SetAllFlags instead.
            If (isRest) Then
                .SetHp(GetBaseExperience(.Focus))
            Else
                .SetAllFlags()
            End If

            '加齢
            .Potential = FindFirstUnusedValue()
            ResetSlotToId(.Potential, .Generation)

            result = .Generation

            .Luck = 2

        End With
        ' The companion is keyed by its Name. Only after this step does FindFreeCompanionId see
        ' its Generation as taken.
        Attributes.Add(companion, companion.Name)
        '世界に通知だけしておく

        If (isRest = False) Then

            ' Non-rest companions are attached to the facility that FindFacilityForUse picks, with
            ' the flag True.
            Globals.Trophies.SetFacilityUses(Globals.Trophies.FindFacilityForUse(companion.Generation), companion.Generation, True)

        Else
            'レストペットやから倉庫出庫の扱いや

            Globals.Trophies.SetFacilityUses(Globals.Trophies.FindBestFacility(companion.Generation), companion.Generation, False)

            ' This fresh draw replaces the HP set inside the With block.
            companion.SetHp(GetBaseExperience(companion.Focus))

            ' Rest companions are then assigned Stage5 at the facility registered for their
            ' Generation, with the fixed arguments 99, 0 and 0.
            SetSlotAssignment(companion.Generation, CharacterStats.Phase2.Stage5, Globals.Trophies.GetFacilityIdByUse(companion.Generation), 99, 0, 0)

        End If
        Return result
    End Function


    Public Sub ClearAll()
        'ワールドのリセット直前
        Dim companion As CharacterStats2
        ' Empties Attributes and resets every record in SkillDefinitions, Flags and SkillLevels,
        ' plus all four _slots and Labels. Afterwards FindFreeCompanionId finds no companions and
        ' returns 1.
        For Each companion In Attributes
            Attributes.Remove(companion.Name)
        Next


        Dim energy As EnergyRecord
        For Each energy In SkillDefinitions
            energy.Reset()
        Next
        Dim book As CharacterStats3
        For Each book In Flags
            book.Reset()
        Next
        For slotIndex As Integer = 0 To 3
            _slots(slotIndex).Clear()
        Next

        Dim progress As TrainingProgress
        For Each progress In SkillLevels
            progress.ResetGauge()
        Next

        Labels.Clear()

    End Sub


    Public Sub ResetAndCreate(ByVal bookId As Integer, ByVal name As String)
        '集会所
        ClearAll()
        ' Because everything was just cleared, the non-rest companion built from monster 1 starts
        ' in an empty roster and receives Generation 1.
        CreateCompanion(1, bookId, name, False)

    End Sub

End Class
