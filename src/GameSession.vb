''' <summary>
''' Holds one play session of a monster-raising game: the turn calendar, money, tickets, ability
''' points, tower floors and their rooms, trophies, tournaments, perks and per-monster history.
''' Definition tables are filled line by line through ImportSection. StartNewGame and LoadSaveData
''' each run ClearState first and then rebuild the changing state. Most lookups go through VB
''' Collections keyed "ID" plus the record id. The calendar comes from a single turn counter with 48
''' turns per year and 4 per month. GetSaveData and LoadSaveData turn the whole state into one
''' '/'-separated string and back.
''' </summary>
Public Class GameSession
    Private Const SystemKeyPrefix As String = "cMngSystem_"

    'Data関連
    Private costumeDefinitions As New Collection 'mMngDefCostume
    ''' <summary>
    ''' Definition tables keyed "ID" &amp; id and filled only by the Load* methods through
    ''' ImportSection. ClearState resets or disables the trophy, contest and ability records in
    ''' place but never removes them, so all tables survive new games and loads.
    ''' </summary>
    Private bookDefinitions As New Collection 'mMngDefBook
    Private contestDefinitions As New Collection 'mMngDefContest
    Private trophyDefinitions As New Collection 'mMngDefTrophy
    Private abilityDefinitions As New Collection 'mMngDefAbility
    ''' <summary>
    ''' One SessionData per tower room, keyed "ID" &amp; its Morale value, which serves as the
    ''' facility id. As the methods below use them, Fatigue holds the floor, Focus the slot 1–5 and
    ''' Energy the room kind, a bookDefinitions id that is 0 when empty. Hunger holds the occupying
    ''' monster id and Sleep the reserving monster id.
    ''' </summary>
    Private towerRooms As New Collection 'mMngTower

    ''' <summary>
    ''' The only keyed memo table; monster, race and judge memos below are plain lists appended in
    ''' order, emptied by ClearState and written to save fields 15, 16 and 17.
    ''' </summary>
    Private materialMemos As New Collection 'mMngMaterialMemo
    Private monsterMemos As New Collection 'mMngMonsterMemo
    Private raceMemos As New Collection 'mMngRaceMemo
    Private judgeMemos As New Collection 'mMngJudgeMemo

    ''' <summary>
    ''' Baseline for play-time accounting: GetStatusSummary adds the seconds elapsed since this
    ''' moment to playTime and then moves it to Now, so each stretch of play is counted once.
    ''' </summary>
    Private lastWriteTime As DateTime 'PlayDataを書き込んだ時間

    Private playTime As ElapsedTime
    Private saveNameText As String = ""

    ''' <summary>
    ''' The turn counter is the single source of the calendar; Year, Month, Week, TurnIndex and
    ''' every date shown are derived from it.
    ''' </summary>
    Private turnCounter As BoundedCounter
    Private moneyCounter As BoundedCounter
    ''' <summary>
    ''' Values 1–6 index ticketCounters directly; element 0 of that array is reset by ClearState but
    ''' never saved or loaded.
    ''' </summary>
    Public Enum TicketColor
        Black = 6
        Gold = 5
        Silver = 4
        Pink = 3
        Blue = 2
        Yellow = 1
    End Enum
    ''' <summary>
    ''' Seven counters, indexes 0–6, so the enum values can be used as indexes without any offset.
    ''' </summary>
    Private ticketCounters(6) As BoundedCounter
    Private abilityCounter As BoundedCounter
    Private towerCounter As BoundedCounter
    Private seedCounter As BoundedCounter
    ''' <summary>
    ''' Incremented by IncrementPoints, compared with PointsReached trophy thresholds and saved as
    ''' field 19.
    ''' </summary>
    Private pointsCounter As BoundedCounter
    Private seasonText As String = ""
    Private pendingCount As Integer

    ''' <summary>
    ''' Stored in each trophy's Level field. Each claim method handles only some kinds, so a kind
    ''' passed to the wrong method matches no case and earns nothing.
    ''' </summary>
    Public Enum TrophyType
        TowerFloor = 1
        FireCoreLevel = 2
        WaterCoreLevel = 3
        WindCoreLevel = 4
        EarthCoreLevel = 5
        AllCoresLevel = 6
        MonsterWins = 7
        MonsterStreak = 8
        PointsReached = 9
        FourCrown = 10
        ThreeStraightWins = 11
        MonsterAge = 12
        AllTournamentsWon = 13
        MonsterStats = 14
        TechniqueVariety = 15
        MonsterSpecialRecord = 16
        MaterialsResearched = 17
        ClassTournamentWins = 18
        AbilitiesAcquired = 19
        RecipesAcquired = 20
        TechniquesAcquired = 21
        ExploreUnlock = 22
        MonsterBattles = 23
        ReturnToCore = 24
        MonsterDefeats = 25
        AgeAtClass = 26
        MonstersCreated = 27
        UndefeatedYouth = 28
        FlawlessYouth = 29
    End Enum

    ''' <summary>
    ''' Two 0/1 flags, set once by UnlockEnding and saved as fields 20 and 21.
    ''' </summary>
    Private endingFlags(1) As BoundedCounter

    Private Const BlackTicketName As String = "ブラックチケット"
    Private Const GoldTicketName As String = "ゴールドチケット"
    Private Const SilverTicketName As String = "シルバーチケット"
    Private Const PinkTicketName As String = "ピンクチケット"
    Private Const BlueTicketName As String = "ブルーチケット"
    Private Const YellowTicketName As String = "イエローチケット"
    ''' <summary>
    ''' Base storage limits; GetRoomLimit and GetRoomLimitLarge add one more of these per room of
    ''' kind 41 or 42.
    ''' </summary>
    Private Const BaseLimitSmall As Integer = 10
    Private Const BaseLimitLarge As Integer = 100

    Public Function GetBaseLimitSmall() As Integer
        Return BaseLimitSmall
    End Function
    Public Function GetBaseLimitLarge() As Integer
        Return BaseLimitLarge
    End Function

    ''' <summary>
    ''' Splits a turn number into year, month and week with the same arithmetic as the Year, Month
    ''' and Week properties, padding the month to two digits. For turn 53: 53 \ 48 + 1 = 2年, (53 Mod
    ''' 48) \ 4 + 1 = 2 padded to 02, 53 Mod 4 + 1 = 2週, giving 2年02月2週.
    ''' </summary>
    Public Function FormatDate(ByVal turn As Integer) As String
        Dim weekText As String
        Dim yearText As String
        Dim monthText As String
        yearText = (turn \ 48 + 1) & "年"
        ' monthText is a String, so the integer result is converted on assignment, which lets the
        ' length check below pad it.
        monthText = (turn Mod 48) \ 4 + 1
        weekText = (turn Mod 4) + 1 & "週"
        If monthText.Length = 1 Then monthText = "0" & monthText

        FormatDate = yearText & monthText & "月" & weekText
    End Function

    ''' <summary>
    ''' Returns the cached season text, which stays empty until UpdateSeason runs; LoadSaveData
    ''' clears it again.
    ''' </summary>
    Public Function GetSeason() As String
        Return seasonText
    End Function
    Public Sub UpdateSeason()
        seasonText = ComputeSeason()
    End Sub
    ''' <summary>
    ''' Groups the months in threes starting with spring at month 1; GetTournamentEntries uses its
    ''' own month-to-season grouping instead.
    ''' </summary>
    Public Function ComputeSeason() As String
        Select Case Me.Month
            Case 1, 2, 3
                Return "春"
            Case 4, 5, 6
                Return "夏"
            Case 7, 8, 9
                Return "秋"
            Case Else
                Return "冬"
        End Select
    End Function

    ''' <summary>
    ''' Lists material memos the monster can use this week. A memo qualifies when its Value2 element
    ''' is 0 (any) or equals the monster's element, and the flag for the current season is set. The
    ''' element is the Strength stat of the creature named by the monster's Rarity field. Each row
    ''' holds a zero sort key, the label, Value1 and the id.
    ''' </summary>
    Public Function GetTournamentEntries(ByVal monsterId As Integer) As System.Collections.ArrayList
        Dim element As Integer = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(monsterId, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength)
        Dim row As SortableRow
        Dim isInSeason As Boolean = False
        Dim memo As SlotRecord
        Dim season As Integer
        Dim result As System.Collections.ArrayList

        ' Months 12, 1 and 2 map to winter, 3–5 to spring, 6–8 to summer and 9–11 to fall.
        Select Case Me.Month
            Case 1, 2, 12
                season = SlotRecord.SlotField._Winter_
            Case 3, 4, 5
                season = SlotRecord.SlotField._Spring_
            Case 6, 7, 8
                season = SlotRecord.SlotField._Summer_
            Case Else
                season = SlotRecord.SlotField._Fall_
        End Select

        result = New System.Collections.ArrayList

        For Each memo In materialMemos
            isInSeason = False

            With memo
                If .Value2 = 0 OrElse .Value2 = element Then
                    Select Case season
                        Case SlotRecord.SlotField._Spring_
                            If .Flag1 = True Then isInSeason = True
                        Case SlotRecord.SlotField._Summer_
                            If .Flag2 = True Then isInSeason = True
                        Case SlotRecord.SlotField._Fall_
                            If .Flag3 = True Then isInSeason = True
                        ' Winter, the only season left, reads Flag4.
                        Case Else
                            If .Flag4 = True Then isInSeason = True
                    End Select
                    If isInSeason = True Then
                        row = New SortableRow(3)
                        row.SetText(0, 0)
                        row.SetText(1, .Label)
                        row.SetText(2, .Value1)
                        row.SetText(3, .Id)
                        result.Add(row)
                        row = Nothing
                    End If
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Keyed lookup; an id with no memo makes the Collection indexer throw instead of returning a
    ''' default.
    ''' </summary>
    Public Function GetItemFlag(ByVal id As Integer, ByVal field As SlotRecord.SlotField) As Integer
        Dim memo As SlotRecord
        memo = DirectCast(materialMemos("ID" & id), SlotRecord)

        Return memo.GetValue(field)
    End Function

    Public Function GetItemName(ByVal id As Integer) As String
        Dim memo As SlotRecord
        memo = DirectCast(materialMemos("ID" & id), SlotRecord)

        Return memo.Label
    End Function

    ''' <summary>
    ''' Maps ranks 1–6 to E through S; any other value gives an empty string, which callers
    ''' concatenate without checking.
    ''' </summary>
    Public Function GetRankLabel(ByVal rank As Integer) As String
        Dim result As String
        Select Case rank
            Case 1
                result = "E"
            Case 2
                result = "D"
            Case 3
                result = "C"
            Case 4
                result = "B"
            Case 5
                result = "A"
            Case 6
                result = "S"
            Case Else
                result = ""
        End Select
        Return result
    End Function

    ''' <summary>
    ''' An element restriction wins over any age limits. Otherwise the text shows both ages, only a
    ''' maximum or only a minimum, and zero for all gives なし. Callers pass Value9 as element, Value8
    ''' as minimum and Value7 as maximum, so minAge 2 and maxAge 5 give 2才以上5才以下.
    ''' </summary>
    Private Function FormatEntryCondition(ByVal element As Integer, ByVal minAge As Integer, ByVal maxAge As Integer) As String
        Dim result As String = "なし"

        If element > 0 Then
            result = Globals.Monsters.GetElementName(element) & "限定"
        ElseIf maxAge > 0 AndAlso minAge > 0 Then
            result = minAge & "才以上" & maxAge & "才以下"

        ElseIf maxAge > 0 AndAlso minAge = 0 Then
            result = maxAge & "才以下"
        ElseIf maxAge = 0 AndAlso minAge > 0 Then
            result = minAge & "才以上"
        End If
        Return result
    End Function

    ''' <summary>
    ''' One row per tournament in definition order. The rank is stored as Value1 minus one, so rank
    ''' 1 sorts as 0. The row then holds month, week, attempt count, condition text, CellValue and
    ''' id.
    ''' </summary>
    Public Function GetTournamentList() As System.Collections.ArrayList
        Dim tournament As ProgressRecord
        Dim row As SortableRow
        Dim result As New System.Collections.ArrayList

        For Each tournament In contestDefinitions
            With tournament
                row = New SortableRow(7)
                row.SetText(0, .Label)
                row(1) = .Value1 - 1
                row.SetText(2, .Value3)
                row.SetText(3, .Value4)
                row.SetText(4, .Value5)
                row.SetText(5, FormatEntryCondition(.Value9, .Value8, .Value7))
                row.SetText(6, .CellValue)
                row.SetText(7, .Id)
            End With
            result.Add(row)
            row = Nothing
        Next

        Return result
    End Function

    ''' <summary>
    ''' Collects every tournament whose month and week equal the current ones. The header is written
    ''' only before the first match, and a no-tournament message is used when none match. rankColors
    ''' is indexed by Value1, so ranks must lie in 1–6; index 0 is left Nothing.
    ''' </summary>
    Public Function BuildWeeklyTournamentText() As String
        Dim result As String = ""
        Dim rankColors(6) As String
        rankColors(1) = "008000"
        rankColors(2) = "ffa500"
        rankColors(3) = "1e90ff"
        rankColors(4) = "ffc0cb"
        rankColors(5) = "c0c0c0"
        rankColors(6) = "ffd700"

        Dim tournament As ProgressRecord
        For Each tournament In contestDefinitions
            With tournament
                If .Value3 = Me.Month AndAlso .Value4 = Me.Week Then
                    If result = "" Then
                        result = "今週開催される大会です"
                    End If
                    ' Each tournament adds two lines: the colored rank with name and CellValue win
                    ' count, then the indented entry condition.
                    result = Helpers.AppendLine(result, "<color=#" & rankColors(.Value1) & ">" & GetRankLabel(.Value1) & "級</color>大会 " & .Label & "(" & .CellValue & "勝)")
                    result = Helpers.AppendLine(result, "　　条件 " & FormatEntryCondition(.Value9, .Value8, .Value7))
                End If
            End With
        Next

        If result = "" Then
            result = "今週は大会がありません"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Looks ahead from the current turn over the following 12 turns. For each turn it finds the
    ''' first tournament of the monster's rank and element on that month and week. Age is recomputed
    ''' for that future turn, so a monster can gain or lose eligibility within the window. Entries
    ''' are sorted by turn offset and shown as one or two lines each.
    ''' </summary>
    Public Function BuildTournamentSchedule(ByVal monsterId As Integer, Optional ByVal multiLine As Boolean = True) As String
        Dim result As String = ""
        Dim element As Integer = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(monsterId, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength)
        Dim rank As Integer = Globals.Items.GetPlayerCategoryValue(monsterId, CharacterStats2.StatusField.Rank)
        Dim isEligible As Boolean = False
        Dim entries As System.Collections.ArrayList = New System.Collections.ArrayList
        ' The birth turn is read from the monster's Mana field; age in years is then (turn -
        ' birthTurn) \ 48.
        Dim birthTurn As Integer = Globals.Items.GetPlayerCategoryValue(monsterId, CharacterStats2.StatusField.Mana)

        ' Offsets 0–12 cover 13 turns including the current one; the Mod 48 arithmetic wraps past
        ' a year end, so turn 47 is month 12 week 4 and turn 48 is month 1 week 1.
        For offset As Integer = 0 To 12
            Dim turn As Integer = Me.TurnIndex + offset
            Dim entryMonth As Integer = (turn Mod 48) \ 4 + 1
            Dim entryWeek As Integer = turn Mod 4 + 1

            Dim tournament As ProgressRecord
            For Each tournament In contestDefinitions
                With tournament
                    If .Value3 = entryMonth AndAlso .Value4 = entryWeek AndAlso .Value1 = rank Then
                        If .Value9 = 0 OrElse .Value9 = element Then
                            isEligible = False
                            ' Example: born on turn 10 and checked for turn 110 gives (110 - 10) \
                            ' 48 = 2 years.
                            Dim age As Integer = (turn - birthTurn) \ 48
                            ' Value7 is the maximum and Value8 the minimum age, each 0 meaning no
                            ' limit; when both are set the range is inclusive at both ends.
                            If .Value7 > 0 AndAlso .Value8 > 0 Then
                                If .Value8 <= age AndAlso .Value7 >= age Then
                                    isEligible = True
                                End If
                            ElseIf .Value7 > 0 Then
                                If .Value7 >= age Then
                                    isEligible = True
                                End If
                            ElseIf .Value8 > 0 Then
                                If .Value8 <= age Then
                                    isEligible = True
                                End If
                            Else
                                isEligible = True
                            End If
                            ' Only the first tournament matching date, rank and element is judged
                            ' for each turn; if its age rule fails, no other tournament on that
                            ' turn is tried.
                            If isEligible = False Then Exit For

                            Dim entry As SortableRow = New SortableRow(4)
                            entry.SetText(0, offset)
                            entry.SetText(1, .Value3)
                            entry.SetText(2, .Value4)
                            entry.SetText(3, .Label)
                            entry.SetText(4, .CellValue)
                            entries.Add(entry)
                            entry = Nothing
                            Exit For
                        End If
                    End If
                End With
            Next
        Next

        ' Toggling column 0 once sorts on the offset column, so entries come out in turn order.
        Dim sortState As ColumnSortState = New ColumnSortState
        sortState.ToggleSort(0)
        Dim comparer As RowComparer = New RowComparer(sortState)
        entries.Sort(comparer)
        Dim row As SortableRow
        For Each row In entries
            With row
                If multiLine Then
                    ' CInt turns the stored offset text back into a number for display; multiLine
                    ' puts the tournament name on its own line.
                    result = Helpers.AppendLine(result, .GetText(1) & "月" & .GetText(2) & "週 (" & CInt(.GetText(0)) & ")" & vbCrLf & .GetText(3) & "(" & .GetText(4) & "勝)")
                Else
                    result = Helpers.AppendLine(result, .GetText(1) & "月" & .GetText(2) & "週 (" & CInt(.GetText(0)) & ") " & .GetText(3) & "(" & .GetText(4) & "勝)")
                End If

            End With
        Next

        BuildTournamentSchedule = result
    End Function

    '今週の大会を取得(履歴用)
    Public Function TryGetTournamentResult(ByVal monsterId As Integer, ByRef tournamentId As Integer) As Boolean
        ' Checks only the current week, using the monster's age now. On success it returns True
        ' with the tournament id in the ByRef argument. As in BuildTournamentSchedule, the first
        ' tournament matching date, rank and element decides the result. tournamentId is left
        ' unchanged when the result is False.
        Dim age As Integer
        Dim element As Integer
        Dim isEligible As Boolean = False
        element = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(monsterId, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength)
        age = (Me.TurnIndex - Globals.Items.GetPlayerCategoryValue(monsterId, CharacterStats2.StatusField.Mana)) \ 48
        Dim rank As Integer = Globals.Items.GetPlayerCategoryValue(monsterId, CharacterStats2.StatusField.Rank)
        Dim tournament As ProgressRecord
        For Each tournament In contestDefinitions
            With tournament
                If .Value3 = Me.Month AndAlso .Value4 = Me.Week AndAlso .Value1 = rank Then
                    If .Value9 = 0 OrElse .Value9 = element Then
                        If .Value7 > 0 AndAlso .Value8 > 0 Then
                            If .Value8 <= age AndAlso .Value7 >= age Then
                                isEligible = True
                            End If
                        ElseIf .Value7 > 0 Then
                            If .Value7 >= age Then
                                isEligible = True
                            End If
                        ElseIf .Value8 > 0 Then
                            If .Value8 <= age Then
                                isEligible = True
                            End If
                        Else
                            isEligible = True
                        End If
                        If isEligible = False Then Exit For
                        tournamentId = .Id
                        Exit For
                    End If
                End If
            End With
        Next

        TryGetTournamentResult = isEligible
    End Function

    ''' <summary>
    ''' Returns the raw slot value as Object; GetTrainingResults does arithmetic on it through
    ''' late-bound conversion.
    ''' </summary>
    Public Function GetTournamentValue(ByVal tournamentId As Integer, ByVal slot As ProgressRecord.ProgressSlot) As Object
        Dim tournament As ProgressRecord
        tournament = DirectCast(contestDefinitions("ID" & tournamentId), ProgressRecord)

        Return tournament.GetValue(slot)
    End Function

    Public Function GetTournamentName(ByVal tournamentId As Integer) As String
        Dim tournament As ProgressRecord
        tournament = DirectCast(contestDefinitions("ID" & tournamentId), ProgressRecord)

        Return tournament.Label
    End Function

    ''' <summary>
    ''' Wraps ProgressRecord.IsDone; the tournament must exist or the keyed lookup throws.
    ''' </summary>
    Public Function IsTournamentDone(ByVal tournamentId As Integer) As Boolean
        Dim tournament As ProgressRecord
        tournament = DirectCast(contestDefinitions("ID" & tournamentId), ProgressRecord)

        Dim result As Boolean
        If tournament.IsDone = True Then
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Advances the tournament's progress. Every exception, including one from a missing id, is
    ''' caught and dropped, so a failed call simply has no effect.
    ''' </summary>
    Public Sub RunTournament(ByVal tournamentId As Integer)
        Try
            Dim tournament As ProgressRecord
            tournament = DirectCast(contestDefinitions("ID" & tournamentId), ProgressRecord)

            tournament.Advance()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds one to the counter read by PointsReached trophies and saved as field 19.
    ''' </summary>
    Public Sub IncrementPoints()
        Me.pointsCounter.Advance(1)
    End Sub
    Public Function GetPoints() As Integer

        Return pointsCounter.ReadValue()
    End Function

    ''' <summary>
    ''' Handles kinds whose condition is read from session state rather than passed in. It scans
    ''' trophies in definition order and earns only the first unearned trophy of the kind whose
    ''' condition holds. Start is called with the current turn to mark it earned and its message is
    ''' returned; otherwise the result is empty. A FourCrown trophy counts as achieved whenever this
    ''' is called with that kind.
    ''' </summary>
    Public Function GetTrophyReward(ByVal kind As TrophyType) As String
        Dim found As Boolean

        Dim result As String = ""
        found = False
        Dim trophy As SaveRecord
        For Each trophy In trophyDefinitions
            With trophy
                If kind = .Level AndAlso found = False Then
                    found = True
                End If
                If .IsActive = False AndAlso .Level = kind Then
                    Dim isAchieved As Boolean = False
                    Select Case kind
                        Case TrophyType.TowerFloor
                            ' The floor count must equal the threshold exactly, so a floor count
                            ' that has already passed it no longer matches.
                            If .Experience = Me.GetFloorCount Then isAchieved = True
                        ' Needs every tournament to have a nonzero CellValue; an empty tournament
                        ' table makes this true.
                        Case TrophyType.AllTournamentsWon
                            isAchieved = True
                            Dim tournament As ProgressRecord
                            For Each tournament In contestDefinitions
                                If tournament.CellValue = 0 Then
                                    isAchieved = False
                                    Exit For
                                End If
                            Next
                        Case TrophyType.AbilitiesAcquired
                            ' AbilitiesAcquired counts enabled perks; MonstersCreated below
                            ' compares Globals.Items.SumEssence with the same Experience
                            ' threshold.
                            If Me.CountActivePerks >= .Experience Then isAchieved = True
                        Case TrophyType.PointsReached
                            If pointsCounter.ReadValue >= .Experience Then isAchieved = True
                        Case TrophyType.MonstersCreated
                            If Globals.Items.SumEssence >= .Experience Then isAchieved = True
                        Case TrophyType.FourCrown
                            isAchieved = True
                    End Select
                    If isAchieved = True Then
                        result = Me.FormatTrophyMessage(.RecordId)
                        .Start(Me.TurnIndex)
                        Exit For
                    End If
                End If
            End With

        Next
        GetTrophyReward = result
    End Function

    ''' <summary>
    ''' Like GetTrophyReward, but the caller supplies the measured value. Count kinds compare it
    ''' with Experience as a minimum, MonsterAge with Turns and MonsterBattles with Stage, while
    ''' ExploreUnlock needs an exact match. In this method Start runs before the message is built.
    ''' </summary>
    Public Function ClaimTrophy(ByVal kind As TrophyType, ByVal value As Integer) As String
        Dim found As Boolean

        Dim result As String = ""
        found = False
        Dim trophy As SaveRecord
        For Each trophy In trophyDefinitions
            Dim isAchieved As Boolean = False
            With trophy
                If kind = .Level AndAlso found = False Then
                    found = True
                End If
                If .IsActive = False AndAlso .Level = kind Then
                    Select Case kind
                        Case TrophyType.MonsterWins, TrophyType.MonsterStreak, TrophyType.MaterialsResearched, TrophyType.RecipesAcquired, TrophyType.TechniquesAcquired
                            If value >= .Experience Then isAchieved = True
                        ' Here value is a rank. The trophy for that rank is earned only when no
                        ' tournament of that rank is both not done and has a zero CellValue.
                        Case TrophyType.ClassTournamentWins
                            If .Rank = value Then
                                isAchieved = True
                                Dim tournament As ProgressRecord
                                For Each tournament In contestDefinitions
                                    With tournament
                                        If .Value1 = value AndAlso .IsDone = False AndAlso .CellValue = 0 Then
                                            isAchieved = False
                                            Exit For
                                        End If
                                    End With
                                Next

                            End If
                        Case TrophyType.ExploreUnlock
                            If value = .Experience Then isAchieved = True
                        Case TrophyType.MonsterAge
                            If value >= .Turns Then isAchieved = True
                        Case TrophyType.MonsterBattles
                            If value >= .Stage Then isAchieved = True
                    End Select

                    If isAchieved = True Then
                        .Start(Me.TurnIndex)
                        result = Me.FormatTrophyMessage(.RecordId)
                        Exit For
                    End If
                End If
            End With
        Next

        ClaimTrophy = result
    End Function

    ''' <summary>
    ''' Handles kinds that need two inputs. For the four core-level kinds stepValue picks the
    ''' element (1 fire, 2 water, 3 wind, 4 earth) and amount must equal Experience exactly. For
    ''' example, ClaimTrophyByStep(WaterCoreLevel, 2, 5) earns only a trophy whose Experience is 5.
    ''' The other kinds pair a rank or count in stepValue with a threshold on amount.
    ''' </summary>
    Public Function ClaimTrophyByStep(ByVal kind As TrophyType, ByVal stepValue As Integer, ByVal amount As Integer) As String
        Dim found As Boolean

        Dim result As String = ""
        found = False
        Dim trophy As SaveRecord
        For Each trophy In trophyDefinitions
            Dim isAchieved As Boolean = False
            With trophy
                If kind = .Level AndAlso found = False Then
                    found = True
                End If
                If .IsActive = False AndAlso .Level = kind Then
                    Select Case kind
                        Case TrophyType.FireCoreLevel
                            If stepValue = 1 AndAlso .Experience = amount Then isAchieved = True
                        Case TrophyType.WaterCoreLevel
                            If stepValue = 2 AndAlso .Experience = amount Then isAchieved = True
                        Case TrophyType.WindCoreLevel
                            If stepValue = 3 AndAlso .Experience = amount Then isAchieved = True
                        Case TrophyType.EarthCoreLevel
                            If stepValue = 4 AndAlso .Experience = amount Then isAchieved = True

                        Case TrophyType.TechniqueVariety
                            If stepValue >= .Bonus AndAlso amount >= .Combo Then isAchieved = True
                        Case TrophyType.ThreeStraightWins
                            If stepValue >= .Experience AndAlso amount = .Rounds Then isAchieved = True
                        Case TrophyType.ReturnToCore
                            If stepValue = .Rank AndAlso amount >= .Chapter Then isAchieved = True
                        Case TrophyType.MonsterDefeats
                            If stepValue = .Rank AndAlso amount >= .Plays Then isAchieved = True
                        Case TrophyType.AgeAtClass
                            If stepValue = .Rank AndAlso amount >= .Turns Then isAchieved = True
                        Case TrophyType.UndefeatedYouth
                            ' UndefeatedYouth needs stepValue 0 and amount no greater than the
                            ' trophy's Gold value.
                            If stepValue = 0 AndAlso amount <= .Gold Then isAchieved = True
                    End Select

                    If isAchieved = True Then
                        result = FormatTrophyMessage(.RecordId)
                        .Start(Me.TurnIndex)
                        Exit For
                    End If
                End If
            End With
        Next

        ClaimTrophyByStep = result
    End Function
    Public Function ClaimTrophyByRecord(ByVal kind As TrophyType, ByVal first As Integer, ByVal second As Integer, ByVal third As Integer) As String
        Dim found As Boolean

        Dim result As String = ""
        found = False
        Dim trophy As SaveRecord
        For Each trophy In trophyDefinitions
            Dim isAchieved As Boolean = False
            With trophy
                If kind = .Level AndAlso found = False Then
                    found = True
                End If
                If .IsActive = False AndAlso .Level = kind Then
                    Select Case kind
                        Case TrophyType.MonsterSpecialRecord
                            ' MonsterSpecialRecord checks rank exactly and two upper limits;
                            ' FlawlessYouth below needs all three inputs to equal Gold, Stage and
                            ' Chapter. Only the first match is earned, as in the other claim
                            ' methods.
                            If first = .Rank AndAlso second <= .Gold AndAlso third <= .Stage Then isAchieved = True
                        Case TrophyType.FlawlessYouth
                            If .Gold = first AndAlso .Stage = second AndAlso .Chapter = third Then isAchieved = True
                    End Select

                    If isAchieved = True Then
                        result = FormatTrophyMessage(.RecordId)
                        .Start(Me.TurnIndex)
                        Exit For
                    End If
                End If
            End With
        Next

        ClaimTrophyByRecord = result
    End Function
    ''' <summary>
    ''' Unlike the other claim methods, this does not stop at the first match. Every unearned
    ''' MonsterStats trophy whose conditions hold is earned, and their messages are joined line by
    ''' line. stats is indexed by each trophy's Misses and Score values, so it must be long enough
    ''' for those indexes.
    ''' </summary>
    Public Function ClaimTrophyByTeam(ByVal kind As TrophyType, ByVal rank As Integer, ByVal stats() As Integer) As String
        Dim found As Boolean

        Dim result As String = ""
        found = False
        Dim trophy As SaveRecord
        For Each trophy In trophyDefinitions
            Dim isAchieved As Boolean = False
            With trophy
                If kind = .Level AndAlso found = False Then
                    found = True
                End If
                If .IsActive = False AndAlso .Level = kind Then
                    Select Case kind
                        Case TrophyType.MonsterStats
                            If .Rank <= rank Then
                                ' Misses 0 means no upper-limit stat; otherwise the stat at that
                                ' index must not exceed Hits. The stat at Score must then reach
                                ' Stars, and the monster's rank must already be at least the
                                ' trophy's Rank.
                                If .Misses = 0 OrElse stats(.Misses) <= .Hits Then
                                    If stats(.Score) >= .Stars Then isAchieved = True
                                End If
                            End If
                    End Select

                    If isAchieved = True Then
                        result = Helpers.AppendLine(result, FormatTrophyMessage(.RecordId))
                        .Start(Me.TurnIndex)
                    End If
                End If
            End With
        Next
        ClaimTrophyByTeam = result
    End Function
    ''' <summary>
    ''' All four element levels must reach the same Experience threshold; for Experience 3, levels
    ''' 3, 4, 3, 5 pass and 3, 2, 3, 5 fail.
    ''' </summary>
    Public Function ClaimTrophyByStats(ByVal kind As TrophyType, ByVal fire As Integer, ByVal water As Integer, ByVal wind As Integer, ByVal earth As Integer) As String
        Dim found As Boolean

        Dim result As String = ""
        found = False
        Dim trophy As SaveRecord
        For Each trophy In trophyDefinitions
            Dim isAchieved As Boolean = False
            With trophy
                If kind = .Level AndAlso found = False Then
                    found = True
                End If
                If .IsActive = False AndAlso .Level = kind Then
                    Select Case kind
                        Case TrophyType.AllCoresLevel
                            If fire >= .Experience AndAlso water >= .Experience AndAlso wind >= .Experience AndAlso earth >= .Experience Then
                                isAchieved = True
                            End If
                    End Select

                    If isAchieved = True Then
                        result = Me.FormatTrophyMessage(.RecordId)
                        .Start(Me.TurnIndex)
                        Exit For
                    End If
                End If
            End With
        Next
        ClaimTrophyByStats = result
    End Function

    ''' <summary>
    ''' Finds the trophy by RecordId and describes its condition from the same fields the claim
    ''' methods test. A trophy whose IsActive is False reads 不明, and an unknown id returns an empty
    ''' string.
    ''' </summary>
    Public Function GetTrophyDescription(ByVal trophyId As Integer) As String
        Dim result As String = ""
        Dim statNames() As String
        Dim trophy As SaveRecord
        For Each trophy In trophyDefinitions
            With trophy
                If .RecordId = trophyId Then
                    If .IsActive Then
                        Select Case .Level
                            Case TrophyType.TowerFloor
                                result = "塔" & .Experience & "階到達"
                            Case TrophyType.FireCoreLevel
                                result = "所有する火のコアがレベル" & .Experience & "になる"
                            Case TrophyType.WaterCoreLevel
                                result = "所有する水のコアがレベル" & .Experience & "になる"
                            Case TrophyType.WindCoreLevel
                                result = "所有する風のコアがレベル" & .Experience & "になる"
                            Case TrophyType.EarthCoreLevel
                                result = "所有する土のコアがレベル" & .Experience & "になる"
                            Case TrophyType.AllCoresLevel
                                result = "所有する火水風土のコアがレベル" & .Experience & "以上になる"
                            Case TrophyType.MonsterWins
                                result = "モンスターが" & .Experience & "勝する"
                            Case TrophyType.MonsterStreak
                                result = "モンスターが連続で" & .Experience & "勝する"
                            Case TrophyType.PointsReached
                                result = "通算の大会優勝数が" & .Experience & "回以上"
                            Case TrophyType.FourCrown
                                result = "四冠王を獲得する"
                            Case TrophyType.UndefeatedYouth
                                result = "4歳以下で無敗で四冠王を獲得する"
                            Case TrophyType.FlawlessYouth
                                result = "2歳以下で９戦９勝で四冠王を獲得する"
                            Case TrophyType.ThreeStraightWins
                                ' For this kind Rounds holds a tournament id, so GetTournamentName
                                ' throws if no tournament has it.
                                result = GetTournamentName(.Rounds) & "を三連続優勝する"
                            Case TrophyType.AllTournamentsWon
                                result = "全ての大会で優勝する(昇段試験を除く)"
                            Case TrophyType.MonsterStats
                                ' Index 0 is blank so Misses and Score values 1–6 index the names
                                ' directly.
                                statNames = New String() {"", "体力", "攻撃", "命中", "防御", "回避", "魔攻と魔防の合計"}
                                result = "モンスターが" & GetRankLabel(.Rank) & "級以上、"
                                If .Misses > 0 Then
                                    result = result & statNames(.Misses) & "が" & .Hits & "以下、"
                                End If
                                result = result & statNames(.Score) & "が" & .Stars & "以上"
                            Case TrophyType.TechniqueVariety
                                result = "モンスターの技が" & .Bonus & "種類以上で合計使用回数が" & .Combo & "回以上"
                            Case TrophyType.MonsterAge
                                result = "モンスターが" & .Turns & "歳以上になる"
                            Case TrophyType.MonsterDefeats
                                result = "モンスターが" & .Plays & "敗以上して、" & GetRankLabel(.Rank) & "級になる"
                            Case TrophyType.AgeAtClass
                                result = "モンスターが" & .Turns & "歳以上で、" & GetRankLabel(.Rank) & "級になる"
                            Case TrophyType.ReturnToCore
                                result = .Chapter & "勝以上したモンスターが" & GetRankLabel(.Rank) & "級で、コアに戻る"
                            Case TrophyType.MonsterSpecialRecord
                                result = "モンスターが" & .Gold & "才以下で" & .Stage & "戦以下で" & GetRankLabel(.Rank) & "級になる"
                            Case TrophyType.MonsterBattles
                                result = "モンスターが" & .Stage & "戦以上する"
                            Case TrophyType.MaterialsResearched
                                result = "研究済みマテリアルが" & .Experience & "個"
                            Case TrophyType.ClassTournamentWins
                                result = GetRankLabel(.Rank) & "級大会の全てで優勝する(昇段試験を除く)"
                            Case TrophyType.AbilitiesAcquired
                                result = "アビリティを" & .Experience & "個獲得する"
                            Case TrophyType.RecipesAcquired
                                result = "モンスターレシピを" & .Experience & "種類獲得する"
                            Case TrophyType.TechniquesAcquired
                                result = "技を" & .Experience & "種類獲得する"
                            Case TrophyType.ExploreUnlock
                                result = Globals.Monsters.GetResearchName(.Experience) & "を探索できるようにする"
                            Case TrophyType.MonstersCreated
                                result = "モンスターを" & .Experience & "回作成する"
                        End Select
                    Else
                        result = "不明"
                    End If
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Keyed lookup, so the id must exist. The message joins the number and name with a backslash.
    ''' For ExploreUnlock the placeholder "area" in the name is replaced with the research name for
    ''' Experience.
    ''' </summary>
    Private Function FormatTrophyMessage(ByVal trophyId As Integer) As String
        Dim trophy As SaveRecord = DirectCast(trophyDefinitions("ID" & trophyId), SaveRecord)
        Dim result As String
        If trophy.Level = TrophyType.ExploreUnlock Then
            result = "トロフィNo" & trophyId & "を獲得\" & trophy.RecordName.Replace("area", Globals.Monsters.GetResearchName(trophy.Experience))
        Else
            result = "トロフィNo" & trophyId & "を獲得\" & trophy.RecordName
        End If
        Return result
    End Function

    ''' <summary>
    ''' Linear scan by RecordId that returns 0 when no trophy matches, unlike FormatTrophyMessage,
    ''' which throws on a missing key.
    ''' </summary>
    Public Function GetTrophyValue(ByVal trophyId As Integer, ByVal field As SaveRecord.RecordField) As Integer
        Dim trophy As SaveRecord
        Dim result As Integer = 0

        For Each trophy In trophyDefinitions
            With trophy
                If (.RecordId = trophyId) Then
                    result = .GetField(field)
                    Exit For
                End If
            End With
        Next
        Return result
    End Function


    ''' <summary>
    ''' One five-column row per trophy. An unearned trophy keeps only its id in columns 0 and 4,
    ''' with name, date and timestamp blank. The earned date is the turn stored in Value, formatted
    ''' by FormatDate.
    ''' </summary>
    Public Function GetTrophyRows() As System.Collections.ArrayList
        Dim trophy As SaveRecord
        Dim row As SortableRow
        Dim result As New System.Collections.ArrayList

        For Each trophy In trophyDefinitions
            With trophy
                row = New SortableRow(4)
                row.SetText(0, .RecordId)
                If .IsActive = True Then
                    row.SetText(1, .RecordName)
                    If .Level = TrophyType.ExploreUnlock Then
                        row.SetText(1, .RecordName.Replace("area", Globals.Monsters.GetResearchName(.Experience)))
                    End If
                    row.SetText(2, FormatDate(.Value))
                    row.SetText(3, .TimestampText)
                Else
                    row.SetText(1, "")
                    row.SetText(2, "")
                    row.SetText(3, "")
                End If
                row.SetText(4, .RecordId)
            End With
            result.Add(row)
            row = Nothing
        Next

        Return result
    End Function
    '----------------------------------------------Ability-----------------------------------------------

    Public Function GetPerkName(ByVal perkId As Integer) As String
        Dim perk As ItemRecord
        perk = DirectCast(abilityDefinitions("ID" & perkId), ItemRecord)

        Return perk.Name
    End Function

    Public Function GetPerkValue(ByVal perkId As Integer, ByVal field As ItemRecord.RecordField) As Integer
        Dim perk As ItemRecord
        perk = DirectCast(abilityDefinitions("ID" & perkId), ItemRecord)

        Return perk.GetField(field)
    End Function

    Public Sub ActivatePerk(ByVal perkId As Integer)
        Dim perk As ItemRecord
        perk = DirectCast(abilityDefinitions("ID" & perkId), ItemRecord)

        perk.Enable()
    End Sub

    Public Function IsPerkActive(ByVal perkId As Integer) As Boolean
        Dim perk As ItemRecord
        perk = DirectCast(abilityDefinitions("ID" & perkId), ItemRecord)

        Return perk.IsEnabled

    End Function

    ''' <summary>
    ''' Picks the effect text by the perk's Rank grade, with Cost as the amount shown. Grade1 text
    ''' varies by Cost (1, 2, anything else) and Grade2 text by Id (4, 5, anything else). Unknown
    ''' grades give an empty string.
    ''' </summary>
    Public Function GetPerkEffect(ByVal perkId As Integer) As String
        Dim perk As ItemRecord
        perk = DirectCast(abilityDefinitions("ID" & perkId), ItemRecord)

        Dim result As String
        With perk
            Select Case perk.Rank
                Case ItemRecord.Grade.Grade1
                    If .Cost = 1 Then
                        result = "相手モンスターの所有技が一つわかる"
                    ElseIf .Cost = 2 Then
                        result = "相手モンスターの所有技が三つわかる"
                    Else
                        result = "相手モンスターの所有技が全てわかる"
                    End If
                Case ItemRecord.Grade.Grade2
                    If .Id = 4 Then
                        result = "相手モンスターのステータスが二つわかる"
                    ElseIf .Id = 5 Then
                        result = "相手モンスターのステータスが四つわかる"
                    Else
                        result = "相手モンスターのステータスが全てわかる"
                    End If
                Case ItemRecord.Grade.Grade3
                    result = "特訓部屋での成功率アップ +" & .Cost
                Case ItemRecord.Grade.Grade4
                    result = "道場での成功率アップ +" & .Cost
                Case ItemRecord.Grade.Grade5
                    result = "モンスターの信頼アップ +" & .Cost
                Case ItemRecord.Grade.Grade6
                    result = "フロア建設、施設維持費" & .Cost & "%削減"
                Case ItemRecord.Grade.Grade7
                    result = "モンスター愛情アップ +" & .Cost
                Case ItemRecord.Grade.Grade8
                    result = "マテリアル研究効果アップ +" & .Cost
                Case ItemRecord.Grade.Grade9
                    result = "モンスター成長速度アップ +" & .Cost
                Case ItemRecord.Grade.Grade10
                    result = "訓練部屋での経験値アップ +" & .Cost
                Case ItemRecord.Grade.Grade11
                    result = "モンスターの寿命がわかる"
                Case ItemRecord.Grade.Grade12
                    result = "モンスターの最大能力がわかる"
                Case ItemRecord.Grade.Grade13
                    result = "モンスターの成長率がわかる"
                Case Else
                    result = ""
            End Select
        End With

        Return result
    End Function

    ''' <summary>
    ''' Adds the Cost of every enabled perk of one grade. For Grade6 the sum is the discount
    ''' percentage used by GetCraftCost and GetBuildCost, so enabled perks costing 5 and 10 give 15.
    ''' </summary>
    Public Function SumPerkValues(ByVal grade As ItemRecord.Grade) As Integer
        Dim result As Integer = 0
        Dim perk As ItemRecord
        For Each perk In abilityDefinitions
            With perk
                If .Rank = grade AndAlso .IsEnabled = True Then
                    result += .Cost
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Lists perks not yet enabled whose prerequisite, the perk id in Score, is 0 or already
    ''' active. The Level column turns red when it exceeds the current ability points.
    ''' </summary>
    Public Function GetAvailablePerkRows() As System.Collections.ArrayList
        Dim perk As ItemRecord
        Dim row As SortableRow
        Dim result As New System.Collections.ArrayList

        For Each perk In abilityDefinitions
            With perk
                ' IsPerkActive does a keyed lookup, so a nonzero Score must be an existing perk
                ' id.
                If .Score = 0 OrElse IsPerkActive(.Score) Then
                    If .IsEnabled = False Then
                        row = New SortableRow(4)
                        row.SetText(0, 0)
                        row.SetText(1, .Name)
                        row.SetText(2, .Level)
                        If .Level > Me.GetAbility Then
                            row.SetAlternate(2, "ff0000")
                        End If
                        row.SetText(3, Me.GetPerkEffect(.Id))
                        row.SetText(4, .Id)
                        result.Add(row)
                        row = Nothing
                    End If
                End If
            End With
        Next

        Return result
    End Function

    Public Function GetActivePerkRows() As System.Collections.ArrayList
        Dim perk As ItemRecord
        Dim row As SortableRow
        Dim result As New System.Collections.ArrayList

        For Each perk In abilityDefinitions
            With perk
                If .IsEnabled = True Then
                    row = New SortableRow(2)
                    row.SetText(0, .Name)
                    row.SetText(1, GetPerkEffect(.Id))
                    row.SetText(2, .Id)
                    result.Add(row)
                    row = Nothing
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Used by AbilitiesAcquired trophies as the number of acquired perks.
    ''' </summary>
    Public Function CountActivePerks() As Integer
        Dim perk As ItemRecord
        Dim result As Integer = 0

        For Each perk In abilityDefinitions
            With perk
                If .IsEnabled = True Then
                    result += 1
                End If
            End With
        Next

        Return result
    End Function

    '----------------------------------------------Memo Monster-----------------------------------------------
    'ある画面用
    Public Function GetTrainingResults(ByVal monsterId As Integer) As System.Collections.ArrayList
        ' Lists judge memos for one monster: the date from Value3 and the tournament name from
        ' Value2. The rank is that tournament's Value1 minus one, and Value4 gives the losing
        ' round, with 0 shown blank. Value2 must be an existing tournament id.
        Dim judge As GridRecord
        Dim row As SortableRow
        Dim result As New System.Collections.ArrayList

        For Each judge In judgeMemos
            With judge
                If .Value1 = monsterId Then
                    row = New SortableRow(3)
                    row.SetText(0, Me.FormatDate(.Value3))
                    row.SetText(1, Me.GetTournamentName(.Value2))
                    row(2) = Me.GetTournamentValue(.Value2, ProgressRecord.ProgressSlot.Value1) - 1

                    If .Value4 = 0 Then
                        row.SetText(3, "")
                    Else
                        row.SetText(3, .Value4 & "回戦敗退")
                    End If
                    result.Add(row)
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Returns 13 strings. Slots 0–6 come from the first monster memo with the id. Race memos for
    ''' that monster then fill one slot each from slot 7 on, so slots 7–12 hold up to six race
    ''' entries. Unfilled slots stay Nothing, and an unknown id leaves slots 0–6 Nothing.
    ''' </summary>
    Public Function GetMonsterDetails(ByVal monsterId As Integer) As String()
        Dim result(12) As String
        Dim monster As ConfigRecord
        Dim race As Viewport
        For Each monster In monsterMemos
            With monster
                If .Id = monsterId Then
                    result(0) = Globals.Items.GetCreatureName(.Value12)
                    result(1) = "誕生 : " & Me.FormatDate(.Value9)
                    result(2) = "死亡 : " & Me.FormatDate(.Value10)
                    result(3) = "性格 : " & Globals.Items.GetTraitName(.Value15)
                    result(4) = "成長 : " & Globals.Items.GetSpeciesLongName(.Value18)
                    result(5) = "信頼 : " & .Value17
                    result(6) = "愛情 : " & .Value16
                    Exit For
                End If
            End With
        Next

        Dim raceCount As Integer = 0
        For Each race In raceMemos
            With race
                If .Left = monsterId Then
                    result(raceCount + 7) = Globals.Items.GetSkillNote(.Top) & "/" & .Width
                    raceCount += 1
                End If
            End With
        Next

        GetMonsterDetails = result
    End Function

    ''' <summary>
    ''' One twelve-column row per monster memo; column 1 stores Value11 minus one, and columns 5 and
    ''' 6 take Value4 and Value3 in that order.
    ''' </summary>
    Public Function GetMonsterRows() As System.Collections.ArrayList
        Dim monster As ConfigRecord
        Dim row As SortableRow
        Dim result As New System.Collections.ArrayList

        For Each monster In monsterMemos
            With monster
                row = New SortableRow(11)
                row.SetText(0, .Label)
                row(1) = .Value11 - 1
                row.SetText(2, .Value13)
                row.SetText(3, .Value1)
                row.SetText(4, .Value2)
                row.SetText(5, .Value4)
                row.SetText(6, .Value3)
                row.SetText(7, .Value5)
                row.SetText(8, .Value6)
                row.SetText(9, .Value7)
                row.SetText(10, .Value8)
                row.SetText(11, .Id)
            End With
            result.Add(row)
            row = Nothing
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the smallest id from 1 to 10000 not used by any monster memo, or 0 when all are
    ''' taken; with ids 1, 2 and 4 present it returns 3. Each candidate rescans the whole list, so
    ''' the cost grows with the square of the count.
    ''' </summary>
    Public Function NextFreeMonsterId() As Integer
        Dim monster As ConfigRecord
        Dim isUsed As Boolean = False
        Dim result As Integer = 0
        isUsed = False

        For i As Integer = 1 To 10000

            isUsed = False
            For Each monster In monsterMemos
                With monster
                    If .Id = i Then
                        isUsed = True
                        Exit For
                    End If

                End With
            Next
            If isUsed = False Then
                result = i
                Exit For

            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Appends without checking the id; ids taken from NextFreeMonsterId keep them unique.
    ''' </summary>
    Public Sub AddMonster(ByVal monster As ConfigRecord)
        Me.monsterMemos.Add(monster)
    End Sub

    '----------------------------------------------Memo Race-----------------------------------------------
    Public Sub AddMonsterRecord(ByVal monsterId As Integer, ByVal raceId As Integer, ByVal place As Integer, ByVal turn As Integer)
        ' The race memo reuses Viewport fields: Left is the monster id, Top the race id, Width the
        ' place and Height the turn. GetMonsterDetails reads Left, Top and Width back.
        Dim race As New Viewport
        With race
            .Left = monsterId
            .Top = raceId
            .Width = place
            .Height = turn
        End With

        Me.raceMemos.Add(race)
    End Sub
    Public Sub AddTraining(ByVal monsterId As Integer, ByVal tournamentId As Integer, ByVal turn As Integer, ByVal round As Integer)
        ' Judge memo fields Value1–Value4 hold monster id, tournament id, turn and round, in the
        ' order GetTrainingResults reads them.
        Dim judge As New GridRecord
        With judge
            .Value1 = monsterId
            .Value2 = tournamentId
            .Value3 = turn
            .Value4 = round
        End With

        Me.judgeMemos.Add(judge)
    End Sub
    '----------------------------------------------塔-----------------------------------------------

    Public Function GetCraftCost() As Integer
        ' Sums the Thunder stat of each room that counts as running, then applies the Grade6 perk
        ' discount. Rooms whose Water stat is 1–5 run only while occupied, and 8 only when
        ' production exists for that facility. Rooms with 6, 9, 14, 15 or 16 always run, and other
        ' values cost nothing. Example: a total of 250 with a 10 percent discount gives Fix(250 *
        ' 0.9) = 225.
        Dim reduction As Integer
        Dim cost As Integer = 0
        Dim facility As SessionData
        Dim isRunning As Boolean
        For Each facility In towerRooms
            With facility
                If .Energy > 0 Then
                    isRunning = False
                    ' The room's Energy is a material id, so every nonzero Energy must be a key in
                    ' bookDefinitions.
                    Select Case Me.GetMaterialStat(.Energy, MaterialInfo.Element.Water)
                        Case 1, 2, 3, 4, 5

                            If .Hunger > 0 Then
                                isRunning = True
                            End If
                        Case 6, 14, 15
                            isRunning = True
                        Case 8
                            If Globals.Monsters.HasProduction(.Morale) = True Then
                                isRunning = True
                            End If
                        Case 9
                            isRunning = True
                        Case 16
                            isRunning = True
                    End Select
                    If isRunning = True Then
                        cost += Me.GetMaterialStat(.Energy, MaterialInfo.Element.Thunder)
                    End If
                End If
            End With
        Next

        reduction = Me.SumPerkValues(ItemRecord.Grade.Grade6)
        If reduction > 0 Then
            cost = Fix(cost * ((100 - reduction) / 100))
        End If
        Return cost
    End Function

    ''' <summary>
    ''' Builds the production report for rooms of kinds 31–35. The amount grows with the floor's
    ''' level for the element: 7, 14 or 26 plus a random bonus from Helpers.NextRandom. isProduced
    ''' is changed only through the AdvanceProduction call. The header and details come back only
    ''' when that call reports production; otherwise the result is empty.
    ''' </summary>
    Public Function BuildMaterialCraftMessage() As String
        Dim element As Integer
        Dim isProduced As Boolean
        Dim level As Integer
        Dim details As String
        Dim result As String

        result = "塔で<color=#ff69b4>マテリアル</color>を作成しています"
        isProduced = False
        details = ""
        Dim amount As Integer
        Dim facility As SessionData
        For Each facility In towerRooms
            With facility
                Select Case .Energy
                    Case 31, 32, 33, 34, 35
                        element = Me.GetMaterialStat(.Energy, MaterialInfo.Element.Fire)
                        level = Me.CountFacilitySlots(.Fatigue, element)
                        Select Case level
                            Case 1
                                amount = 7 + Helpers.NextRandom(0, 3)
                            Case 2
                                amount = 14 + Helpers.NextRandom(1, 4)
                            Case 3
                                amount = 26 + Helpers.NextRandom(2, 6)
                        End Select

                        details = Helpers.AppendLine(details, Globals.Monsters.AdvanceProduction(.Morale, amount, isProduced))
                End Select
            End With
        Next

        If isProduced = False Then
            result = ""
        Else
            result = Helpers.AppendLine(result, details)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Adds up output of rooms of kinds 26–30 per element 0–4. Level 1 gives 5, level 2 gives 10
    ''' plus a random bonus and level 3 gives 20 plus a random bonus. Each total is then added to
    ''' its element gauge with one report line. CountFacilitySlots always returns 1–3, so amount is
    ''' always set.
    ''' </summary>
    Public Function CraftMaterials() As String
        Dim facility As SessionData
        Dim material As MaterialInfo
        Dim level As Integer
        Dim result As String = ""
        Dim amount As Integer
        Dim totals(4) As Integer
        For Each facility In towerRooms
            With facility
                Select Case .Energy
                    Case 26, 27, 28, 29, 30
                        material = DirectCast(bookDefinitions("ID" & .Energy), MaterialInfo)
                        level = Me.CountFacilitySlots(.Fatigue, material.Rarity)
                        Select Case level
                            Case 1
                                amount = 5
                            Case 2
                                amount = 10 + Helpers.NextRandom(1, 3)
                            Case 3
                                amount = 20 + Helpers.NextRandom(3, 6)
                        End Select
                        ' Rarity indexes totals, so it must lie in 0–4.
                        totals(material.Rarity) += amount
                End Select
            End With
        Next
        Dim i As Integer

        For i = 0 To 4
            If totals(i) > 0 Then
                result = Helpers.AppendLine(result, Globals.Monsters.GetElementName(i) & "素材を" & totals(i) & "個、塔で作成しました")
                Globals.Monsters.AddGauge(i, totals(i))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Marks the facility as occupied by the monster and, when reserve is True, also reserved for
    ''' it; the facility id must exist.
    ''' </summary>
    Public Sub SetFacilityUses(ByVal facilityId As Integer, ByVal monsterId As Integer, Optional ByVal reserve As Boolean = False)
        Dim facility As SessionData
        facility = DirectCast(towerRooms("ID" & facilityId), SessionData)

        With facility
            .Hunger = monsterId
            If reserve = True Then
                .Sleep = monsterId
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns the facility id (Morale) of the first room occupied by the monster, or 0 when it
    ''' holds none.
    ''' </summary>
    Public Function FindFacilityByUse(ByVal monsterId As Integer) As Integer
        Dim facilityId As Integer = 0

        Dim facility As SessionData
        For Each facility In towerRooms
            With facility
                If .Hunger = monsterId Then
                    facilityId = .Morale
                    Exit For
                End If
            End With
        Next

        Return facilityId
    End Function
    ''' <summary>
    ''' Clears occupancy of one facility by id and, when asked, its reservation too.
    ''' </summary>
    Public Sub ClearFacilityUse(ByVal facilityId As Integer, Optional ByVal clearReservation As Boolean = False)
        Dim facility As SessionData
        facility = DirectCast(towerRooms("ID" & facilityId), SessionData)

        facility.Hunger = 0

        If clearReservation = True Then

            facility.Sleep = 0
        End If
    End Sub

    ''' <summary>
    ''' Clears occupancy of the first room held by the monster and returns that room's id. With
    ''' clearReservation it also clears that room's reservation. Returns 0 when the monster holds no
    ''' room.
    ''' </summary>
    Public Function TakeFacilityUse(ByVal monsterId As Integer, Optional ByVal clearReservation As Boolean = False) As Integer
        Dim facility As SessionData
        Dim facilityId As Integer = 0

        For Each facility In towerRooms
            With facility
                If .Hunger = monsterId Then
                    .Hunger = 0
                    facilityId = .Morale
                    If clearReservation = False Then Exit For

                    facility.Sleep = 0
                    Exit For
                End If
            End With
        Next

        Return facilityId
    End Function

    ''' <summary>
    ''' Unlike TakeFacilityUse, this scans every room. All reservations and occupancies of the
    ''' monster are cleared, and the returned id is the last occupied room found, or 0.
    ''' </summary>
    Public Function ReleaseFacility(ByVal monsterId As Integer) As Integer
        Dim facilityId As Integer = 0
        Dim facility As SessionData
        For Each facility In towerRooms
            With facility

                If .Sleep = monsterId Then
                    .Sleep = 0
                End If
                If .Hunger = monsterId Then
                    facilityId = .Morale
                    .Hunger = 0
                End If
            End With
        Next
        Return facilityId
    End Function
    ''' <summary>
    ''' Picks a free room (kind set, no occupant, no reservation) whose material element is 0 or the
    ''' monster's. Category 2 rooms win by higher level, and at equal level an element match beats a
    ''' neutral room. A category 16 room is only a fallback, taken while nothing has been chosen,
    ''' and any later category 2 room replaces it. Returns the facility id or 0.
    ''' </summary>
    Public Function FindBestFacility(ByVal monsterId As Integer) As Integer
        Dim element As Integer = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(monsterId, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength)
        Dim facilityId As Integer
        Dim material As MaterialInfo
        Dim level As Integer
        Dim bestLevel As Integer
        Dim bestKind As Integer
        Dim isMatch As Boolean = False
        Dim result As Integer = 0

        Dim facility As SessionData

        For Each facility In towerRooms
            With facility
                If .Energy > 0 AndAlso .Hunger = 0 AndAlso .Sleep = 0 Then
                    material = DirectCast(bookDefinitions("ID" & .Energy), MaterialInfo)
                    If material.Rarity = 0 OrElse material.Rarity = element Then
                        Select Case material.Category
                            Case 2
                                level = Me.CountFacilitySlots(.Fatigue, material.Rarity)
                                If level > bestLevel Then
                                    facilityId = .Morale
                                    bestLevel = level
                                    bestKind = 2
                                    If material.Rarity = element Then
                                        isMatch = True
                                    Else
                                        isMatch = False
                                    End If
                                ElseIf level = bestLevel AndAlso material.Rarity = element AndAlso isMatch = False Then

                                    facilityId = .Morale
                                    bestLevel = level
                                    isMatch = True
                                    bestKind = 2
                                ElseIf bestKind = 16 Then
                                    facilityId = .Morale
                                    bestLevel = level
                                    bestKind = 2
                                    If material.Rarity = element Then
                                        isMatch = True
                                    Else
                                        isMatch = False
                                    End If
                                End If
                            Case 16

                                If facilityId = 0 Then
                                    facilityId = .Morale
                                    bestLevel = 1
                                    bestKind = 16
                                End If

                        End Select
                    End If
                End If
            End With
        Next
        result = facilityId
        Return result


    End Function

    ''' <summary>
    ''' First honours a reservation: a room reserved by this monster that is empty or already holds
    ''' it. Otherwise free category 1 rooms are ranked exactly as FindBestFacility ranks category 2
    ''' rooms, with category 16 again as the fallback.
    ''' </summary>
    Public Function FindFacilityForUse(ByVal monsterId As Integer) As Integer
        Dim element As Integer = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(monsterId, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength)

        Dim facility As SessionData
        Dim level As Integer
        Dim material As MaterialInfo
        Dim facilityId As Integer
        Dim bestLevel As Integer
        Dim bestKind As Integer
        Dim isMatch As Boolean = False
        Dim result As Integer = 0
        For Each facility In towerRooms
            With facility
                If .Sleep = monsterId Then
                    If .Hunger = 0 OrElse .Hunger = monsterId Then
                        facilityId = .Morale
                        Exit For

                    End If
                End If
            End With
        Next

        If facilityId = 0 Then
            For Each facility In towerRooms

                With facility
                    If .Energy > 0 AndAlso .Hunger = 0 AndAlso .Sleep = 0 Then
                        material = DirectCast(bookDefinitions("ID" & .Energy), MaterialInfo)
                        If material.Rarity = 0 OrElse material.Rarity = element Then
                            Select Case material.Category
                                Case 1
                                    level = Me.CountFacilitySlots(.Fatigue, material.Rarity)
                                    If level > bestLevel Then
                                        facilityId = .Morale
                                        bestLevel = level
                                        bestKind = 1
                                        If material.Rarity = element Then
                                            isMatch = True
                                        Else
                                            isMatch = False
                                        End If
                                    ElseIf level = bestLevel AndAlso material.Rarity = element AndAlso isMatch = False Then

                                        facilityId = .Morale
                                        bestLevel = level
                                        isMatch = True
                                        bestKind = 1
                                    ElseIf bestKind = 16 Then
                                        facilityId = .Morale
                                        bestLevel = level
                                        bestKind = 1
                                        If material.Rarity = element Then
                                            isMatch = True
                                        Else
                                            isMatch = False
                                        End If
                                    End If
                                Case 16
                                    If facilityId = 0 Then
                                        facilityId = .Morale
                                        bestLevel = 1
                                        bestKind = 16
                                    End If
                            End Select
                        End If
                    End If
                End With
            Next
        End If

        result = facilityId
        Return result

    End Function
    Public Function GetMaterialName(ByVal materialId As Integer) As String
        Dim material As MaterialInfo
        material = DirectCast(bookDefinitions("ID" & materialId), MaterialInfo)

        Return material.Name

    End Function

    Public Function GetMaterialStat(ByVal materialId As Integer, ByVal field As MaterialInfo.Element) As Integer
        Dim material As MaterialInfo
        material = DirectCast(bookDefinitions("ID" & materialId), MaterialInfo)

        Return material.GetField(field)
    End Function
    ''' <summary>
    ''' Finds the room at floor and slot and reads a field of its material. The room's value from
    ''' GetFacilityStat for ActionType.Combat serves as the material id. Returns 0 when no room
    ''' exists there.
    ''' </summary>
    Public Function GetMaterialStatForKind(ByVal floor As Integer, ByVal slot As Integer, ByVal field As MaterialInfo.Element) As Integer
        Dim result As Integer

        Dim facilityId As Integer = Me.FindFacilityId(floor, slot)
        If facilityId > 0 Then
            Dim material As MaterialInfo
            material = DirectCast(bookDefinitions("ID" & Me.GetFacilityStat(facilityId, SessionData.ActionType.Combat)), MaterialInfo)
            result = material.GetField(field)
        Else
            result = 0

        End If
        Return result
    End Function

    ''' <summary>
    ''' Adds one floor: the tower counter goes up first, then five rooms are created for slots 1–5
    ''' with fresh ids. From an empty tower the first call makes floor 1 with ids 1–5 and the second
    ''' makes floor 2 with ids 6–10.
    ''' </summary>
    Public Sub CreateFacilities()
        Me.towerCounter.Advance(1)

        Dim facility As SessionData
        Dim slot As Integer
        For slot = 1 To 5
            facility = New SessionData
            With facility
                .Fatigue = Me.towerCounter.ReadValue()
                .Focus = slot
                .Morale = Me.NextFreeFacilityId()
            End With
            ' Adding a key that already exists throws, so ids must come from NextFreeFacilityId.
            towerRooms.Add(facility, "ID" & facility.Morale)
        Next
    End Sub
    Public Function GetFloorCount() As Integer
        Return Me.towerCounter.ReadValue()
    End Function
    ''' <summary>
    ''' Costs 2000 per existing floor beyond the first, less the Grade6 perk discount: with 3 floors
    ''' and 10 percent, (3 - 1) * 2000 = 4000 becomes 3600. The division yields a Double that is
    ''' converted back to Integer on assignment.
    ''' </summary>
    Public Function GetBuildCost() As Integer
        Dim reduction As Integer = Me.SumPerkValues(ItemRecord.Grade.Grade6)
        Dim result As Integer = (Me.towerCounter.ReadValue - 1) * 2000
        If reduction > 0 Then
            result = result * (100 - reduction) / 100
        End If
        Return result
    End Function

    Public Function GetFacilityStat(ByVal facilityId As Integer, ByVal field As SessionData.ActionType) As Integer
        Dim facility As SessionData
        facility = DirectCast(towerRooms("ID" & facilityId), SessionData)

        Return facility.GetField(field)
    End Function

    ''' <summary>
    ''' Same search as FindFacilityByUse: first occupied room's id, or 0.
    ''' </summary>
    Public Function GetFacilityIdByUse(ByVal monsterId As Integer) As Integer
        Dim facilityId As Integer = 0
        Dim facility As SessionData
        For Each facility In towerRooms
            With facility
                If .Hunger = monsterId Then
                    facilityId = .Morale
                    Exit For
                End If
            End With
        Next
        Return facilityId
    End Function

    ''' <summary>
    ''' Maps floor and slot to the facility id, or 0 when no room has them.
    ''' </summary>
    Public Function FindFacilityId(ByVal floor As Integer, ByVal slot As Integer) As Integer
        Dim result As Integer = 0
        Dim facility As SessionData
        For Each facility In towerRooms
            With facility
                If .Fatigue = floor AndAlso .Focus = slot Then
                    result = .Morale
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Sets the kind of the first room at floor and slot; does nothing when no such room exists.
    ''' </summary>
    Public Sub SetFacilityKind(ByVal floor As Integer, ByVal slot As Integer, ByVal kind As Integer)
        Dim facility As SessionData
        For Each facility In towerRooms
            With facility
                If .Fatigue = floor AndAlso .Focus = slot Then
                    .Energy = kind
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Empties the room's kind and occupant but keeps its reservation in Sleep.
    ''' </summary>
    Public Sub ResetFacility(ByVal facilityId As Integer)
        Dim facility As SessionData
        facility = DirectCast(towerRooms("ID" & facilityId), SessionData)

        With facility
            .Energy = 0
            If .Hunger > 0 Then
                .Hunger = 0
            End If
        End With
    End Sub

    ''' <summary>
    ''' Describes a room category for an element. Categories 1–3 change their wording when element
    ''' is nonzero, and categories 7 and 10–13 have empty text.
    ''' </summary>
    Public Function GetFacilityDescription(ByVal kind As Integer, ByVal element As Integer) As String
        Dim result As String

        Select Case kind
            Case 1
                result = "モンスターの疲労を取る"
                If element > 0 Then
                    result = Globals.Monsters.GetElementName(element) & "モンスター専用個室"
                End If
            Case 2
                result = "モンスターが早く活動できる部屋"
                If element > 0 Then
                    result = Globals.Monsters.GetElementName(element) & "モンスター専用育成部屋"
                End If
            Case 3
                If element = 0 Then
                    result = "モンスターの訓練部屋"
                Else
                    result = Globals.Monsters.GetElementName(element) & "モンスター専用訓練部屋"
                End If

            Case 4
                result = Globals.Monsters.GetElementName(element) & "の技を覚える"
            Case 5
                result = Globals.Monsters.GetElementName(element) & "の技回数を増やす"
            Case 6
                result = Globals.Monsters.GetElementName(element) & "の素材を集める"
            Case 7
                result = ""
            Case 8
                result = "研究済み" & Globals.Monsters.GetElementName(element) & "のマテリアルを作成する"
            Case 9
                result = "そのフロアの" & Globals.Monsters.GetElementName(element) & "の部屋のLv+1"
            Case 10
                result = ""
            Case 11
                result = ""
            Case 12
                result = ""
            Case 13
                result = ""
            Case 14
                result = "装備アイテムの保管数+" & BaseLimitSmall
            Case 15
                result = "マテリアルを保管数+" & BaseLimitLarge
            Case 16
                result = "居住スペース"
            Case Else
                result = ""
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Lists buildable room materials for a floor. A neutral material (element 0) is always
    ''' offered. An element material is offered when it matches the floor's element, or when the
    ''' floor has none yet. The exception is a neighbouring floor holding the paired element: 1 is
    ''' blocked by 2 above, 2 by 1 below, 3 by 4 above and 4 by 3 below. Category 16 is never
    ''' offered, and the cost column turns red when the element gauge is below Value.
    ''' </summary>
    Public Function GetFacilityRows(ByVal floor As Integer) As System.Collections.ArrayList
        Dim floorElement As Integer = Me.GetFacilityLevelBonus(floor)
        Dim isAvailable As Boolean = False
        Dim material As MaterialInfo
        Dim row As SortableRow
        Dim previousElement As Integer
        Dim nextElement As Integer
        Dim result As System.Collections.ArrayList
        ' The top floor has no floor above it, so its next element is 0.
        If floor < Me.GetFloorCount Then
            nextElement = Me.GetFacilityLevelBonus(floor + 1)
        Else
            nextElement = 0
        End If

        ' Floor 2 treats the floor below as neutral, so floor 1's rooms never block choices on
        ' floor 2.
        If floor = 2 Then
            previousElement = 0
        Else
            previousElement = Me.GetFacilityLevelBonus(floor - 1)
        End If


        result = New System.Collections.ArrayList
        For Each material In bookDefinitions
            With material
                isAvailable = False

                Select Case .Rarity
                    Case 0
                        isAvailable = True
                    Case 1
                        If floorElement = .Rarity Then
                            isAvailable = True
                        ElseIf floorElement = 0 Then
                            isAvailable = True
                            If nextElement = 2 Then
                                isAvailable = False
                            End If
                        End If
                    Case 2
                        If floorElement = .Rarity Then
                            isAvailable = True
                        ElseIf floorElement = 0 Then
                            isAvailable = True
                            If previousElement = 1 Then
                                isAvailable = False
                            End If
                        End If
                    Case 3
                        If floorElement = .Rarity Then
                            isAvailable = True
                        ElseIf floorElement = 0 Then
                            isAvailable = True
                            If nextElement = 4 Then
                                isAvailable = False
                            End If
                        End If
                    Case 4
                        If floorElement = .Rarity Then
                            isAvailable = True
                        ElseIf floorElement = 0 Then
                            isAvailable = True
                            If previousElement = 3 Then
                                isAvailable = False
                            End If
                        End If
                End Select

                If .Category = 16 Then
                    isAvailable = False
                End If

                If isAvailable = True Then
                    row = New SortableRow(6)
                    row.SetText(0, 0)
                    row.SetText(1, .Name)
                    row(2) = .Rarity
                    row.SetText(3, .Value)
                    If Globals.Monsters.GetGaugeValue(.Rarity) < .Value Then
                        row.SetAlternate(3, "ff0000")
                    End If
                    row.SetText(4, .Level)

                    row.SetText(5, Me.GetFacilityDescription(.Category, .Rarity))
                    row.SetText(6, .Id)

                    result.Add(row)
                    row = Nothing
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Returns the element of the first room on the floor whose material has a nonzero element. A
    ''' floor of only neutral or empty rooms gives 0. The result is an Object holding an Integer.
    ''' </summary>
    Public Function GetFacilityLevelBonus(ByVal floor As Integer) As Object
        Dim material As MaterialInfo
        Dim result As Object
        result = 0
        Dim facility As SessionData
        For Each facility In towerRooms
            With facility
                If .Fatigue = floor AndAlso .Energy > 0 Then
                    material = DirectCast(bookDefinitions("ID" & .Energy), MaterialInfo)
                    If material.Rarity > 0 Then
                        result = material.Rarity
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Level for an element on a floor: 1 plus one for each category 9 room there with that
    ''' element, capped at 3. Two such rooms give 3, and five still give 3.
    ''' </summary>
    Public Function CountFacilitySlots(ByVal floor As Integer, ByVal element As Integer) As Integer
        Dim result As Integer = 1

        Dim facility As SessionData
        Dim material As MaterialInfo
        For Each facility In towerRooms
            With facility
                If .Fatigue = floor AndAlso .Energy > 0 Then
                    material = DirectCast(bookDefinitions("ID" & .Energy), MaterialInfo)
                    If material.Rarity = element AndAlso material.Category = 9 Then result += 1
                End If
            End With
        Next
        If result > 3 Then result = 3
        Return result
    End Function

    ''' <summary>
    ''' 10 plus 10 per room of kind 41 anywhere in the tower; two such rooms give 30.
    ''' </summary>
    Public Function GetRoomLimit() As Integer
        Dim result As Integer = BaseLimitSmall
        Dim facility As SessionData
        For Each facility In towerRooms
            With facility
                If .Energy = 41 Then
                    result += BaseLimitSmall
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetRoomLimitLarge() As Integer
        Dim result As Integer = BaseLimitLarge
        Dim facility As SessionData
        For Each facility In towerRooms
            With facility
                If .Energy = 42 Then
                    result += BaseLimitLarge
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the smallest unused facility id from 1 to 350, or 0 when all are used; 350 ids cover
    ''' 70 five-room floors.
    ''' </summary>
    Private Function NextFreeFacilityId() As Integer
        Dim isUsed As Boolean = False
        Dim result As Integer = 0
        Dim facility As SessionData
        isUsed = False

        For i As Integer = 1 To 350

            isUsed = False
            For Each facility In towerRooms
                With facility
                    If .Morale = i Then
                        isUsed = True
                        Exit For
                    End If
                End With
            Next
            If isUsed = False Then
                result = i
                Exit For

            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' color indexes ticketCounters directly, so values outside 0–6 throw.
    ''' </summary>
    Public Function GetTicketCount(ByVal color As TicketColor) As Integer
        Return ticketCounters(color).ReadValue
    End Function
    ''' <summary>
    ''' Adds amount through Advance rather than overwriting; AdjustTicket subtracts through Retreat.
    ''' </summary>
    Public Sub SetTicket(ByVal color As TicketColor, ByVal amount As Integer)
        ticketCounters(color).Advance(amount)
    End Sub
    Public Sub AdjustTicket(ByVal color As TicketColor, ByVal amount As Integer)
        ticketCounters(color).Retreat(amount)
    End Sub
    '----------------------------------------------Material-----------------------------------------------

    '----------------------------------------------Costume-----------------------------------------------

    Public Function GetTicketStat(ByVal costumeId As Integer, ByVal field As StatDefinition.StatField) As Integer
        ' Keyed lookup into the costume definitions by StatId.
        Dim costume As StatDefinition
        costume = DirectCast(costumeDefinitions("ID" & costumeId), StatDefinition)

        Return costume.GetValue(field)
    End Function


    ''' <summary>
    ''' Builds the exchange list from costume definitions. ValueA picks the type, ValueB the ticket
    ''' color and ValueC the count, shown red when HasEnoughTickets fails. For ValueA 2 the
    ''' placeholder "value" in the name is replaced by ValueE. ValueA 5 and 6 need the skill in
    ''' ValueD, 3 needs its slot occupant and 4 needs spare facility capacity; other types always
    ''' show. FillResearchCostList then receives the same list.
    ''' </summary>
    Public Function GetTicketRows() As System.Collections.ArrayList
        Dim costume As StatDefinition
        Dim row As SortableRow
        Dim isVisible As Boolean = False
        Dim result As New System.Collections.ArrayList

        For Each costume In costumeDefinitions
            isVisible = False
            With costume
                row = New SortableRow(3)
                row.SetText(0, 0)
                If .ValueA = 2 Then
                    row.SetText(1, .StatName.Replace("value", .ValueE))
                Else
                    row.SetText(1, .StatName)
                End If

                row.SetText(2, Me.GetTicketName(.ValueB) & " * " & .ValueC)
                If Me.HasEnoughTickets(.ValueB, .ValueC) = False Then
                    row.SetAlternate(2, "ff0000")
                End If

                row.SetText(3, .StatId)

                Select Case .ValueA
                    Case 5, 6
                        isVisible = Globals.Items.HasAvailableSkill(.ValueD)
                    Case 3
                        isVisible = Globals.Items.HasSlotOccupant(.ValueD)
                    Case 4
                        If Globals.Monsters.GetFacilityCount < Globals.Monsters.GetFacilityCapacity Then isVisible = True
                    Case Else
                        isVisible = True
                End Select

                If isVisible = True Then
                    result.Add(row)
                End If
                row = Nothing
            End With
        Next

        Globals.Monsters.FillResearchCostList(result)

        Return result

    End Function
    ''' <summary>
    ''' True when the count of that color is at least amount.
    ''' </summary>
    Public Function HasEnoughTickets(ByVal color As TicketColor, ByVal amount As Integer) As Boolean
        Dim result = False
        If ticketCounters(color).ReadValue >= amount Then result = True


        Return result
    End Function
    Public Function GetTicketName(ByVal color As TicketColor) As String
        Dim result As String
        Select Case color
            Case TicketColor.Black
                result = BlackTicketName
            Case TicketColor.Gold
                result = GoldTicketName
            Case TicketColor.Silver
                result = SilverTicketName
            Case TicketColor.Pink
                result = PinkTicketName
            Case TicketColor.Blue
                result = BlueTicketName
            Case TicketColor.Yellow
                result = YellowTicketName
            Case Else
                result = ""
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Spends ability points through Retreat; AddFame adds them through Advance.
    ''' </summary>
    Public Sub SetAbility(ByVal amount As Integer)
        abilityCounter.Retreat(amount)
    End Sub
    '大会優勝で得るアビリティポイント
    Public Sub AddFame(ByVal amount As Integer)
        abilityCounter.Advance(amount)
    End Sub
    Public Function GetAbility() As Integer
        Return Me.abilityCounter.ReadValue
    End Function


    Public ReadOnly Property SaveName() As String
        Get
            Return Me.saveNameText
        End Get
    End Property
    ''' <summary>
    ''' Year 1 covers turns 0–47.
    ''' </summary>
    Public ReadOnly Property Year() As Integer
        Get
            Return Me.turnCounter.ReadValue \ 48 + 1
        End Get
    End Property
    ''' <summary>
    ''' Month 1–12, four turns each; turn 53 is month 2.
    ''' </summary>
    Public ReadOnly Property Month() As Integer
        Get
            Return (Me.turnCounter.ReadValue Mod 48) \ 4 + 1
        End Get
    End Property
    Public ReadOnly Property Week() As Integer
        Get
            Return Me.turnCounter.ReadValue Mod 4 + 1
        End Get
    End Property
    Public ReadOnly Property TurnIndex() As Integer
        Get
            Return Me.turnCounter.ReadValue
        End Get
    End Property
    Public ReadOnly Property Seed() As Integer
        Get
            Return seedCounter.ReadValue
        End Get
    End Property
    Public ReadOnly Property Money() As Integer
        Get
            Return Me.moneyCounter.ReadValue
        End Get
    End Property
    ''' <summary>
    ''' Adds to money through Advance, with the counter's Maximum set to 9999999; AdjustMoney
    ''' subtracts.
    ''' </summary>
    Public Sub SetMoney(ByVal amount As Integer)
        Me.moneyCounter.Advance(amount)
    End Sub
    Public Sub AdjustMoney(ByVal amount As Integer)
        Me.moneyCounter.Retreat(amount)
    End Sub
    ''' <summary>
    ''' Advances the turn by one and draws a new seed from Helpers.NextRandom(1, 100).
    ''' </summary>
    Public Sub ResetTurnAndSeed()
        Me.turnCounter.Advance(1)
        Me.seedCounter.WriteValue(Helpers.NextRandom(1, 100))

    End Sub

    ''' <summary>
    ''' Resets all changing state but keeps the definition tables. Tickets go to 0, perks are
    ''' disabled, all rooms are removed, trophies and tournaments are reset and the history lists
    ''' are emptied. Counters other than tickets are left to the caller, and lastWriteTime restarts
    ''' play-time accounting.
    ''' </summary>
    Private Sub ClearState()

        lastWriteTime = Now

        ' Includes index 0, which the save format never writes.
        For i As Integer = 0 To 6
            ticketCounters(i).WriteValue(0)
        Next

        Dim perk As ItemRecord
        For Each perk In abilityDefinitions
            perk.Disable()
        Next

        Dim facility As SessionData
        For Each facility In towerRooms
            towerRooms.Remove("ID" & facility.Morale)
        Next

        Dim trophy As SaveRecord
        For Each trophy In trophyDefinitions
            Call trophy.Reset()
        Next

        Dim tournament As ProgressRecord
        For Each tournament In contestDefinitions
            Call tournament.Reset()
        Next
        Me.pendingCount = 0
        Me.monsterMemos.Clear()
        Me.raceMemos.Clear()
        Me.judgeMemos.Clear()

    End Sub
    'データの初期化
    Public Sub StartNewGame(ByVal name As String)
        ' ClearState must come first, so the rooms are removed and the trophies reset before the
        ' floors are rebuilt and counters set.
        ClearState()

        saveNameText = name
        Me.playTime.Reset()

        Me.turnCounter.WriteValue(0)
        Me.moneyCounter.WriteValue(0)
        Me.abilityCounter.WriteValue(0)
        Me.towerCounter.WriteValue(0)
        Me.pointsCounter.WriteValue(0)

        ' Two calls make floors 1 and 2 with ten rooms, leaving GetFloorCount at 2.
        Me.CreateFacilities()
        Me.CreateFacilities()

        Dim slot As Integer
        For slot = 1 To 5
            ' Every slot of floor 1 becomes kind 43, while floor 2's rooms stay at kind 0.
            Me.SetFacilityKind(1, slot, 43)
        Next

        ' Money was just written as 0, so the Advance inside SetMoney leaves exactly 500.
        Me.SetMoney(500)
    End Sub


    ''' <summary>
    ''' Only the value 1 counts as unlocked; endingId must be 0 or 1.
    ''' </summary>
    Public Function IsEndingUnlocked(ByVal endingId As Integer) As Boolean
        Dim result As Boolean = False
        If Me.endingFlags(endingId).ReadValue = 1 Then result = True
        Return result
    End Function
    ''' <summary>
    ''' Writes 1 only while the flag is 0, so repeated calls change nothing.
    ''' </summary>
    Public Sub UnlockEnding(ByVal endingId As Integer)
        If Me.endingFlags(endingId).ReadValue = 0 Then Me.endingFlags(endingId).WriteValue(1)
    End Sub


    '----------------------------------------DB-----------------------------------------
    Public Sub ImportSection(ByVal section As Integer, ByRef data As String)
        ' Maps data section numbers to loaders, and other numbers are ignored. Each loader appends
        ' with keys, so importing a section twice throws at the first repeated id.
        Select Case section
            Case 1
                Me.LoadCostumes(data)
            Case 2
                Me.LoadBooks(data)
            Case 5
                Me.LoadContests(data)
            Case 9
                Me.LoadTrophies(data)
            Case 11
                Me.LoadAbilities(data)
            Case 21
                Me.LoadMaterialMemos(data)
        End Select
    End Sub

    '作成するべきデータをメンバ変数化
    Private Sub LoadMaterialMemos(ByVal data As String)


        Dim i As Integer
        ' CRLF is folded into CR before splitting, so CRLF and bare CR line ends give the same
        ' lines; a bare LF is not treated as a break.
        Dim text As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String = text.Split(CType(vbCr, Char))
        Dim memo As SlotRecord
        For i = 1 To lines.Count
            ' Blank lines, including the one after a trailing line break, are skipped.
            If lines(i - 1) <> "" Then
                memo = New SlotRecord
                memo.LoadFromText(lines(i - 1))
                ' The key is "ID" plus the parsed id, which every keyed lookup in this class
                ' rebuilds the same way.
                Me.materialMemos.Add(memo, "ID" & memo.Id)
                memo = Nothing
            End If
        Next

    End Sub

    Private Sub LoadCostumes(ByVal data As String)


        Dim i As Integer
        Dim text As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String = text.Split(CType(vbCr, Char))
        Dim costume As StatDefinition
        For i = 1 To lines.Count
            If lines(i - 1) <> "" Then
                costume = New StatDefinition
                costume.ParseFromString(lines(i - 1))
                ' Costumes are keyed by StatId rather than Id.
                Me.costumeDefinitions.Add(costume, "ID" & costume.StatId)
                costume = Nothing
            End If
        Next

    End Sub
    Private Sub LoadBooks(ByVal data As String)


        Dim i As Integer
        Dim text As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String = text.Split(CType(vbCr, Char))
        Dim material As MaterialInfo
        For i = 1 To lines.Count
            If lines(i - 1) <> "" Then
                material = New MaterialInfo
                material.Parse(lines(i - 1))
                Me.bookDefinitions.Add(material, "ID" & material.Id)
                material = Nothing
            End If
        Next

    End Sub
    Private Sub LoadContests(ByVal data As String)

        Dim i As Integer
        Dim text As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String = text.Split(CType(vbCr, Char))
        Dim tournament As ProgressRecord
        For i = 1 To lines.Count
            If lines(i - 1) <> "" Then
                tournament = New ProgressRecord
                tournament.LoadFromText(lines(i - 1))
                Me.contestDefinitions.Add(tournament, "ID" & tournament.Id)
                tournament = Nothing
            End If
        Next

    End Sub


    Private Sub LoadTrophies(ByVal data As String)

        Dim i As Integer
        Dim text As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String = text.Split(CType(vbCr, Char))
        Dim trophy As SaveRecord
        For i = 1 To lines.Count
            If lines(i - 1) <> "" Then
                trophy = New SaveRecord
                trophy.ParseLine(lines(i - 1))
                ' Trophies are keyed by RecordId, which LoadSaveData and GetTrophyDescription also
                ' match against.
                Me.trophyDefinitions.Add(trophy, "ID" & trophy.RecordId)
                trophy = Nothing
            End If
        Next
    End Sub
    Private Sub LoadAbilities(ByVal data As String)

        Dim i As Integer
        Dim text As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String = text.Split(CType(vbCr, Char))
        Dim perk As ItemRecord
        For i = 1 To lines.Count
            If lines(i - 1) <> "" Then
                perk = New ItemRecord
                perk.Parse(lines(i - 1))
                Me.abilityDefinitions.Add(perk, "ID" & perk.Id)
                perk = Nothing
            End If
        Next
    End Sub
    '-----------------------------------------PlayDataを書き込みたい------------------------------------
    Public Function GetStatusSummary() As String

        ' Builds the eight-field, backslash-separated save-slot summary. The fields are name, date
        ' with padded month, money, player count, floor count, current time, accumulated play time
        ' and assembly major.minor version. As a side effect, the seconds since lastWriteTime are
        ' added to playTime and lastWriteTime moves to Now, so each stretch of play is counted
        ' once.
        Dim assemblyInfo As System.Reflection.Assembly
        Dim version As System.Version
        assemblyInfo = System.Reflection.Assembly.GetExecutingAssembly
        version = assemblyInfo.GetName.Version

        Dim fields(7) As String
        fields(0) = saveNameText

        Dim monthValue As Integer
        monthValue = Me.Month
        ' Pads one-digit months the same way FormatDate does, giving for example 2年03月1週.
        If monthValue < 10 Then
            fields(1) = Me.Year & "年0" & monthValue & "月" & Me.Week & "週"
        Else
            fields(1) = Me.Year & "年" & monthValue & "月" & Me.Week & "週"
        End If
        fields(2) = Me.moneyCounter.ReadValue
        fields(3) = Globals.Items.GetPlayerCount
        fields(4) = towerCounter.ReadValue & "階"
        fields(5) = Now.ToString("yyyy/MM/dd HH:mm:ss")

        fields(6) = Me.playTime.AddSeconds(DateDiff(DateInterval.Second, Me.lastWriteTime, Now))
        fields(7) = version.Major & "." & version.Minor
        lastWriteTime = Now

        Dim result As String
        result = String.Join("\", fields)
        Return result
    End Function

    'Saveすべきデータを一つの文字列にまとめる
    Public Function GetSaveData() As String


        ' Writes 23 '/'-separated fields: 0 play time, 1 money, 2 turn, 3 ability, 4 floors, 5
        ' name, 6–11 tickets 1–6, 12 rooms, 13 trophies, 14 seed, 15 monsters, 16 races, 17
        ' judges, 18 tournaments, 19 points, 20–21 endings, 22 perks. Lists inside a field are
        ' joined with ':', so neither the name nor any record's text may contain '/' or ':'.
        Dim fields(22) As String
        fields(0) = Me.playTime.FormatTime()
        fields(1) = Me.moneyCounter.ReadValue
        fields(2) = Me.turnCounter.ReadValue
        fields(3) = Me.abilityCounter.ReadValue
        fields(4) = Me.towerCounter.ReadValue
        fields(5) = Me.saveNameText


        Dim result As String


        For i As Integer = 1 To 6
            fields(5 + i) = Me.ticketCounters(i).ReadValue
        Next
        Dim facility As SessionData
        For Each facility In towerRooms
            ' Each record adds a trailing ':', which RemoveLastChar trims after the loop.
            fields(12) &= facility.Serialize & ":"
        Next
        fields(12) = Helpers.RemoveLastChar(fields(12))
        Dim trophy As SaveRecord
        For Each trophy In trophyDefinitions
            fields(13) &= trophy.Serialize & ":"
        Next
        fields(13) = Helpers.RemoveLastChar(fields(13))

        fields(14) = Me.seedCounter.ReadValue

        Dim monster As ConfigRecord
        For Each monster In monsterMemos
            fields(15) &= monster.Serialize & ":"
        Next
        fields(15) = Helpers.RemoveLastChar(fields(15))

        Dim race As Viewport
        For Each race In raceMemos
            fields(16) &= race.Serialize & ":"
        Next
        fields(16) = Helpers.RemoveLastChar(fields(16))

        Dim judge As GridRecord
        For Each judge In judgeMemos
            fields(17) &= judge.ToSaveString & ":"
        Next
        fields(17) = Helpers.RemoveLastChar(fields(17))
        Dim tournament As ProgressRecord
        For Each tournament In contestDefinitions
            fields(18) &= tournament.GetText & ":"
        Next
        fields(18) = Helpers.RemoveLastChar(fields(18))

        fields(19) = Me.pointsCounter.ReadValue

        fields(20) = Me.endingFlags(0).ReadValue
        fields(21) = Me.endingFlags(1).ReadValue

        Dim perk As ItemRecord
        For Each perk In abilityDefinitions
            fields(22) &= perk.ToText & ":"
        Next
        fields(22) = Helpers.RemoveLastChar(fields(22))

        result = String.Join("/", fields)
        Return result
    End Function

    ''' <summary>
    ''' Restores what GetSaveData wrote. With fewer than 18 fields only the season is cleared;
    ''' otherwise ClearState runs and fields are read back by the same indexes. Trophies,
    ''' tournaments and perks are matched by the id before the first ';' of each item and updated in
    ''' place. The definition sections must therefore be imported first.
    ''' </summary>
    Public Sub LoadSaveData(ByVal saveData As String)

        Dim parts() As String
        Dim counterIndex As Integer
        Dim itemIndex As Integer

        Dim facility As SessionData
        Dim abilityIndex As Integer
        Dim items() As String
        Dim fields() As String
        Dim trophy As SaveRecord


        Dim monster As ConfigRecord
        Dim monsterIndex As Integer
        Dim race As Viewport
        Dim raceIndex As Integer
        Dim judge As GridRecord
        Dim judgeIndex As Integer
        Dim tournament As ProgressRecord
        Dim tournamentIndex As Integer

        Dim perk As ItemRecord

        parts = saveData.Split("/"c)
        Me.seasonText = ""
        If UBound(parts) >= 17 Then

            Me.ClearState()
            Me.playTime.Parse(parts(0))
            Me.moneyCounter.WriteValue(CInt(parts(1)))
            Me.turnCounter.WriteValue(CInt(parts(2)))
            Me.abilityCounter.WriteValue(CInt(parts(3)))
            Me.towerCounter.WriteValue(CInt(parts(4)))
            Me.saveNameText = parts(5)

            For counterIndex = 1 To 6
                Me.ticketCounters(counterIndex).WriteValue(CInt(parts(5 + counterIndex)))
            Next

            items = parts(12).Split(":"c)
            ' Rooms are restored only when the list has at least five entries, one floor's worth;
            ' otherwise the tower stays empty after ClearState.
            If items.Length >= 5 Then

                For itemIndex = 0 To items.Length - 1
                    If items(itemIndex) <> "" Then
                        facility = New SessionData
                        facility.Deserialize(items(itemIndex))
                        towerRooms.Add(facility, "ID" & facility.Morale)
                    End If

                Next itemIndex
            End If

            items = parts(13).Split(":"c)
            If items.Length > 0 Then

                For itemIndex = 0 To items.Length - 1

                    fields = items(itemIndex).Split(";"c)
                    For Each trophy In Me.trophyDefinitions
                        With trophy

                            If .RecordId = CInt(fields(0)) Then
                                ' The whole item, not only its split parts, is handed to
                                ' LoadCounters.
                                .LoadCounters(items(itemIndex))
                                Exit For
                            End If
                        End With
                    Next
                Next itemIndex

            End If

            Me.seedCounter.WriteValue(CInt(parts(14)))

            If parts(15) <> "" Then
                items = parts(15).Split(":"c)

                For monsterIndex = 0 To items.Length - 1
                    ' Monster, race and judge records are rebuilt from their text by their
                    ' constructors and appended in saved order.
                    monster = New ConfigRecord(items(monsterIndex))
                    Me.monsterMemos.Add(monster)


                Next monsterIndex
            End If
            If parts(16) <> "" Then
                items = parts(16).Split(":"c)

                For raceIndex = 0 To items.Length - 1
                    race = New Viewport(items(raceIndex))
                    Me.raceMemos.Add(race)


                Next raceIndex
            End If

            If parts(17) <> "" Then
                items = parts(17).Split(":"c)

                For judgeIndex = 0 To items.Length - 1
                    judge = New GridRecord(items(judgeIndex))
                    Me.judgeMemos.Add(judge)


                Next judgeIndex
            End If
            If parts(18) <> "" Then
                items = parts(18).Split(":"c)

                For tournamentIndex = 0 To items.Length - 1

                    fields = items(tournamentIndex).Split(";"c)
                    For Each tournament In Me.contestDefinitions
                        With tournament

                            If .Id = CInt(fields(0)) Then
                                ' Only the second part, the CellValue, is restored for each
                                ' tournament.
                                .SetCellValue(fields(1))
                                Exit For
                            End If
                        End With
                    Next
                Next tournamentIndex

            End If
            Me.pointsCounter.WriteValue(CInt(parts(19)))
            Me.endingFlags(0).WriteValue(CInt(parts(20)))
            Me.endingFlags(1).WriteValue(CInt(parts(21)))

            ' Field 22 is optional, so a save without perk data loads with every perk left
            ' disabled by ClearState.
            If parts.Length >= 23 Then
                If parts(22) <> "" Then
                    items = parts(22).Split(":"c)

                    For abilityIndex = 0 To items.Length - 1
                        fields = items(abilityIndex).Split(";"c)
                        For Each perk In Me.abilityDefinitions
                            With perk

                                If .Id = CInt(fields(0)) Then
                                    ' fields(1) is text compared with False through implicit
                                    ' conversion; only a true value enables the perk, and perks
                                    ' missing from the save stay disabled.
                                    If fields(1) = False Then
                                        Exit For
                                    Else
                                        .Enable()
                                        Exit For
                                    End If
                                End If
                            End With
                        Next
                    Next

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every counter is built with the same key, and only money, ability and tickets get explicit
    ''' maximums (9999999, 9999 and 99). The seed gets an initial random value. The other counters
    ''' start at 0 until StartNewGame or LoadSaveData sets them.
    ''' </summary>
    Public Sub New(ByVal key As String)
        Me.turnCounter = New BoundedCounter(key, 0, "turn")
        Me.moneyCounter = New BoundedCounter(key, 0, "Money")
        Me.moneyCounter.Maximum = 9999999
        Me.abilityCounter = New BoundedCounter(key, 0, "Ability")
        Me.abilityCounter.Maximum = 9999
        Me.towerCounter = New BoundedCounter(key, 0, "Tower")
        Me.seedCounter = New BoundedCounter(key, 0, "Seed")
        Me.seedCounter.WriteValue(Helpers.NextRandom(1, 100))
        Me.pointsCounter = New BoundedCounter(key, 0, "")

        Dim i As Integer

        ' All seven ticket slots, including index 0, need counters because ClearState writes to
        ' each one.
        For i = 0 To 6
            Me.ticketCounters(i) = New BoundedCounter(key, 0, "Ticket")
            Me.ticketCounters(i).Maximum = 99
        Next

        For i = 0 To 1
            Me.endingFlags(i) = New BoundedCounter(key, 0, "Ending")
        Next

        Me.playTime = New ElapsedTime
    End Sub

End Class
