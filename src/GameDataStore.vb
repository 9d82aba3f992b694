' Holds the game's loaded definition tables and the player's changing state, and answers the
' screens' queries over them. ApplyDataSection fills the definition collections (manuscripts,
' compatibility entries, research and companions), each keyed "ID" plus its id; after that the
' game's state lives in the element gauges, research counters, facilities, production cells,
' equipment and decipher row. Most public methods either fetch one record by key or scan a
' collection and build SortableRow lists for display, with Globals.Items and Globals.Trophies
' supplying character stats, ticket checks and trophy messages. SerializeState and
' DeserializeState round-trip the state as "/"-separated parts with ":" between records.
' Definitions must be loaded before StartNewGame or DeserializeState, because restoring matches
' saved companions and research against loaded entries and rebuilds equipment by manuscript name.
Partial Public Class GameDataStore

    Private Const ItemKeyPrefix As String = "cMngItem_"

    '魔導書データ
    Private manuscripts As Collection
    '相性テーブル
    Private compatibilityTable As Collection
    '研究データ
    Private researchData As Collection
    '仲間データ
    Private companions As Collection
    '施設データ
    Private facilities As Collection
    '装備データ
    Private equipment As Collection

    ''' <summary>
    ''' There is one gauge per Element value. Callers reach the gauges only through GetGaugeValue,
    ''' AddGauge and ReduceGauge, and StartNewGame sets each Maximum to 9999.
    ''' </summary>
    Private noneGauge As BoundedCounter
    Private fireGauge As BoundedCounter
    Private waterGauge As BoundedCounter
    Private windGauge As BoundedCounter
    Private earthGauge As BoundedCounter
    ''' <summary>
    ''' Holds the companion id whose research is advancing. Zero means no target, and
    ''' ProgressResearch does nothing in that case.
    ''' </summary>
    Private researchTarget As BoundedCounter
    ''' <summary>
    ''' Feeds the square-root growth term in ProgressResearch. SetResearchProgress,
    ''' ResetResearchProgress and StartNewGame are the only writers besides DeserializeState.
    ''' </summary>
    Private researchLevel As BoundedCounter

    '古文書の解読データ
    Private decipherRow As SortableRow
    ''' <summary>
    ''' Not read by any logic here. It is zeroed by ClearAll and carried in part 10 of the save
    ''' string.
    ''' </summary>
    Private partyCount As Integer
    '生産データ
    Private productionCells As Collection

    ''' <summary>
    ''' Bounds the search in GetFreeFacilityId, and GetFacilityCapacity reports it as the capacity.
    ''' </summary>
    Private Const MaxFacilityCount As Integer = 50
    ''' <summary>
    ''' GetFreeEquipmentId searches ids 1 to this value and returns 0 once every one is taken.
    ''' </summary>
    Private Const MaxEquipmentId As Integer = 500
    ''' <summary>
    ''' These five names line up with Element values 0 to 4 in GetElementName, and the constructor
    ''' also uses them as the gauge counters' names.
    ''' </summary>
    Private Const ElementNameNone As String = "無属性"
    Private Const ElementNameFire As String = "火属性"
    Private Const ElementNameWater As String = "水属性"
    Private Const ElementNameWind As String = "風属性"
    Private Const ElementNameEarth As String = "土属性"

#Region "相性"
    ''' <summary>
    ''' Finds the first entry whose Slot0 equals layoutId. Slot holds a zero-based index 0 to 11 and
    ''' is shifted by one because Slot0 carries the id, so slot 3 returns Slot4. An unknown
    ''' layoutId, or a slot outside 0 to 11, returns 0.
    ''' </summary>
    Public Function GetCompatibilityValue(ByVal layoutId As Integer, ByVal slot As Integer) As Integer
        Dim result As Integer = 0

        For Each entry As Layout In compatibilityTable
            With entry
                If .Slot0 = layoutId Then
                    Select Case slot
                        Case 0
                            result = .Slot1
                        Case 1
                            result = .Slot2
                        Case 2
                            result = .Slot3
                        Case 3
                            result = .Slot4
                        Case 4
                            result = .Slot5
                        Case 5
                            result = .Slot6
                        Case 6
                            result = .Slot7
                        Case 7
                            result = .Slot8
                        Case 8
                            result = .Slot9
                        Case 9
                            result = .Slot10
                        Case 10
                            result = .Slot11
                        Case 11
                            result = .Slot12
                        Case Else
                            result = 0
                    End Select
                    ' Only the first match is read. LoadCompatibilityData adds each entry under
                    ' its Slot0 key, so two entries cannot share that id anyway.
                    Exit For
                End If
            End With
        Next

        Return result
    End Function
#End Region

#Region "古文書"
    ''' <summary>
    ''' The row is stored as given. UpdateDecipher reads text 0 as a countdown and texts 1 to 20 as
    ''' companion ids, and a non-Nothing row means deciphering is underway.
    ''' </summary>
    Public Sub SetDecipherData(ByVal row As SortableRow)
        decipherRow = row
    End Sub

    ''' <summary>
    ''' Returns True whenever no row is held, which includes before SetDecipherData has ever been
    ''' called and after a decipher has completed.
    ''' </summary>
    Public Function IsDecipherFinished() As Boolean
        Dim result As Boolean = False

        If decipherRow Is Nothing Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' 古文書の解読を進め、その結果の文を返す
    ''' </summary>
    Public Function UpdateDecipher(ByRef message As String) As Boolean
        ' Returns False, and leaves message untouched, only when there is nothing to decipher.
        ' While the countdown is above 0, each call lowers it by one; the call that finds it at 0
        ' grants the listed companions and drops the row. For example, a countdown of 2 takes
        ' three calls: 2 to 1, 1 to 0, then the grant.
        Dim result As Boolean

        If decipherRow Is Nothing Then
            result = False
        ElseIf CInt(decipherRow.GetText(0)) = 0 Then
            message = "<color=#1e90ff>古文書</color>の解読が終わりました"

            For i As Integer = 1 To 20
                ' Blank or "0" entries are skipped. Each other entry is parsed as a companion id
                ' and granted one copy through ApplyCompanionGain, which may cut the amount at the
                ' room limit, but the discovery line is appended to the message either way.
                If decipherRow.GetText(i) <> "" AndAlso decipherRow.GetText(i) <> "0" Then
                    Dim companionId As Integer = CInt(decipherRow.GetText(i))

                    ApplyCompanionGain(companionId, 1)
                    message = Helpers.AppendLine(message, "<color=#00ffff>" & GetCompanionName(companionId) & "</color>を発見しました")
                End If
            Next
            ' Dropping the row makes IsDecipherFinished return True and makes SerializeState write
            ' an empty part 13.
            decipherRow = Nothing

            result = True
        Else
            ' The countdown is kept as text, so it is parsed, lowered by one and written back.
            ' Text that is not a number makes CInt throw.
            decipherRow.SetText(0, CStr(CInt(decipherRow.GetText(0)) - 1))
            message = "<color=#1e90ff>古文書</color>の解読をしています"

            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' The ids follow the Element enum values 0 to 4. Any other id returns an empty string.
    ''' </summary>
    Public Function GetElementName(ByVal elementId As Integer) As String
        Dim result As String
        Select Case elementId
            Case 0
                result = ElementNameNone
            Case 1
                result = ElementNameFire
            Case 2
                result = ElementNameWater
            Case 3
                result = ElementNameWind
            Case 4
                result = ElementNameEarth
            Case Else
                result = ""
        End Select
        Return result
    End Function
#End Region

#Region "研究"
    Public Function GetResearchList(ByVal characterId As Integer) As ArrayList
        ' The character's rank comes from passing its category field 7 through GetCreatureStat
        ' with stat kind 4, the same derivation GetEquipmentRowsByFilter uses.
        Dim rank As Integer = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(characterId, CType(7, CharacterStats2.StatusField)), CType(4, CharacterStats3.StatKind))
        Dim row As SortableRow
        Dim list As ArrayList
        ' The level comes from category field 8. It is compared against each research entry's
        ' Level below.
        Dim level As Integer = Globals.Items.GetPlayerCategoryValue(characterId, CType(8, CharacterStats2.StatusField))
        list = New ArrayList

        For Each research As ItemDefinition2 In researchData
            With research
                ' A research Rank of 0 matches every character rank. Otherwise the ranks must be
                ' equal, and the entry must also have a Level no higher than the character's and
                ' its flag set.
                If .Rank = 0 OrElse .Rank = rank Then
                    If .Level <= level AndAlso .IsFlagSet Then
                        ' The row has column 0 set to "0", then the name, the stock and the
                        ' research id.
                        row = New SortableRow(3)
                        row.SetText(0, CStr(0))
                        row.SetText(1, .Name)
                        row.SetText(2, CStr(.Stock))
                        row.SetText(3, CStr(.Id))
                        list.Add(row)
                        row = Nothing
                    End If
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Sets the flag that GetResearchList and GetAvailableResearchList require and that
    ''' FillResearchCostList excludes. An id without a loaded entry throws from the Collection
    ''' lookup.
    ''' </summary>
    Public Sub CompleteResearch(ByVal researchId As Integer)
        Dim research As ItemDefinition2 = CType(researchData("ID" & researchId), ItemDefinition2)
        research.SetFlagOn()
    End Sub

    ''' <summary>
    ''' The field is forwarded to the entry's GetField. GetCompanionCompletionCost reads field 7
    ''' through this method.
    ''' </summary>
    Public Function GetResearchValue(ByVal researchId As Integer, ByVal field As ItemDefinition2.ItemField) As Integer
        Dim research As ItemDefinition2 = CType(researchData("ID" & researchId), ItemDefinition2)
        Return research.GetField(field)
    End Function

    Public Function GetResearchName(ByVal researchId As Integer) As String
        Dim research As ItemDefinition2 = CType(researchData("ID" & researchId), ItemDefinition2)
        Return research.Name
    End Function

    ''' <summary>
    ''' Counts flagged companions tied to this research through Price whose Cost equals element
    ''' exactly. Unlike CountCompanionsOwned, a Cost of 0 counts only when element is 0.
    ''' </summary>
    Private Function CountResearchCompanions(ByVal researchId As Integer, ByVal element As Integer) As Integer
        Dim result As Integer = 0

        For Each companion As ItemState In companions
            With companion
                If .Price = researchId AndAlso .IsFlagged AndAlso .Cost = element Then
                    result = result + 1
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds one row per unlocked research. Columns 0 and 1 hold the name and stock, the loop
    ''' writes owned counts for element indexes 0 to 5 into columns 2 onward, and column 8 holds the
    ''' research id.
    ''' </summary>
    Public Function GetAvailableResearchList() As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList
        Dim i As Integer

        For Each research As ItemDefinition2 In researchData
            With research
                If .IsFlagSet Then
                    row = New SortableRow(8)
                    row.SetText(0, .Name)
                    row.SetText(1, CStr(.Stock))
                    For i = 0 To 5
                        row.SetText(2 + i, CStr(CountResearchCompanions(.Id, i)))
                    Next
                    Select Case .Rank
                        Case 0
                            row.SetText(7, "")
                        Case 1
                            row.SetText(7, "")
                        Case 2
                            row.SetText(7, "")
                        Case 3
                            row.SetText(7, "")
                        Case 4
                            row.SetText(7, "")
                    End Select
                    row.SetText(8, CStr(.Id))
                    list.Add(row)
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Appends to the caller's list without clearing it, one row per research that is still locked.
    ''' The row's ticket color is the research Category and its ticket count is the Price.
    ''' </summary>
    Public Sub FillResearchCostList(ByRef list As ArrayList)
        Dim row As SortableRow

        For Each research As ItemDefinition2 In researchData
            With research
                If Not .IsFlagSet Then
                    row = New SortableRow(3)
                    row.SetText(0, CStr(0))
                    row.SetText(1, research.Name & "の開放")
                    row.SetText(2, Globals.Trophies.GetTicketName(CType(.Category, GameSession.TicketColor)) & " * " & CStr(.Price))
                    ' When Globals.Trophies reports too few tickets of that color, the cost cell
                    ' is marked through SetAlternate.
                    If Not Globals.Trophies.HasEnoughTickets(CType(.Category, GameSession.TicketColor), .Price) Then
                        row.SetAlternate(2, "ff0000")
                    End If
                    ' The id is stored with 100 added, so research 3 becomes 103.
                    row.SetText(3, CStr(100 + .Id))
                    list.Add(row)
                End If
            End With
        Next
    End Sub
#End Region

#Region "仲間の入手"
    ''' <summary>
    ''' Gathers the companions tied to researchId whose Cost is 0 or equals element, and also the
    ''' unowned subset of those. When an unowned one exists, it is picked from that subset if luck *
    ''' 7 reaches a roll from NextRandom(1, 100): luck 5 gives 35, so a roll of 35 or below uses the
    ''' unowned list, and luck 15 gives 105, which always does. Otherwise any candidate is picked.
    ''' The method returns 0 when no candidate matches.
    ''' </summary>
    Public Function RollCompanionDrop(ByVal researchId As Integer, ByVal element As Integer, ByVal luck As Integer) As Integer
        Dim counter As Integer
        Dim allRows As New ArrayList
        Dim row As SortableRow
        Dim unownedRows As ArrayList
        Dim pick As Integer
        Dim result As Integer = 0
        unownedRows = New ArrayList

        For Each companion As ItemState In companions
            With companion
                If .Price = researchId Then
                    If .Cost = 0 OrElse .Cost = element Then
                        row = New SortableRow(0)
                        row.SetText(0, CStr(.Id))
                        allRows.Add(row)
                        row = Nothing
                        If Not .IsFlagged Then
                            row = New SortableRow(0)
                            row.SetText(0, CStr(.Id))
                            unownedRows.Add(row)
                            row = Nothing
                        End If
                    End If
                End If
            End With
        Next

        ' This pick over all candidates is replaced inside the unowned branch. Picks are 1-based
        ' positions matched against counter, which starts at 0 and is advanced by whichever single
        ' loop runs.
        pick = Helpers.NextRandom(1, allRows.Count)
        If unownedRows.Count > 0 AndAlso luck * 7 >= Helpers.NextRandom(1, 100) Then
            pick = Helpers.NextRandom(1, unownedRows.Count)
            For Each row In unownedRows
                counter = counter + 1
                If counter = pick Then
                    result = CInt(row.GetText(0))
                    Exit For
                End If
            Next
        Else
            For Each row In allRows
                counter = counter + 1
                If counter = pick Then
                    result = CInt(row.GetText(0))
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' A companion counts when it is flagged, tied to researchId through Price, and has a Cost of 0
    ''' or equal to element. A Cost of 0 therefore counts toward every element.
    ''' </summary>
    Public Function CountCompanionsOwned(ByVal researchId As Integer, ByVal element As Integer) As Integer
        Dim result As Integer = 0

        For Each companion As ItemState In companions
            With companion
                If .IsFlagged AndAlso .Price = researchId Then
                    If .Cost = 0 OrElse .Cost = element Then
                        result = result + 1
                    End If
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Uses the same filter as CountCompanionsOwned, so the row count equals that method's result
    ''' for the same arguments. Besides their text, columns 2 and 4 are also given the Cost and
    ''' Health values through the row's indexer.
    ''' </summary>
    Public Function GetCompanionList(ByVal researchId As Integer, ByVal element As Integer) As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList

        For Each companion As ItemState In companions
            With companion
                If .IsFlagged AndAlso .Price = researchId Then
                    If .Cost = 0 OrElse .Cost = element Then
                        row = New SortableRow(7)
                        row.SetText(0, CStr(0))
                        row.SetText(1, .Name)
                        row(2) = .Cost
                        row.SetText(3, CStr(.Count))
                        row.SetText(4, CStr(.Health))
                        row(4) = .Health
                        ' Both stat columns are gated by the companion's Health through
                        ' FormatStatValue: kind 1 formats the Weight and Attack pair, and kind 2
                        ' formats the Defense and Magic pair.
                        row.SetText(5, FormatStatValue(.Health, .Weight, .Attack, 1))
                        row.SetText(6, FormatStatValue(.Health, .Defense, .Magic, 2))
                        row.SetText(7, CStr(.Id))
                        list.Add(row)
                        row = Nothing
                    End If
                End If
            End With
        Next

        Return list
    End Function
#End Region

#Region "装備"
    ''' <summary>
    ''' A manuscript id that was never loaded throws here. DeserializeState calls this to name each
    ''' restored equipment entry.
    ''' </summary>
    Public Function GetManuscriptName(ByVal manuscriptId As Integer) As String
        Dim definition As ItemDefinition = CType(manuscripts("ID" & manuscriptId), ItemDefinition)
        Return definition.Name
    End Function

    Public Function GetManuscriptValue(ByVal manuscriptId As Integer, ByVal stat As ItemDefinition.DefinitionStat) As Integer
        Dim definition As ItemDefinition = CType(manuscripts("ID" & manuscriptId), ItemDefinition)
        Return definition.GetStat(stat)
    End Function

    Public Function GetEquipmentCount() As Integer
        Return equipment.Count
    End Function

    ''' <summary>
    ''' Copies the manuscript's stats into a new SaveData. Food starts at 100 and Seeds at 0; the
    ''' row builders later use Food as a percentage of the manuscript Price, so Price 250 shows 250
    ''' at Food 100 and 100 at Food 40.
    ''' </summary>
    Public Sub AddEquipment(ByVal manuscriptId As Integer)
        Dim equip As SaveData
        Dim definition As ItemDefinition = CType(manuscripts("ID" & manuscriptId), ItemDefinition)
        equip = New SaveData(definition.Name)
        With equip
            ' Revision has to be set before the Add below, because the entry's key is built from
            ' it. It is 0 once all MaxEquipmentId ids are in use.
            .Revision = GetFreeEquipmentId()
            .Version = manuscriptId
            .Coins = definition.Attack
            .Gems = definition.Defense
            .Wood = definition.Magic
            .Stone = definition.Rarity
            .Food = 100
            .Water = definition.Count
            .Herbs = definition.Health
            .Seeds = 0
        End With
        equipment.Add(equip, "ID" & equip.Revision)
    End Sub

    ''' <summary>
    ''' Slots 1 to 6 are matched against a manuscript's Weight by every equipment row builder. Any
    ''' other slot gives an empty name.
    ''' </summary>
    Public Function GetEquipmentSlotName(ByVal slot As Integer) As String
        Dim result As String
        Select Case slot
            Case 1
                result = "兜"
            Case 2
                result = "グラブ"
            Case 3
                result = "靴"
            Case 4
                result = "鎧"
            Case 5
                result = "ドリル"
            Case 6
                result = "牙"
            Case Else
                result = ""
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Branches on stat 4 of the equipment's manuscript, and for the cases handled appends one line
    ''' per set flag. If nothing was appended the text stays empty and the fallback text is returned
    ''' instead.
    ''' </summary>
    Public Function GetEquipmentEffectText(ByVal equipmentId As Integer) As String
        Dim equip As SaveData = CType(equipment("ID" & equipmentId), SaveData)
        Dim text As String = ""
        With equip
            Select Case GetManuscriptValue(equip.Version, CType(4, ItemDefinition.DefinitionStat))
                Case 1
                    If .HasFlag(CType(2, SaveData.ItemFlag)) Then
                        text = Helpers.AppendLine(text, "")
                    End If
                    If .HasFlag(CType(3, SaveData.ItemFlag)) Then
                        text = Helpers.AppendLine(text, "")
                    End If
                    If .HasFlag(CType(3, SaveData.ItemFlag)) Then
                        text = Helpers.AppendLine(text, "")
                    End If
                Case 4
                    If .HasFlag(CType(4, SaveData.ItemFlag)) Then
                        text = Helpers.AppendLine(text, "")
                    End If
                    If .HasFlag(CType(5, SaveData.ItemFlag)) Then
                        text = Helpers.AppendLine(text, "")
                    End If
                    If .HasFlag(CType(6, SaveData.ItemFlag)) Then
                        text = Helpers.AppendLine(text, "")
                    End If
                    If .HasFlag(CType(7, SaveData.ItemFlag)) Then
                        text = Helpers.AppendLine(text, "")
                    End If
            End Select
        End With
        If text = "" Then
            text = "特になし"
        End If
        Return text
    End Function

    ''' <summary>
    ''' Removing an entry frees its Revision, so GetFreeEquipmentId can hand that id out again. An
    ''' id with no entry throws.
    ''' </summary>
    Public Sub RemoveEquipment(ByVal equipmentId As Integer)
        equipment.Remove("ID" & equipmentId)
    End Sub

    ''' <summary>
    ''' Lists every equipment entry, and unlike the other builders it has no leading "0" column.
    ''' Column 10 is Fix(Price * Food / 100) and column 12 is the Revision.
    ''' </summary>
    Public Function GetEquipmentRows() As ArrayList
        Dim row As SortableRow
        Dim definition As ItemDefinition
        Dim list As New ArrayList

        For Each equip As SaveData In equipment
            With equip
                definition = CType(manuscripts("ID" & .Version), ItemDefinition)
                row = New SortableRow(12)
                row.SetText(0, definition.Name)
                row(1) = definition.Cost
                row.SetText(2, GetEquipmentSlotName(definition.Weight))
                row.SetText(3, CStr(.Coins))
                row.SetText(4, CStr(.Gems))
                row.SetText(5, CStr(.Wood))
                row.SetText(6, CStr(.Stone))
                row.SetText(7, CStr(.Seeds))
                row.SetText(8, CStr(.Water))
                row.SetText(9, CStr(.Herbs))
                row.SetText(10, CStr(Fix(definition.Price * (.Food / 100))))
                ' When Globals.Items.IsFreeOfValue reports False for the Revision, column 11 shows
                ' the name Globals.Items gives for that code; otherwise the column is blank.
                If Not Globals.Items.IsFreeOfValue(.Revision) Then
                    row.SetText(11, Globals.Items.GetPetNameByCode(.Revision))
                Else
                    row.SetText(11, "")
                End If
                row.SetText(12, CStr(.Revision))
                list.Add(row)
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Only entries with Herbs above 0 for which IsFreeOfValue is True are listed. The columns are
    ''' shifted one to the right of GetEquipmentRows by the leading "0".
    ''' </summary>
    Public Function GetEquippedRows() As ArrayList
        Dim row As SortableRow
        Dim definition As ItemDefinition
        Dim list As New ArrayList

        For Each equip As SaveData In equipment
            With equip
                If .Herbs > 0 AndAlso Globals.Items.IsFreeOfValue(.Revision) Then
                    definition = CType(manuscripts("ID" & .Version), ItemDefinition)
                    row = New SortableRow(12)
                    row.SetText(0, CStr(0))
                    row.SetText(1, definition.Name)
                    row(2) = definition.Cost
                    row.SetText(3, GetEquipmentSlotName(definition.Weight))
                    row.SetText(4, CStr(.Coins))
                    row.SetText(5, CStr(.Gems))
                    row.SetText(6, CStr(.Wood))
                    row.SetText(7, CStr(.Stone))
                    row.SetText(8, CStr(.Seeds))
                    row.SetText(9, CStr(.Water))
                    row.SetText(10, CStr(.Herbs))
                    row.SetText(11, CStr(Fix(definition.Price * (.Food / 100))))
                    row.SetText(12, CStr(.Revision))
                    list.Add(row)
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Uses the same columns as GetEquippedRows and the IsFreeOfValue test, but lists entries
    ''' whatever their Herbs count.
    ''' </summary>
    Public Function GetDeployedEquipmentRows() As ArrayList
        Dim row As SortableRow
        Dim definition As ItemDefinition
        Dim list As New ArrayList

        For Each equip As SaveData In equipment
            With equip
                If Globals.Items.IsFreeOfValue(.Revision) Then
                    definition = CType(manuscripts("ID" & .Version), ItemDefinition)
                    row = New SortableRow(12)
                    row.SetText(0, CStr(0))
                    row.SetText(1, definition.Name)
                    row(2) = definition.Cost
                    row.SetText(3, GetEquipmentSlotName(definition.Weight))
                    row.SetText(4, CStr(.Coins))
                    row.SetText(5, CStr(.Gems))
                    row.SetText(6, CStr(.Wood))
                    row.SetText(7, CStr(.Stone))
                    row.SetText(8, CStr(.Seeds))
                    row.SetText(9, CStr(.Water))
                    row.SetText(10, CStr(.Herbs))
                    row.SetText(11, CStr(Fix(definition.Price * (.Food / 100))))
                    row.SetText(12, CStr(.Revision))
                    list.Add(row)
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Lists every loaded manuscript. Column 10 is Price \ 5, which is integer division, so a Price
    ''' of 99 shows 19.
    ''' </summary>
    Public Function GetManuscriptRows() As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList

        For Each definition As ItemDefinition In manuscripts
            With definition
                row = New SortableRow(11)
                row.SetText(0, CStr(0))
                row.SetText(1, .Name)
                row(2) = .Cost
                row.SetText(3, GetEquipmentSlotName(.Weight))
                row.SetText(4, CStr(.Attack))
                row.SetText(5, CStr(.Defense))
                row.SetText(6, CStr(.Magic))
                row.SetText(7, CStr(.Rarity))
                row.SetText(8, CStr(.Count))
                row.SetText(9, CStr(.Health))
                row.SetText(10, CStr(.Price \ 5))
                row.SetText(11, CStr(.Id))
            End With
            list.Add(row)
            row = Nothing
        Next

        Return list
    End Function

    Public Function GetEquipmentRowsByFilter(ByVal characterId As Integer, ByVal aptitude As CharacterStats2.AptitudeKind) As ArrayList
        ' The rank is derived as in GetResearchList, but the level comes from category field 1
        ' instead of field 8.
        Dim rank As Integer = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(characterId, CType(7, CharacterStats2.StatusField)), CType(4, CharacterStats3.StatKind))
        Dim row As SortableRow
        Dim definition As ItemDefinition
        Dim list As ArrayList
        Dim level As Integer = Globals.Items.GetPlayerCategoryValue(characterId, CType(1, CharacterStats2.StatusField))
        list = New ArrayList

        For Each equip As SaveData In equipment
            With equip
                definition = CType(manuscripts("ID" & .Version), ItemDefinition)
                ' An entry is listed when its Water does not exceed the level, IsFreeOfValue is
                ' True, the manuscript Cost equals the rank and the manuscript Weight equals the
                ' aptitude value.
                If .Water <= level AndAlso Globals.Items.IsFreeOfValue(.Revision) AndAlso definition.Cost = rank AndAlso definition.Weight = CInt(aptitude) Then
                    row = New SortableRow(12)
                    row.SetText(0, CStr(0))
                    row.SetText(1, definition.Name)
                    row(2) = definition.Cost
                    row.SetText(3, GetEquipmentSlotName(definition.Weight))
                    row.SetText(4, CStr(.Coins))
                    row.SetText(5, CStr(.Gems))
                    row.SetText(6, CStr(.Wood))
                    row.SetText(7, CStr(.Stone))
                    row.SetText(8, CStr(.Seeds))
                    row.SetText(9, CStr(.Water))
                    row.SetText(10, CStr(.Herbs))
                    row.SetText(11, CStr(Fix(definition.Price * (.Food / 100))))
                    row.SetText(12, CStr(.Revision))
                    list.Add(row)
                    row = Nothing
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Lowers Herbs by one with no floor here. GetEquippedRows stops listing the entry once Herbs
    ''' reaches 0.
    ''' </summary>
    Public Sub DecreaseEquipmentCount(ByVal equipmentId As Integer)
        Dim equip As SaveData = CType(equipment("ID" & equipmentId), SaveData)
        equip.Herbs = equip.Herbs - 1
    End Sub

    ''' <summary>
    ''' Stat values 1 to 7 map to the fields below, and the order of the cases does not matter.
    ''' Value 8 (Version) and any other value are ignored without error, and Herbs cannot be set
    ''' through this method.
    ''' </summary>
    Public Sub SetEquipmentStat(ByVal equipmentId As Integer, ByVal stat As SaveData.ItemStat, ByVal value As Integer)
        Dim equip As SaveData = CType(equipment("ID" & equipmentId), SaveData)
        Select Case stat
            Case CType(1, SaveData.ItemStat)
                equip.Coins = value
            Case CType(2, SaveData.ItemStat)
                equip.Gems = value
            Case CType(3, SaveData.ItemStat)
                equip.Wood = value
            Case CType(4, SaveData.ItemStat)
                equip.Stone = value
            Case CType(6, SaveData.ItemStat)
                equip.Water = value
            Case CType(5, SaveData.ItemStat)
                equip.Food = value
            Case CType(7, SaveData.ItemStat)
                equip.Seeds = value
        End Select
    End Sub

    ''' <summary>
    ''' Accepts the same stat values as SetEquipmentStat plus 8, which returns the manuscript id in
    ''' Version. Any other value returns 0.
    ''' </summary>
    Public Function GetEquipmentStat(ByVal equipmentId As Integer, ByVal stat As SaveData.ItemStat) As Integer
        Dim equip As SaveData = CType(equipment("ID" & equipmentId), SaveData)
        Dim result As Integer
        Select Case stat
            Case CType(1, SaveData.ItemStat)
                result = equip.Coins
            Case CType(3, SaveData.ItemStat)
                result = equip.Wood
            Case CType(2, SaveData.ItemStat)
                result = equip.Gems
            Case CType(4, SaveData.ItemStat)
                result = equip.Stone
            Case CType(6, SaveData.ItemStat)
                result = equip.Water
            Case CType(5, SaveData.ItemStat)
                result = equip.Food
            Case CType(8, SaveData.ItemStat)
                result = equip.Version
            Case CType(7, SaveData.ItemStat)
                result = equip.Seeds
            Case Else
                result = 0
        End Select
        Return result
    End Function

    ''' <summary>
    ''' The flag is forwarded to the entry's SetFlag. GetEquipmentEffectText reads flags 2 to 7
    ''' back.
    ''' </summary>
    Public Sub SetEquipmentFlag(ByVal equipmentId As Integer, ByVal flag As SaveData.ItemFlag, ByVal value As Boolean)
        Dim equip As SaveData = CType(equipment("ID" & equipmentId), SaveData)
        equip.SetFlag(flag, value)
    End Sub

    Public Function GetEquipmentFlag(ByVal equipmentId As Integer, ByVal flag As SaveData.ItemFlag) As Boolean
        Dim equip As SaveData = CType(equipment("ID" & equipmentId), SaveData)
        Return equip.HasFlag(flag)
    End Function

    ''' <summary>
    ''' 空いている装備番号を返す
    ''' </summary>
    Private Function GetFreeEquipmentId() As Integer
        ' Returns the smallest id from 1 up to MaxEquipmentId that no entry uses as its Revision,
        ' or 0 when all are taken. For example, with Revisions 1, 2 and 4 it returns 3. Each
        ' candidate id rescans the whole collection.
        Dim found As Boolean = False
        Dim result As Integer = 0

        For id As Integer = 1 To MaxEquipmentId
            found = False
            For Each equip As SaveData In equipment
                If equip.Revision = id Then
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                result = id
                Exit For
            End If
        Next

        Return result
    End Function
#End Region

#Region "生産"
    ''' <summary>
    ''' 空いている生産番号を返す
    ''' </summary>
    Private Function GetFreeCellId() As Integer
        ' Returns the smallest cell id from 1 to 1000 not already in use, or 0 when all are taken.
        ' AddProduction keys each new cell with this id.
        Dim found As Boolean
        Dim result As Integer = 0
        found = False

        For id As Integer = 1 To 1000
            found = False
            For Each productionCell As Cell In productionCells
                If productionCell.Id = id Then
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                result = id
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Computes (research field 7 + 1) * 10 + Rarity * 20, using the research linked through the
    ''' companion's Price. Field 7 equal to 2 and Rarity 3 give 30 + 60 = 90.
    ''' </summary>
    Public Function GetCompanionCompletionCost(ByVal companionId As Integer) As Integer
        Dim result As Integer
        Dim companion As ItemState = CType(companions("ID" & companionId), ItemState)
        result = (GetResearchValue(companion.Price, CType(7, ItemDefinition2.ItemField)) + 1) * 10 + companion.Rarity * 20
        Return result
    End Function

    ''' <summary>
    ''' A cell's Weight is its position in its row's queue, and position 0 is the one being
    ''' produced. The amount is added to that cell's Level. If Level + amount goes over 100, the
    ''' cell is completed and the excess carries to the next queued cell. For example, Level 90 plus
    ''' 25 leaves 15, the front cell is removed and the queue shifts, and the next pass adds 15 to
    ''' the new front cell.
    ''' </summary>
    Public Function AdvanceProduction(ByVal row As Integer, ByVal amount As Integer, ByRef started As Boolean) As String
        Dim completedId As Integer
        Dim found As Boolean
        Dim message As String = ""
        found = False

        Do
            found = False
            completedId = 0
            For Each productionCell As Cell In productionCells
                With productionCell
                    If .Row = row AndAlso .Weight = 0 Then
                        found = True
                        If Not started Then
                            ' Once an active cell is found, started is set to True, and it is
                            ' never set back to False here.
                            started = True
                        End If
                        ' A total of exactly 100 does not complete the cell, because the test is
                        ' strictly greater. When a cell does complete, its Level is not adjusted,
                        ' since the cell is about to be removed.
                        If .Level + amount > 100 Then
                            amount = .Level + amount - 100
                            completedId = .Column
                            Exit For
                        End If
                        .Adjust(amount)
                        amount = 0
                        Exit For
                    End If
                End With
            Next

            If found Then
                If completedId > 0 Then
                    message = Helpers.AppendLine(message, "<color=#ff69b4>" & GetCompanionName(completedId) & "</color>が完成しました")
                    ApplyCompanionGain(completedId, 1)
                    ' Removing position 0 shifts every later cell down one position, so the next
                    ' pass finds the following companion at position 0.
                    RemoveProduction(row, 0)
                    completedId = 0
                End If
            Else
                ' With no active cell in the row, the amount is dropped so the loop ends. Any
                ' leftover amount is discarded.
                amount = 0
            End If
        Loop While amount > 0

        Return message
    End Function

    ''' <summary>
    ''' Returns True for a cell at any queue position in the row, not only the active one.
    ''' </summary>
    Public Function HasProduction(ByVal row As Integer) As Boolean
        Dim result As Boolean = False

        For Each productionCell As Cell In productionCells
            With productionCell
                If .Row = row Then
                    result = True
                    Exit For
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' currentName is written only when the row has an active cell whose Column is above 0;
    ''' otherwise the caller's value is left as it was. waitingCount counts the cells queued behind
    ''' the active one.
    ''' </summary>
    Public Sub GetProductionStatus(ByVal row As Integer, ByRef currentName As String, ByRef waitingCount As Integer)
        waitingCount = 0

        For Each productionCell As Cell In productionCells
            With productionCell
                If .Row = row Then
                    If .Weight = 0 AndAlso .Column > 0 Then
                        currentName = GetCompanionName(.Column)
                    ElseIf .Weight > 0 AndAlso .Column > 0 Then
                        waitingCount = waitingCount + 1
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Weight holds the cell's queue position. With append True, the given slot is used as it is.
    ''' With append False, positions 0 through slot are searched for the first one unused in this
    ''' row: if positions 0 and 1 are taken and slot is 3, the cell goes to 2, and if none is free,
    ''' slot stays as given.
    ''' </summary>
    Public Sub AddProduction(ByVal row As Integer, ByVal companionId As Integer, ByVal slot As Integer, Optional ByVal append As Boolean = True)
        Dim newCell As Cell

        If Not append Then
            Dim isFree As Boolean
            Dim i As Integer

            For i = 0 To slot
                isFree = True
                For Each productionCell As Cell In productionCells
                    With productionCell
                        If .Row = row AndAlso .Weight = i Then
                            isFree = False
                            Exit For
                        End If
                    End With
                Next

                If isFree Then
                    slot = i
                    Exit For
                End If
            Next
        End If

        ' The companion id is stored as the cell's Column, which GetProductionSlot and
        ' AdvanceProduction read back.
        newCell = New Cell(GetFreeCellId(), row, companionId, slot)
        productionCells.Add(newCell, "ID" & newCell.Id)
    End Sub

    ''' <summary>
    ''' Removes the first cell at that position, then moves every later cell in the row down one so
    ''' the queue stays contiguous. Positions 0, 1 and 2 with 0 removed become 0 and 1. The shift
    ''' runs even when no cell was removed.
    ''' </summary>
    Public Sub RemoveProduction(ByVal row As Integer, ByVal slot As Integer)
        For Each productionCell As Cell In productionCells
            With productionCell
                If .Row = row AndAlso .Weight = slot Then
                    productionCells.Remove("ID" & .Id)
                    Exit For
                End If
            End With
        Next

        For Each productionCell As Cell In productionCells
            With productionCell
                If .Row = row AndAlso .Weight > slot Then
                    .Weight -= 1
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' For each cell in the row, adds the companion's completion cost to the gauge chosen by its
    ''' companion stat 3 as an Element, and removes the cell.
    ''' </summary>
    Public Sub CompleteProduction(ByVal row As Integer)
        Dim elementValue, cost As Integer

        For Each productionCell As Cell In productionCells
            With productionCell
                If .Row = row Then
                    elementValue = GetCompanionValue(.Column, CType(3, ItemState.StatKind))
                    cost = GetCompanionCompletionCost(.Column)
                    AddGauge(CType(elementValue, Element), cost)
                    productionCells.Remove("ID" & .Id)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns the companion id at that queue position, or 0 when the row has no cell there.
    ''' </summary>
    Public Function GetProductionSlot(ByVal row As Integer, ByVal slot As Integer) As Integer
        Dim result As Integer = 0

        For Each productionCell As Cell In productionCells
            With productionCell
                If .Row = row AndAlso .Weight = slot Then
                    result = .Column
                    Exit For
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the Level of the cell at that position, which AdvanceProduction completes once it
    ''' would pass 100. The result is 0 when no cell is there.
    ''' </summary>
    Public Function GetProductionProgress(ByVal row As Integer, ByVal slot As Integer) As Integer
        Dim result As Integer = 0

        For Each productionCell As Cell In productionCells
            With productionCell
                If .Row = row AndAlso .Weight = slot Then
                    result = .Level
                    Exit For
                End If
            End With
        Next

        Return result
    End Function
#End Region

#Region "仲間"
    ''' <summary>
    ''' Returns True for the first companion with a Count above 0 whose Cost is 0 or equals
    ''' elementId.
    ''' </summary>
    Public Function HasActiveCompanion(ByVal elementId As Integer) As Boolean
        Dim result As Boolean = False

        For Each companion As ItemState In companions
            If companion.Count > 0 Then
                If companion.Cost = 0 OrElse companion.Cost = elementId Then
                    result = True
                    Exit For
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Each entry in usedRows holds a companion id in text 0 and an already-used count in text 1. A
    ''' row is produced only while Count minus that count stays above 0: Count 3 with 2 used gives a
    ''' row showing 1, and a companion missing from usedRows counts as 0 used.
    ''' </summary>
    Public Function GetPendingCompanionRows(ByVal elementId As Integer, ByVal usedRows As ArrayList) As ArrayList
        Dim row As SortableRow
        Dim matched As Boolean = False
        Dim list As New ArrayList

        For Each companion As ItemState In companions
            Dim usedCount As Integer
            Dim usedRow As SortableRow
            With companion
                If .Cost = 0 OrElse .Cost = elementId Then
                    matched = True
                    usedCount = 0
                    For Each usedRow In usedRows
                        If CInt(usedRow.GetText(0)) = .Id Then
                            usedCount = CInt(usedRow.GetText(1))
                            Exit For
                        End If
                    Next

                    If matched AndAlso .Count - usedCount > 0 Then
                        row = New SortableRow(7)
                        row.SetText(0, CStr(0))
                        row.SetText(1, .Name)
                        row(2) = .Cost
                        row.SetText(3, CStr(.Count - usedCount))
                        row.SetText(4, CStr(.Health))
                        row(4) = .Health
                        row.SetText(5, FormatStatValue(.Health, .Weight, .Attack, 1))
                        row.SetText(6, FormatStatValue(.Health, .Defense, .Magic, 2))
                        row.SetText(7, CStr(.Id))
                        list.Add(row)
                        row = Nothing
                    End If
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Ids 0 to 12 name the stats that FormatStatValue decorates. Any other id gives an empty
    ''' string.
    ''' </summary>
    Public Function GetStatName(ByVal statId As Integer) As String
        Dim result As String
        Select Case statId
            Case 1
                result = "体力"
            Case 2
                result = "攻撃"
            Case 3
                result = "命中"
            Case 4
                result = "防御"
            Case 5
                result = "回避"
            Case 6
                result = "魔攻"
            Case 7
                result = "魔防"
            Case 8
                result = "早熟"
            Case 9
                result = "晩成"
            Case 10
                result = "根性"
            Case 11
                result = "精神"
            Case 12
                result = "安定"
            Case 0
                result = "なし"
            Case Else
                result = ""
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Kind 1 reveals the bonus by Health: 40 or more shows the exact "+amount", 20 to 39 shows
    ''' "+?", and below 20 shows the unknown text. Any other kind needs more Health: 80 or more
    ''' shows "-amount", or the bare name when amount is 0 or less; 60 to 79 shows "-?" unless
    ''' statId is 0. For example, Health 50 gives the exact text for kind 1 but the unknown text for
    ''' kind 2.
    ''' </summary>
    Public Function FormatStatValue(ByVal health As Integer, ByVal statId As Integer, ByVal amount As Integer, ByVal kind As Integer) As String
        Dim result As String

        If kind = 1 Then
            If health >= 40 Then
                result = GetStatName(statId) & "(+" & CStr(amount) & ")"
            ElseIf health >= 20 Then
                result = GetStatName(statId) & "(+?)"
            Else
                result = "不明"
            End If
        ElseIf health >= 80 Then
            If amount > 0 Then
                result = GetStatName(statId) & "(-" & CStr(amount) & ")"
            Else
                result = GetStatName(statId)
            End If
        ElseIf health >= 60 Then
            If statId > 0 Then
                result = GetStatName(statId) & "(-?)"
            Else
                result = GetStatName(statId)
            End If
        Else
            result = "不明"
        End If

        Return result
    End Function

    Public Function ProgressResearch() As String
        Dim message As String = ""

        ' Runs only while a target is set and the target's stat 11 is below 100. Otherwise the
        ' empty message is returned and nothing changes.
        If researchTarget.ReadValue() > 0 AndAlso GetCompanionValue(CInt(researchTarget.ReadValue()), CType(11, ItemState.StatKind)) < 100 Then
            Dim bonus, growth As Double
            Dim difficulty As Integer = GetCompanionValue(CInt(researchTarget.ReadValue()), CType(8, ItemState.StatKind))
            ' The growth term is sqrt(researchLevel) * 3, so a level of 4 gives 6.
            growth = Math.Sqrt(researchLevel.ReadValue()) * 3
            bonus = Globals.Trophies.SumPerkValues(CType(8, ItemRecord.Grade))
            ' For a Seed that is not negative, the factor is (Seed Mod 5 + 1) / 5, one of 0.2,
            ' 0.4, 0.6, 0.8 or 1.0. A Seed of 3 gives 0.8.
            Dim seedFactor As Double = (Globals.Trophies.Seed Mod 5 + 1) / 5
            ' Points are Fix(((16 - difficulty) / 3 + seedFactor) * growth + bonus), using
            ' floating division. With difficulty 7, level 4, Seed 3 and bonus 0 this is (3 + 0.8)
            ' * 6 = 22.8, truncated to 22. A difficulty above 16 makes the first term negative.
            Dim points As Integer = CInt(Fix(((16 - difficulty) / 3 + seedFactor) * growth + bonus))

            AddResearchPoints(points)
            ' Stat 11 is read again after the points are added, so the completion message appears
            ' on the call that brings it to 100 or more.
            If GetCompanionValue(CInt(researchTarget.ReadValue()), CType(11, ItemState.StatKind)) >= 100 Then
                message = "<color=#ff69b4>" & GetCompanionName(CInt(researchTarget.ReadValue())) & "</color>の研究が終わりました"
            Else
                message = "<color=#ff69b4>" & GetCompanionName(CInt(researchTarget.ReadValue())) & "</color>の研究が進んでいます"
            End If
        End If

        Return message
    End Function

    ''' <summary>
    ''' Zeroing the target stops ProgressResearch. The companion's own research progress is left as
    ''' it is.
    ''' </summary>
    Public Sub ResetResearchProgress()
        researchTarget.WriteValue(0)
        researchLevel.WriteValue(0)
    End Sub

    ''' <summary>
    ''' Counts companions whose Health is at least 100, whether owned or not.
    ''' </summary>
    Public Function CountMaxLevelCompanions() As Integer
        Dim result As Integer = 0

        For Each companion As ItemState In companions
            With companion
                If .Health >= 100 Then
                    result = result + 1
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Needs researchTarget to hold a loaded companion id, or the lookup throws. ProgressResearch
    ''' only calls this after checking that the target is above 0.
    ''' </summary>
    Public Sub AddResearchPoints(ByVal points As Integer)
        Dim companion As ItemState = CType(companions("ID" & researchTarget.ReadValue()), ItemState)
        companion.AdvanceResearch(points)
    End Sub

    ''' <summary>
    ''' Sets the companion id that ProgressResearch advances and the level that feeds its
    ''' square-root growth term.
    ''' </summary>
    Public Sub SetResearchProgress(ByVal targetId As Integer, ByVal level As Integer)
        researchTarget.WriteValue(targetId)
        researchLevel.WriteValue(level)
    End Sub

    Public Function GetResearchTargetId() As Integer
        Return CInt(researchTarget.ReadValue())
    End Function

    ''' <summary>
    ''' Uses the same filter as GetTrainingRows, so it returns True exactly when that list would not
    ''' be empty.
    ''' </summary>
    Public Function HasTrainingCompanion() As Boolean
        Dim result As Boolean = False

        For Each companion As ItemState In companions
            With companion
                If .Count > 0 AndAlso .Health < 100 Then
                    result = True
                    Exit For
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' An id with no loaded companion throws. Production, decipher and research messages all call
    ''' this to get names.
    ''' </summary>
    Public Function GetCompanionName(ByVal companionId As Integer) As String
        Dim companion As ItemState
        Dim result As String = ""
        companion = CType(companions("ID" & companionId), ItemState)
        result = companion.Name
        Return result
    End Function

    Public Function GetCompanionValue(ByVal companionId As Integer, ByVal kind As ItemState.StatKind) As Integer
        Dim companion As ItemState = CType(companions("ID" & companionId), ItemState)
        Return companion.GetStat(kind)
    End Function

    ''' <summary>
    ''' Caps the amount so the total Count of all companions does not go past GetRoomLimitLarge:
    ''' with a limit of 30, a total of 29 and an amount of 3, only 1 is added. When there is no
    ''' room, the amount becomes 0 or less, and the companion is only marked as flagged. An id of 0
    ''' or below does nothing.
    ''' </summary>
    Public Sub ApplyCompanionGain(ByVal companionId As Integer, ByVal amount As Integer)
        If Globals.Trophies.GetRoomLimitLarge() < GetTotalCompanionCount() + amount Then
            amount = Globals.Trophies.GetRoomLimitLarge() - GetTotalCompanionCount()
        End If

        If companionId > 0 Then
            Dim companion As ItemState = CType(companions("ID" & companionId), ItemState)
            If amount > 0 Then
                companion.ApplyCount(amount)
            ElseIf Not companion.IsFlagged Then
                companion.IsFlagged = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The amount goes straight to the companion's SetCount. The room cap in ApplyCompanionGain is
    ''' not applied here.
    ''' </summary>
    Public Sub AddCompanionExp(ByVal companionId As Integer, ByVal amount As Integer)
        Dim companion As ItemState = CType(companions("ID" & companionId), ItemState)
        companion.SetCount(amount)
    End Sub

    ''' <summary>
    ''' Sums Count across every loaded companion. ApplyCompanionGain compares this sum against the
    ''' room limit.
    ''' </summary>
    Public Function GetTotalCompanionCount() As Integer
        Dim result As Integer = 0

        For Each companion As ItemState In companions
            result = result + companion.Count
        Next

        Return result
    End Function

    ''' <summary>
    ''' Lists flagged companions. Column 6 looks up a research name through the companion's Price,
    ''' so that Price must be a loaded research id.
    ''' </summary>
    Public Function GetRecruitedRows() As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList

        For Each companion As ItemState In companions
            With companion
                If .IsFlagged Then
                    row = New SortableRow(7)
                    row.SetText(0, .Name)
                    row(1) = .Cost
                    row.SetText(2, CStr(.Count))
                    row.SetText(3, CStr(.Health))
                    row(3) = .Health
                    row.SetText(4, FormatStatValue(.Health, .Weight, .Attack, 1))
                    row.SetText(5, FormatStatValue(.Health, .Defense, .Magic, 2))
                    row.SetText(6, GetResearchName(.Price))
                    row.SetText(7, CStr(.Id))
                    list.Add(row)
                    row = Nothing
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Lists companions with a Count above 0 whose Health is still below 100, with the same column
    ''' layout as GetCompanionList.
    ''' </summary>
    Public Function GetTrainingRows() As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList

        For Each companion As ItemState In companions
            With companion
                If .Count > 0 AndAlso .Health < 100 Then
                    row = New SortableRow(7)
                    row.SetText(0, CStr(0))
                    row.SetText(1, .Name)
                    row(2) = .Cost
                    row.SetText(3, CStr(.Count))
                    row.SetText(4, CStr(.Health))
                    row(4) = .Health
                    row.SetText(5, FormatStatValue(.Health, .Weight, .Attack, 1))
                    row.SetText(6, FormatStatValue(.Health, .Defense, .Magic, 2))
                    row.SetText(7, CStr(.Id))
                    list.Add(row)
                    row = Nothing
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Lists owned companions, meaning those with a Count above 0, whose Cost is 0 or equals
    ''' elementId.
    ''' </summary>
    Public Function GetCompanionRowsByElement(ByVal elementId As Integer) As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList

        For Each companion As ItemState In companions
            With companion
                If .Count > 0 Then
                    If .Cost = 0 OrElse .Cost = elementId Then
                        row = New SortableRow(7)
                        row.SetText(0, CStr(0))
                        row.SetText(1, .Name)
                        row(2) = .Cost
                        row.SetText(3, CStr(.Count))
                        row.SetText(4, CStr(.Health))
                        row(4) = .Health
                        row.SetText(5, FormatStatValue(.Health, .Weight, .Attack, 1))
                        row.SetText(6, FormatStatValue(.Health, .Defense, .Magic, 2))
                        row.SetText(7, CStr(.Id))
                        list.Add(row)
                        row = Nothing
                    End If
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Needs Health of exactly 100 and a Cost exactly equal to elementId, so a Cost of 0 matches
    ''' only when elementId is 0. Column 6 shows the completion cost, marked through SetAlternate
    ''' when it exceeds the gauge for the companion's element.
    ''' </summary>
    Public Function GetMaxedCompanionRows(ByVal elementId As Integer) As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList

        For Each companion As ItemState In companions
            With companion
                If .Health = 100 AndAlso .Cost = elementId Then
                    row = New SortableRow(7)
                    row.SetText(0, CStr(0))
                    row.SetText(1, .Name)
                    row(2) = .Cost
                    row.SetText(3, CStr(.Count))
                    row.SetText(4, FormatStatValue(.Health, .Weight, .Attack, 1))
                    row.SetText(5, FormatStatValue(.Health, .Defense, .Magic, 2))
                    row.SetText(6, CStr(GetCompanionCompletionCost(.Id)))
                    If GetCompanionCompletionCost(.Id) > GetGaugeValue(CType(.Cost, Element)) Then
                        row.SetAlternate(6, "ff0000")
                    End If
                    row.SetText(7, CStr(.Id))
                    list.Add(row)
                    row = Nothing
                End If
            End With
        Next

        Return list
    End Function
#End Region

#Region "魔力"
    ''' <summary>
    ''' Reads the gauge for the given element. Values outside the enum return 0.
    ''' </summary>
    Public Function GetGaugeValue(ByVal kind As Element) As Integer
        Dim result As Integer
        Select Case kind
            Case Element.None
                result = CInt(noneGauge.ReadValue())
            Case Element.Fire
                result = CInt(fireGauge.ReadValue())
            Case Element.Water
                result = CInt(waterGauge.ReadValue())
            Case Element.Wind
                result = CInt(windGauge.ReadValue())
            Case Element.Earth
                result = CInt(earthGauge.ReadValue())
            Case Else
                result = 0
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Forwards the amount to the matching gauge's Advance. Values outside the enum are ignored.
    ''' </summary>
    Public Sub AddGauge(ByVal kind As Element, ByVal amount As Integer)
        Select Case kind
            Case Element.None
                noneGauge.Advance(amount)
            Case Element.Fire
                fireGauge.Advance(amount)
            Case Element.Water
                waterGauge.Advance(amount)
            Case Element.Wind
                windGauge.Advance(amount)
            Case Element.Earth
                earthGauge.Advance(amount)
        End Select
    End Sub

    ''' <summary>
    ''' Forwards the amount to the matching gauge's Retreat. Values outside the enum are ignored.
    ''' </summary>
    Public Sub ReduceGauge(ByVal kind As Element, ByVal amount As Integer)
        Select Case kind
            Case Element.None
                noneGauge.Retreat(amount)
            Case Element.Fire
                fireGauge.Retreat(amount)
            Case Element.Water
                waterGauge.Retreat(amount)
            Case Element.Wind
                windGauge.Retreat(amount)
            Case Element.Earth
                earthGauge.Retreat(amount)
        End Select
    End Sub
#End Region

#Region "施設"
    ''' <summary>
    ''' Slots 8 and 9 share one label. GetFacilityDescription leaves slot 9 out of page 1, so that
    ''' label appears only once there.
    ''' </summary>
    Public Function GetStatLabel(ByVal slot As CoreData.StatSlot) As String
        Dim result As String
        Select Case slot
            Case CType(1, CoreData.StatSlot)
                result = "体力"
            Case CType(2, CoreData.StatSlot)
                result = "攻撃"
            Case CType(3, CoreData.StatSlot)
                result = "命中"
            Case CType(5, CoreData.StatSlot)
                result = "回避"
            Case CType(4, CoreData.StatSlot)
                result = "防御"
            Case CType(6, CoreData.StatSlot)
                result = "魔攻"
            Case CType(7, CoreData.StatSlot)
                result = "魔防"
            Case CType(11, CoreData.StatSlot)
                result = "精神"
            Case CType(10, CoreData.StatSlot)
                result = "根性"
            Case CType(8, CoreData.StatSlot)
                result = "成長"
            Case CType(12, CoreData.StatSlot)
                result = "安定"
            Case CType(9, CoreData.StatSlot)
                result = "成長"
            Case Else
                result = ""
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Applies the bonus and the experience before reading Grade and Rank, so the trophy claim sees
    ''' the updated Rank. Grades 1 to 4 claim trophy types 2 to 5, with the grade passed as the
    ''' step. Any other grade, or an id with no facility, returns an empty string.
    ''' </summary>
    Public Function UpgradeFacility(ByVal facilityId As Integer, ByVal bonus As Integer, ByVal experience As Integer) As String
        Dim message As String = ""

        For Each facility As CoreData In facilities
            With facility
                If .Id = facilityId Then
                    .RefreshBonus(bonus)
                    .AddExperience(experience)
                    Select Case .Grade
                        Case 1
                            message = Globals.Trophies.ClaimTrophyByStep(CType(2, GameSession.TrophyType), 1, .Rank)
                        Case 2
                            message = Globals.Trophies.ClaimTrophyByStep(CType(3, GameSession.TrophyType), 2, .Rank)
                        Case 3
                            message = Globals.Trophies.ClaimTrophyByStep(CType(4, GameSession.TrophyType), 3, .Rank)
                        Case 4
                            message = Globals.Trophies.ClaimTrophyByStep(CType(5, GameSession.TrophyType), 4, .Rank)
                    End Select
                    Exit For
                End If
            End With
        Next

        Return message
    End Function

    Public Function BuildFacilityStatSummary() As String
        Dim summary As String
        ' Indexes 0 to 4 hold the highest Rank seen for each Grade. Only indexes 1 to 4 are passed
        ' to the trophy check, and a Grade above 4 would fall outside the array.
        Dim maxRanks(4) As Integer

        For Each facility As CoreData In facilities
            With facility
                If .Rank > maxRanks(.Grade) Then
                    maxRanks(.Grade) = .Rank
                End If
            End With
        Next

        summary = Globals.Trophies.ClaimTrophyByStats(CType(6, GameSession.TrophyType), maxRanks(1), maxRanks(2), maxRanks(3), maxRanks(4))
        Return summary
    End Function

    ''' <summary>
    ''' Companion stats 4 and 5 give the facility slot and amount to add, and stats 6 and 7 give the
    ''' slot and amount to subtract. The subtraction is skipped when its slot is 0. An unknown
    ''' facility id changes nothing.
    ''' </summary>
    Public Sub ApplyFacilityBonus(ByVal facilityId As Integer, ByVal companionId As Integer)
        Dim subtractAmount, subtractSlot, addAmount, addSlot As Integer

        For Each facility As CoreData In facilities
            With facility
                If .Id = facilityId Then
                    addSlot = GetCompanionValue(companionId, CType(4, ItemState.StatKind))
                    addAmount = GetCompanionValue(companionId, CType(5, ItemState.StatKind))
                    subtractSlot = GetCompanionValue(companionId, CType(6, ItemState.StatKind))
                    subtractAmount = GetCompanionValue(companionId, CType(7, ItemState.StatKind))
                    .AddToStat(CType(addSlot, CoreData.StatSlot), addAmount)
                    If subtractSlot > 0 Then
                        .SubtractFromStat(CType(subtractSlot, CoreData.StatSlot), subtractAmount)
                    End If
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' The three values go to the first facility with this id. An unknown id changes nothing.
    ''' </summary>
    Public Sub SetFacilityBonus(ByVal facilityId As Integer, ByVal first As Integer, ByVal second As Integer, ByVal third As Integer)
        For Each facility As CoreData In facilities
            With facility
                If .Id = facilityId Then
                    .SetRange(first, second, third)
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' 空いている施設番号を返す
    ''' </summary>
    Private Function GetFreeFacilityId() As Integer
        ' The result is set before each check, so leaving the loop early keeps the first id from 1
        ' to MaxFacilityCount that no facility uses.
        Dim found As Boolean
        Dim result As Integer = 0

        For id As Integer = 1 To MaxFacilityCount
            result = id
            found = False
            For Each facility As CoreData In facilities
                If facility.Id = id Then
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' 空いている施設番号で新しい施設(コア)を追加する
    ''' </summary>
    Public Sub AddFacility(ByVal grade As Integer)
        ' The facility is built with its id and grade, and with "ID" plus the id as its third
        ' argument. It is stored under a key built from its Id.
        Dim facility As CoreData
        Dim id As Integer = GetFreeFacilityId()
        facility = New CoreData(id, grade, "ID" & id)
        facilities.Add(facility, "ID" & facility.Id)
    End Sub

    ''' <summary>
    ''' A missing key makes the Collection lookup throw, which is caught here and reported as False.
    ''' </summary>
    Public Function IsFacilityEnabled(ByVal facilityId As Integer) As Boolean
        Dim result As Boolean
        Try
            Dim facility As CoreData = CType(facilities("ID" & facilityId), CoreData)
            result = facility.IsEmbedded
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Page 0 lists slots 1 to 7, and page 1 lists slots 8, 10, 11 and 12. Any other page, or a
    ''' missing facility, returns an empty string, because the exception is swallowed.
    ''' </summary>
    Public Function GetFacilityDescription(ByVal facilityId As Integer, ByVal page As Integer) As String
        Dim text As String = ""
        Try
            Dim facility As CoreData = CType(facilities("ID" & facilityId), CoreData)
            If page = 0 Then
                For i As Integer = 1 To 7
                    text = Helpers.AppendLine(text, GetStatLabel(CType(i, CoreData.StatSlot)) & " " & CStr(facility(CType(i, CoreData.StatSlot))))
                Next
            ElseIf page = 1 Then
                For i As Integer = 8 To 12
                    If i <> 9 Then
                        text = Helpers.AppendLine(text, GetStatLabel(CType(i, CoreData.StatSlot)) & " " & CStr(facility(CType(i, CoreData.StatSlot))))
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return text
    End Function

    ''' <summary>
    ''' The attribute is forwarded to the facility's GetStatValue. Unlike IsFacilityEnabled, a
    ''' missing id throws here.
    ''' </summary>
    Public Function GetFacilityValue(ByVal facilityId As Integer, ByVal attribute As CoreData.CoreAttribute) As Integer
        Dim facility As CoreData = CType(facilities("ID" & facilityId), CoreData)
        Return facility.GetStatValue(attribute)
    End Function

    Public Function GetFacilityCount() As Integer
        Return facilities.Count
    End Function

    Public Function GetFacilityCapacity() As Integer
        Return MaxFacilityCount
    End Function

    Public Sub RemoveFacility(ByVal facilityId As Integer)
        facilities.Remove("ID" & facilityId)
    End Sub

    ''' <summary>
    ''' Returns the facility stored under the key. A missing id throws from the Collection lookup.
    ''' </summary>
    Public Function GetFacility(ByVal facilityId As Integer) As CoreData
        Return CType(facilities("ID" & facilityId), CoreData)
    End Function

    ''' <summary>
    ''' Sets IsEmbedded, which IsFacilityEnabled reports and which takes the facility out of
    ''' GetUnbuiltFacilityRows.
    ''' </summary>
    Public Sub EnableFacility(ByVal facilityId As Integer)
        Dim facility As CoreData = CType(facilities("ID" & facilityId), CoreData)
        facility.IsEmbedded = True
    End Sub

    ''' <summary>
    ''' Lists facilities for which Globals.Items.IsPetRegistered is False. Grade and ProgressPercent
    ''' are also assigned through the row's indexer.
    ''' </summary>
    Public Function GetFacilityRows() As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList

        For Each facility As CoreData In facilities
            With facility
                If Not Globals.Items.IsPetRegistered(.Id) Then
                    row = New SortableRow(4)
                    row.SetText(0, CStr(0))
                    row(1) = .Grade
                    row.SetText(2, CStr(.Rank))
                    row.SetText(3, CStr(.ProgressPercent))
                    row(3) = .ProgressPercent
                    row.SetText(4, CStr(.Id))
                    list.Add(row)
                    row = Nothing
                End If
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Lists every facility. Column 3 holds the name from GetPetNameByKey when IsPetRegistered is
    ''' True, and is blank otherwise.
    ''' </summary>
    Public Function GetFacilityDetailRows() As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList

        For Each facility As CoreData In facilities
            With facility
                row = New SortableRow(4)
                row(0) = .Grade
                row.SetText(1, CStr(.Rank))
                row.SetText(2, CStr(.ProgressPercent))
                row(2) = .ProgressPercent
                If Not Globals.Items.IsPetRegistered(.Id) Then
                    row.SetText(3, "")
                Else
                    row.SetText(3, Globals.Items.GetPetNameByKey(.Id))
                End If
                row.SetText(4, CStr(.Id))
                list.Add(row)
                row = Nothing
            End With
        Next

        Return list
    End Function

    ''' <summary>
    ''' Requirements 1 to 5 map to 0, 1, 2, 4 and 6, and anything else maps to 5.
    ''' GetFacilityEffectRows treats 0 as having no ticket cost.
    ''' </summary>
    Public Function MapRequirementToTier(ByVal requirement As Integer) As Integer
        Dim result As Integer
        Select Case requirement
            Case 1
                result = 0
            Case 2
                result = 1
            Case 3
                result = 2
            Case 4
                result = 4
            Case 5
                result = 6
            Case Else
                result = 5
        End Select
        Return result
    End Function

    Public Function GetFacilityEffectRows() As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList
        Dim tier As Integer

        For Each facility As CoreData In facilities
            With facility
                If Not Globals.Items.IsPetRegistered(.Id) Then
                    row = New SortableRow(5)
                    row.SetText(0, CStr(0))
                    row(1) = .Grade
                    row.SetText(2, CStr(.Rank))
                    row.SetText(3, CStr(.ProgressPercent))
                    row(3) = .ProgressPercent
                    ' The ticket color comes from the facility Rank through MapRequirementToTier.
                    ' A Rank of 1 maps to tier 0, which leaves the cost cell blank.
                    tier = MapRequirementToTier(.Rank)
                    If tier > 0 Then
                        row.SetText(4, Globals.Trophies.GetTicketName(CType(tier, GameSession.TicketColor)) & " * 1")
                        If Not Globals.Trophies.HasEnoughTickets(CType(tier, GameSession.TicketColor), 1) Then
                            row.SetAlternate(4, "ff0000")
                        End If
                    Else
                        row.SetText(4, "")
                    End If
                    row.SetText(5, CStr(.Id))
                    list.Add(row)
                    row = Nothing
                End If
            End With
        Next

        Return list
    End Function

    Public Function GetUnbuiltFacilityRows() As ArrayList
        Dim row As SortableRow
        Dim list As New ArrayList

        For Each facility As CoreData In facilities
            With facility
                ' Lists only facilities not registered with Globals.Items that are not yet
                ' embedded. Unlike GetFacilityEffectRows, the ticket color here is the Rank
                ' itself.
                If Not Globals.Items.IsPetRegistered(.Id) AndAlso Not .IsEmbedded Then
                    row = New SortableRow(5)
                    row.SetText(0, CStr(0))
                    row(1) = .Grade
                    row.SetText(2, CStr(.Rank))
                    row.SetText(3, CStr(.ProgressPercent))
                    row(3) = .ProgressPercent
                    row.SetText(4, Globals.Trophies.GetTicketName(CType(.Rank, GameSession.TicketColor)) & " * 1")
                    If Not Globals.Trophies.HasEnoughTickets(CType(.Rank, GameSession.TicketColor), 1) Then
                        row.SetAlternate(4, "ff0000")
                    End If
                    row.SetText(5, CStr(.Id))
                    list.Add(row)
                    row = Nothing
                End If
            End With
        Next

        Return list
    End Function
#End Region

#Region "初期化と保存"
    ''' <summary>
    ''' Resets companion values and resyncs research flags while keeping the loaded definitions. It
    ''' empties facilities, production cells and equipment and drops the decipher row. Gauges and
    ''' research counters are not touched here; StartNewGame and DeserializeState write those
    ''' themselves.
    ''' </summary>
    Private Sub ClearAll()
        For Each companion As ItemState In companions
            companion.ResetValues()
        Next

        For Each research As ItemDefinition2 In researchData
            research.SyncFlag()
        Next

        For Each facility As CoreData In facilities
            facilities.Remove("ID" & facility.Id)
        Next

        partyCount = 0

        For Each productionCell As Cell In productionCells
            productionCells.Remove("ID" & productionCell.Id)
        Next

        equipment.Clear()
        decipherRow = Nothing
    End Sub

    ''' <summary>
    ''' Starts from a cleared state, zeroes the gauges and caps each at 9999, clears the research
    ''' target and level, and adds one facility whose grade is mode.
    ''' </summary>
    Public Sub StartNewGame(ByVal mode As Integer)
        ClearAll()

        Dim zero As Integer = 0
        noneGauge.WriteValue(zero)
        fireGauge.WriteValue(zero)
        waterGauge.WriteValue(zero)
        windGauge.WriteValue(zero)
        earthGauge.WriteValue(zero)

        noneGauge.Maximum = 9999
        fireGauge.Maximum = 9999
        waterGauge.Maximum = 9999
        windGauge.Maximum = 9999
        earthGauge.Maximum = 9999

        researchTarget.WriteValue(0)
        researchLevel.WriteValue(0)

        AddFacility(mode)
    End Sub

    ''' <summary>
    ''' Creates empty collections and zeroed counters. ApplyDataSection has to fill the definitions
    ''' before a game is started or loaded.
    ''' </summary>
    Public Sub New()
        manuscripts = New Collection
        compatibilityTable = New Collection
        researchData = New Collection
        companions = New Collection
        facilities = New Collection
        equipment = New Collection
        productionCells = New Collection

        noneGauge = New BoundedCounter(ElementNameNone, 0, "")
        fireGauge = New BoundedCounter(ElementNameFire, 0, "")
        waterGauge = New BoundedCounter(ElementNameWater, 0, "")
        windGauge = New BoundedCounter(ElementNameWind, 0, "")
        earthGauge = New BoundedCounter(ElementNameEarth, 0, "")

        researchTarget = New BoundedCounter("体験版　魔術師の塔", 0, "")
        researchLevel = New BoundedCounter("体験版　魔術師の塔", 0, "")
    End Sub

    ''' <summary>
    ''' Writes 14 parts joined with "/": parts 0 to 4 are the gauges, 5 and 6 the research target
    ''' and level, 7 the companions, 8 the research flags, 9 the facilities, 10 partyCount, 11 the
    ''' production cells, 12 the equipment, and 13 the decipher texts. Records within a part are
    ''' joined with ":" and the trailing separator is removed. A record's own text must not contain
    ''' "/" or ":", or DeserializeState will split it apart.
    ''' </summary>
    Public Function SerializeState() As String
        Dim parts(13) As String

        parts(0) = CStr(noneGauge.ReadValue())
        parts(1) = CStr(fireGauge.ReadValue())
        parts(2) = CStr(waterGauge.ReadValue())
        parts(3) = CStr(windGauge.ReadValue())
        parts(4) = CStr(earthGauge.ReadValue())
        parts(5) = CStr(researchTarget.ReadValue())
        parts(6) = CStr(researchLevel.ReadValue())

        Dim result As String

        For Each companion As ItemState In companions
            parts(7) = parts(7) & companion.Serialize() & ":"
        Next
        parts(7) = Helpers.RemoveLastChar(parts(7))

        For Each research As ItemDefinition2 In researchData
            parts(8) = parts(8) & research.ToSaveString() & ":"
        Next
        parts(8) = Helpers.RemoveLastChar(parts(8))

        For Each facility As CoreData In facilities
            parts(9) = parts(9) & facility.Serialize() & ":"
        Next
        parts(9) = Helpers.RemoveLastChar(parts(9))

        parts(10) = CStr(partyCount)

        For Each productionCell As Cell In productionCells
            parts(11) = parts(11) & productionCell.Serialize() & ":"
        Next
        parts(11) = Helpers.RemoveLastChar(parts(11))

        For Each equip As SaveData In equipment
            parts(12) = parts(12) & equip.Save() & ":"
        Next
        parts(12) = Helpers.RemoveLastChar(parts(12))

        If decipherRow IsNot Nothing Then
            parts(13) = decipherRow.JoinTexts(":")
        Else
            parts(13) = ""
        End If

        result = String.Join("/", parts)

        Return result
    End Function

    Public Sub DeserializeState(ByVal saveString As String)
        Dim parts() As String
        Dim fields() As String
        Dim values() As String

        ' Everything is cleared before parsing. A string with fewer than 12 parts leaves the
        ' collections empty, but the gauges and research counters keep their previous values.
        parts = saveString.Split("/"c)
        '初期化処理
        ClearAll()

        If UBound(parts) >= 11 Then
            noneGauge.WriteValue(CInt(parts(0)))
            fireGauge.WriteValue(CInt(parts(1)))
            waterGauge.WriteValue(CInt(parts(2)))
            windGauge.WriteValue(CInt(parts(3)))
            earthGauge.WriteValue(CInt(parts(4)))
            researchTarget.WriteValue(CInt(parts(5)))
            researchLevel.WriteValue(CInt(parts(6)))

            If parts(7) <> "" Then
                ' Each companion record is matched to a loaded companion by field 0 of its
                ' ";"-split text. Records with unknown ids are ignored.
                fields = parts(7).Split(":"c)
                For i As Integer = 0 To fields.Length - 1
                    If fields(i) <> "" Then
                        values = fields(i).Split(";"c)
                        For Each companion As ItemState In companions
                            With companion
                                If .Id = CInt(values(0)) Then
                                    .Deserialize(fields(i))
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                Next
            End If

            If parts(8) <> "" Then
                fields = parts(8).Split(":"c)
                For i As Integer = 0 To fields.Length - 1
                    ' Only records whose field 1 is 1 turn a flag on. Every other research entry
                    ' keeps the flag that ClearAll's SyncFlag left.
                    values = fields(i).Split(";"c)
                    For Each research As ItemDefinition2 In researchData
                        With research
                            If .Id = CInt(values(0)) AndAlso CInt(values(1)) = 1 Then
                                .SetFlagOn()
                                Exit For
                            End If
                        End With
                    Next
                Next
            End If

            If parts(9) <> "" Then
                fields = parts(9).Split(":"c)
                For i As Integer = 0 To fields.Length - 1
                    ' Facilities are rebuilt from their records. Two records with the same id
                    ' would make the keyed Add throw.
                    Dim facility As CoreData = New CoreData(fields(i))
                    facilities.Add(facility, "ID" & facility.Id)
                Next
            End If

            partyCount = CInt(parts(10))

            If parts(11) <> "" Then
                fields = parts(11).Split(":"c)
                For i As Integer = 0 To fields.Length - 1
                    If fields(i) <> "" Then
                        Dim productionCell As Cell = New Cell(fields(i))
                        productionCells.Add(productionCell, "ID" & productionCell.Id)
                    End If
                Next
            End If

            ' Parts 12 and 13 are optional, so shorter strings still load. Field 0 of each
            ' equipment record is its manuscript id, which is looked up for the name before Load
            ' fills in the rest.
            If UBound(parts) >= 12 AndAlso parts(12) <> "" Then
                fields = parts(12).Split(":"c)
                For i As Integer = 0 To fields.Length - 1
                    If fields(i) <> "" Then
                        values = fields(i).Split(";"c)
                        Dim equip As SaveData = New SaveData(GetManuscriptName(CInt(values(0))))
                        equip.Load(fields(i))
                        equipment.Add(equip, "ID" & equip.Revision)
                    End If
                Next
            End If

            If UBound(parts) >= 13 AndAlso parts(13) <> "" Then
                ' The row's texts are refilled in order from the ":"-split part, so text 0 is the
                ' countdown again.
                decipherRow = New SortableRow(20)
                fields = parts(13).Split(":"c)
                For i As Integer = 0 To fields.Length - 1
                    decipherRow.SetText(i, fields(i))
                Next
            End If
        End If
    End Sub
#End Region

#Region "固定データの読み込み"
    ''' <summary>
    ''' Sections 0, 6, 15 and 16 fill the manuscript, compatibility, research and companion tables.
    ''' Any other section is ignored.
    ''' </summary>
    Public Sub ApplyDataSection(ByVal section As Integer, ByRef strRecord As String)
        Select Case section
            Case 0
                LoadManuscriptData(strRecord)
            Case 6
                LoadCompatibilityData(strRecord)
            Case 15
                LoadResearchData(strRecord)
            Case 16
                LoadCompanionData(strRecord)
        End Select
    End Sub

    Private Sub LoadManuscriptData(ByVal strRecord As String)
        ' CRLF is first turned into CR, so both CR and CRLF line endings split the same way. A
        ' lone LF does not split a line. Each entry is added under its Id, and a repeated Id
        ' throws.
        Dim Data As String = strRecord.Replace(vbCrLf, vbCr)
        Dim vlReco() As String = Data.Split(vbCr)
        Dim definition As ItemDefinition
        Dim vliRowId As Integer

        For vliRowId = 1 To vlReco.Count
            '何も無い行を無視する
            If vlReco(vliRowId - 1) <> "" Then
                definition = New ItemDefinition()
                definition.Parse(vlReco(vliRowId - 1))
                manuscripts.Add(definition, "ID" & definition.Id)
                definition = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compatibility entries are keyed by Slot0, so each layout id may appear only once in the
    ''' data.
    ''' </summary>
    Private Sub LoadCompatibilityData(ByVal strRecord As String)
        Dim Data As String = strRecord.Replace(vbCrLf, vbCr)
        Dim vlReco() As String = Data.Split(vbCr)
        Dim entry As Layout
        Dim vliRowId As Integer

        For vliRowId = 1 To vlReco.Count
            '何も無い行を無視する
            If vlReco(vliRowId - 1) <> "" Then
                entry = New Layout()
                entry.Parse(vlReco(vliRowId - 1))
                compatibilityTable.Add(entry, "ID" & entry.Slot0)
                entry = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each line is parsed with ParseFromString and stored under its Id. A repeated id throws.
    ''' </summary>
    Private Sub LoadResearchData(ByVal strRecord As String)
        Dim Data As String = strRecord.Replace(vbCrLf, vbCr)
        Dim vlReco() As String = Data.Split(vbCr)
        Dim research As ItemDefinition2
        Dim vliRowId As Integer

        For vliRowId = 1 To vlReco.Count
            '何も無い行を無視する
            If vlReco(vliRowId - 1) <> "" Then
                research = New ItemDefinition2()
                research.ParseFromString(vlReco(vliRowId - 1))
                researchData.Add(research, "ID" & research.Id)
                research = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each line is stored under its Id. The companion's changing values start as parsed until
    ''' ClearAll resets them.
    ''' </summary>
    Private Sub LoadCompanionData(ByVal strRecord As String)
        Dim Data As String = strRecord.Replace(vbCrLf, vbCr)
        Dim vlReco() As String = Data.Split(vbCr)
        Dim companion As ItemState
        Dim vliRowId As Integer

        For vliRowId = 1 To vlReco.Count
            '何も無い行を無視する
            If vlReco(vliRowId - 1) <> "" Then
                companion = New ItemState()
                companion.Parse(vlReco(vliRowId - 1))
                companions.Add(companion, "ID" & companion.Id)
                companion = Nothing
            End If
        Next
    End Sub

    Public Sub CheckCompatibilityTable()
        Dim groupEnd As Integer
        Dim matches As Boolean
        Dim otherId, slot, value As Integer

        For Each entry As Layout In compatibilityTable
            With entry
                ' (Slot0 - 1) Mod 20 is the id's zero-based position in its block of 20 ids. Only
                ' positions 4 to 19 take part.
                If (.Slot0 - 1) Mod 20 > 3 Then
                    ' groupEnd is the last id of the block: Slot0 27 gives (1 + 26 \ 20) * 20 =
                    ' 40, so ids 28 to 40 are compared.
                    groupEnd = (1 + (.Slot0 - 1) \ 20) * 20
                    For otherId = .Slot0 + 1 To groupEnd
                        matches = True
                        For slot = 0 To 11
                            value = GetCompatibilityValue(.Slot0, slot)
                            ' Only slot values below 5 are compared. An otherId with no entry
                            ' reads as 0 for every slot.
                            If value < 5 AndAlso GetCompatibilityValue(otherId, slot) <> value Then
                                matches = False
                            End If
                        Next
                    Next
                End If
            End With
        Next
    End Sub
#End Region

    ''' <summary>
    ''' The values match the cases in GetElementName, GetGaugeValue, AddGauge and ReduceGauge.
    ''' Companion stats are cast to Element in CompleteProduction and GetMaxedCompanionRows, and a
    ''' value outside 0 to 4 falls through those Select blocks.
    ''' </summary>
    Public Enum Element As Integer
        None = 0
        Fire = 1
        Water = 2
        Wind = 3
        Earth = 4
    End Enum
End Class
