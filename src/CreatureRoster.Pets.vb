' The partial class CreatureRoster keeps per-pet operations over the Attributes collection. Most
' public methods here find the first entry whose Generation equals the given id, forward a single
' call to it and stop, so an unknown id does nothing in a Sub and gives the default (0, "" or
' False) in a Function. Species and item data are looked up in Traits and Cooldowns by the key
' "ID" plus a number. Age and growth come from Globals.Trophies.TurnIndex minus the pet's Mana
' value, counted in spans of 48 ticks; GetGrowthRate and GetScaledStat feed GetPetStat and
' UpdatePetProgress. Display helpers turn stored numbers into marks and labels, and ApplyDailyCare
' applies the chosen food's effects to one pet per call.
Option Strict Off
Option Explicit On
Partial Public Class CreatureRoster

	'アイテムを格納するコレクションオブジェクト

	'装備品を格納するコレクションオブジェクト

	'ペットを格納するコレクションオブジェクト

	'部隊配置を格納する配列
#Region "ペット関連"
	''' <summary>
	''' Starts at 0 so an unknown id returns 0. GetGrowthRate is evaluated only for the matching
	''' pet, and its interpolated rate is passed to RollBaseStat together with kind.
	''' </summary>
	Public Function GetPetStat(ByVal id As Integer, ByVal kind As CharacterStats2.StatKind) As Integer
		Dim result As Integer = 0
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					result = .RollBaseStat(kind, GetGrowthRate(id))
					Exit For
				End If
			End With
		Next
		Return result
	End Function
	'ペットのスロットを空にする
	Public Sub ResetPet(ByVal id As Integer)
		' Exit Sub stops at the first match, so if two entries share a Generation value, only the
		' earlier one in enumeration order gets SaveStatSnapshot.
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.SaveStatSnapshot()
					Exit Sub
				End If
			End With
		Next
	End Sub
	'ペットのユーザー名を得る
	Public Function GetPetText(ByVal id As Integer) As String
		Dim result As String = ""
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					' Returns "" when no pet has this id; otherwise returns whatever
					' BuildLevelUpMessage gives for the first match.
					result = .BuildLevelUpMessage
					Exit For
				End If
			End With
		Next
		Return result
	End Function
	''' <summary>
	''' SetPetTraining and SetPetMood both call AddStamina with the caller's value, and SetPetHunger
	''' and SetPetEnergy both call ReduceStamina, so each pair has the same effect on the pet.
	''' </summary>
	Public Sub SetPetTraining(ByVal id As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.AddStamina(value)
					Exit Sub
				End If
			End With
		Next
	End Sub
	Public Sub SetPetHunger(ByVal id As Integer, ByVal value As Integer)

		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.ReduceStamina(value)
					Exit Sub
				End If
			End With
		Next
	End Sub
	''' <summary>
	''' Returns False for an unknown id. For a match, the amount and the age-interpolated species
	''' value from GetScaledStat go to AddExperience, and its Boolean is passed back unchanged.
	''' </summary>
	Public Function UpdatePetProgress(ByVal id As Integer, ByVal amount As Integer) As Boolean
		Dim result As Boolean = False
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					result = .AddExperience(amount, GetScaledStat(id))
					Exit For
				End If
			End With
		Next
		Return result
	End Function
	'ペットのアイテムスロットにアイテムを設定
	Public Sub ApplyPetCare(ByVal id As Integer, ByVal slot As Integer)
		' The slot number is used both as the buff slot and as the first argument of
		' GetEquipmentValue, read under DojoStat.Spirit. The value is stored first, and then
		' ClearBuffTurns resets that slot's turn count.
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.SetBuffValue(slot, GetEquipmentValue(slot, DojoRecord.DojoStat.Spirit))
					.ClearBuffTurns(slot)
					Exit Sub
				End If
			End With
		Next
	End Sub
	'ペットの戦闘時のアイテムスロットにアイテムを設定
	Public Sub SetPetRate(ByVal id As Integer, ByVal slot As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					' Unlike ConfigurePet, which passes the caller's turn count to SetBuff, this
					' always passes a fixed 6 as the third argument to AddBuff.
					.AddBuff(slot, value, 6)
					Exit Sub
				End If
			End With
		Next
	End Sub
	'ペットの戦闘時の固有魔法を設定
	Public Sub ConfigurePet(ByVal id As Integer, ByVal slot As Integer, ByVal value As Integer, ByVal turns As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.SetBuff(slot, value, turns)
					Exit Sub
				End If
			End With
		Next
	End Sub
	'ペットの戦闘時の魔法を設定
	Public Sub SetPetPair(ByVal id As Integer, ByVal slot As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					' Only the turn count of the slot changes here; the buff value is left as it
					' is.
					.SetBuffTurns(slot, value)
					Exit Sub
				End If
			End With
		Next
	End Sub

	Public Sub SetPetMood(ByVal id As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.AddStamina(value)
					Exit Sub
				End If
			End With
		Next
	End Sub
	Public Sub SetPetEnergy(ByVal id As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.ReduceStamina(value)
					Exit Sub
				End If
			End With
		Next
	End Sub
	''' <summary>
	''' SetPetBonus and SetPetLimit move Hunger up and down, and SetPetCounter and SetPetRest do the
	''' same for Fatigue, each by the caller's value.
	''' </summary>
	Public Sub SetPetBonus(ByVal id As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.AddHunger(value)
					Exit Sub
				End If
			End With
		Next
	End Sub

	Public Sub SetPetLimit(ByVal id As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.ReduceHunger(value)
					Exit Sub
				End If
			End With
		Next
	End Sub
	Public Sub SetPetCounter(ByVal id As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.AddFatigue(value)
					Exit Sub
				End If
			End With
		Next
	End Sub
	Public Sub SetPetRest(ByVal id As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.ReduceFatigue(value)
					Exit Sub
				End If
			End With
		Next
	End Sub
	''' <summary>
	''' Private helper that lowers HP through ReduceHp on the first pet matching id.
	''' </summary>
	Private Sub SetPetFlag(ByVal id As Integer, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.ReduceHp(value)
					Exit Sub
				End If
			End With
		Next
	End Sub
	'===========================================================================================
	'-ペットを逃がす
	'-int 逃がすペットID
	'===========================================================================================
	Public Sub FinishPet(ByVal id As Integer)
		' For the first matching pet this calls IncreaseRank; no entry is removed from Attributes
		' here.
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					.IncreaseRank()
					Exit Sub
				End If
			End With
		Next
	End Sub
	'===========================================================================================
	'-ペットにアイテムを装備する
	'-int ペットID
	'-int 装備したいスロット
	'-int アイテムID
	'===========================================================================================
	Public Sub RecordPetEvent(ByVal id As Integer, ByVal slot As Integer, ByVal itemId As Integer)
		' slot and itemId are passed through unchanged, without range checks.
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					' Records the action at the current TurnIndex tick.
					.AddAction(Globals.Trophies.TurnIndex, slot, itemId)
					Exit Sub
				End If
			End With
		Next
	End Sub

	'===========================================================================================
	'-指定部隊にペットが配置しているかを返す
	'-int 部隊ID
	'===========================================================================================
	Public Function IsPetAvailable(ByVal unitId As Integer) As Boolean
		' Starts True and scans exactly four entries of _slots (indices 0 to 3), so _slots must
		' hold at least four elements. It returns False as soon as one slot in Phase Stage3 has
		' Attack equal to unitId; True therefore means no such slot exists.
		Dim result As Boolean = True
		For i As Integer = 0 To 3
			With _slots(i)
				If .Phase = CharacterStats.Phase2.Stage3 Then
					If .Attack = unitId Then
						result = False
						Exit For
					End If
				End If
			End With
		Next
		Return result
	End Function
	'===========================================================================================
	'-指定部隊に配置しているペット名を返す
	'-int 部隊ID
	'===========================================================================================
	Public Function GetSlotName(ByVal unitId As Integer) As String
		' Uses the same match condition as IsPetAvailable, so both find the same slot. Here the
		' result is the player name looked up by that slot's OwnerId, or "" when none matches.
		Dim result As String = ""
		For i As Integer = 0 To 3
			With _slots(i)
				If .Phase = CharacterStats.Phase2.Stage3 Then
					If .Attack = unitId Then
						result = GetPlayerName(.OwnerId)
						Exit For
					End If
				End If
			End With
		Next
		Return result
	End Function
	''' <summary>
	''' Compares petName with each Name using =. The result is True when no pet has that name, which
	''' includes an empty Attributes collection.
	''' </summary>
	Public Function IsPetNameFree(ByVal petName As String) As Boolean
		Dim result As Boolean = True
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Name = petName Then
					result = False
					Exit For
				End If
			End With
		Next
		Return result
	End Function
#End Region
#Region "アイテムの達の設定情報系"

	Public Function GetSpeciesValue(ByVal speciesId As Integer, ByVal stage As Integer) As Integer
		' The species record is fetched by concatenating "ID" with the number and cast to
		' UnitData. GetStat(stage) is returned unchanged.
		Dim unit As UnitData = CType(Traits.Item("ID" & speciesId), UnitData)
		Dim value As Integer
		value = unit.GetStat(stage)


		Return value
	End Function
	Private Function GetSpeciesShortName(ByVal speciesId As Integer) As String
		Dim unit As UnitData = CType(Traits.Item("ID" & speciesId), UnitData)
		Dim result As String
		result = unit.UnitGroup
		Return result
	End Function
	Public Function GetSpeciesLongName(ByVal speciesId As Integer) As String
		Dim unit As UnitData = CType(Traits.Item("ID" & speciesId), UnitData)
		Dim result As String
		result = unit.UnitName
		Return result
	End Function
	Public Function GetGrowthFactor(ByVal speciesId As Integer, ByVal stage As Integer) As Double
		Dim unit As UnitData = CType(Traits.Item("ID" & speciesId), UnitData)
		Dim factor As Double
		' factor first takes the raw GetStat value as a Double. The Select overwrites it only for
		' values 0 through 10, so for example a stat of 4 gives 1.1, while a stat of 12 is
		' returned as 12.0.
		factor = unit.GetStat(stage)

		Select Case unit.GetStat(stage)
			Case 0
				factor = 0.2
			Case 1
				factor = 0.5
			Case 2
				factor = 0.7
			Case 3
				factor = 0.9
			Case 4
				factor = 1.1
			Case 5
				factor = 1.3
			Case 6
				factor = 1.5
			Case 7
				factor = 1.7
			Case 8
				factor = 2
			Case 9
				factor = 2.3
			Case 10
				factor = 2.7
		End Select

		Return factor
	End Function
	Public Function GetGrowthRate(ByVal id As Integer) As Double
		Dim age As Integer
		Dim rate As Double
		Dim speciesId As Integer
		Dim weeks As Integer
		' Growth uses the Focus field as the species number, and the age is counted from the Mana
		' field.
		speciesId = GetPlayerCategoryValue(id, CharacterStats2.StatusField.Focus)
		' Age counts whole spans of 48 ticks of TurnIndex since the Mana value, and weeks holds the
		' remainder (0 to 47). With 100 ticks elapsed, age is 2 and weeks is 4.
		age = (Globals.Trophies.TurnIndex - (GetPlayerCategoryValue(id, CharacterStats2.StatusField.Mana))) \ 48
		' TurnIndex is read again for weeks. If TurnIndex is below Mana, the \ division truncates
		' toward zero, so age becomes 0 and weeks becomes negative.
		weeks = (Globals.Trophies.TurnIndex - GetPlayerCategoryValue(id, CharacterStats2.StatusField.Mana) - age * 48)
		' This is linear interpolation between the factors at age and age + 1, weighted by weeks /
		' 48. With factors 0.9 and 1.1 and weeks 12: (1.1 - 0.9) / 48 * 12 + 0.9 = 0.95.
		rate = (GetGrowthFactor(speciesId, age + 1) - GetGrowthFactor(speciesId, age)) / 48 * weeks + GetGrowthFactor(speciesId, age)
		Return rate
	End Function
	Public Function GetScaledStat(ByVal id As Integer) As Double
		Dim age As Integer
		Dim stat As Double
		Dim speciesId As Integer
		Dim weeks As Integer
		' The species and age come from the same fields as in GetGrowthRate.
		speciesId = GetPlayerCategoryValue(id, CharacterStats2.StatusField.Focus)
		age = (Globals.Trophies.TurnIndex - (GetPlayerCategoryValue(id, CharacterStats2.StatusField.Mana))) \ 48
		weeks = (Globals.Trophies.TurnIndex - GetPlayerCategoryValue(id, CharacterStats2.StatusField.Mana) - age * 48)
		' Same interpolation as GetGrowthRate, but on the raw species stat values. Their Integer
		' difference becomes a Double through /. With values 10 and 16 and weeks 24: 6 / 48 * 24 +
		' 10 = 13.
		stat = (GetSpeciesValue(speciesId, age + 1) - GetSpeciesValue(speciesId, age)) / 48 * weeks + GetSpeciesValue(speciesId, age)
		Return stat
	End Function
	'===============================================================================
	'- 能力一覧用、年齢を取得する
	'- int　年齢を取得したいペットID
	'===============================================================================
	Public Function GetPetAge(ByVal id As Integer) As Integer
		Dim age As Integer
		' Counts only whole spans of 48 ticks, so 100 elapsed ticks give age 2, and 47 give 0.
		age = (Globals.Trophies.TurnIndex - (GetPlayerCategoryValue(id, CharacterStats2.StatusField.Mana))) \ 48
		Return age
	End Function
	'===============================================================================
	'- 能力一覧用、年齢から大体の成長速度を取得する
	'- int　年齢を取得したいペットID
	'===============================================================================
	Public Function GetGrowthComment(ByVal id As Integer) As String
		Dim result As String
		Dim rate As Double

		rate = GetGrowthRate(id)


		' The bands are checked top-down with strict upper bounds: below 0.6, 0.9, 1.3, 1.8, and
		' everything else. A rate of 0.95 falls in the third band, and exactly 1.8 falls in the
		' last.
		Select Case rate
			Case Is < 0.6
				result = "伸び悩んでいます"
			Case Is < 0.9
				result = "あまり成長しません"
			Case Is < 1.3
				result = "それなりに成長します"
			Case Is < 1.8
				result = "かなり成長期です"
			Case Else
				result = "非常に成長します"
		End Select
		' The pet's name is wrapped in a color tag for the display, followed by は and the phrase
		' picked above.
		result = "<color=#bfbfdf>" & GetPlayerName(id) & "</color>は" & result

		Return result
	End Function
	Public Function GetPetInfo(ByVal id As Integer, ByVal infoKind As Integer) As String
		'呼び出されたステータスを返す関数
		'生年月日等は、週や月で返す
		Dim result As String = ""
		' The cases are matched by value, so their order in the listing (5 before 3) has no
		' effect. An infoKind with no case returns "".
		Select Case infoKind
			Case 0
				result = CStr(GetPetAge(id)) & "歳"
				' With perk 31 active, the raw TotalExp number is shown. Otherwise a mark is
				' picked in steps of 12, so TotalExp 30 gives ○ (at least 24) and 11 gives ×.
				If Globals.Trophies.IsPerkActive(31) = True Then
					result &= "(" & CStr(GetPlayerCategoryValue(id, CharacterStats2.StatusField.TotalExp)) & ")"
				Else
					Dim mark As String = ""
					Select Case GetPlayerCategoryValue(id, CharacterStats2.StatusField.TotalExp)
						Case Is >= 48
							mark = "☆"
						Case Is >= 36
							mark = "◎"
						Case Is >= 24
							mark = "○"
						Case Is >= 12
							mark = "△"
						Case Else
							mark = "×"
					End Select
					result &= "(" & mark & ")"
				End If
			Case 1
				Dim birthWeek As Integer
				birthWeek = GetPlayerCategoryValue(id, CharacterStats2.StatusField.Mana)
				' The Mana value is reduced modulo 48, then split into 12 months of 4 weeks each.
				' Mana 100 gives 100 Mod 48 = 4, so month 4 \ 4 + 1 = 2, and week 100 Mod 4 + 1 =
				' 1.
				result = (birthWeek Mod 48) \ 4 + 1 & "月" & birthWeek Mod 4 + 1 & "週"
			Case 2
				' The species record comes from the Focus field, the same source GetGrowthRate
				' uses. Its rate is mapped to marks with the thresholds of GetGrowthComment.
				With CType(Traits.Item("ID" & CStr(GetPlayerCategoryValue(id, CharacterStats2.StatusField.Focus))), UnitData)
					Dim rate As Double
					rate = GetGrowthRate(id)
					Dim mark As String
					mark = ""
					Select Case rate
						Case Is < 0.6
							mark = "×"
						Case Is < 0.9
							mark = "△"
						Case Is < 1.3
							mark = "○"
						Case Is < 1.8
							mark = "◎"
						Case Else
							mark = "☆"
					End Select

					' With perk 33 active, the full UnitName is shown with the rate rounded to one
					' decimal, for example ◎1.4. Otherwise only UnitGroup and the mark are shown.
					If Globals.Trophies.IsPerkActive(33) = True Then
						result = .UnitName & "(" & mark & Math.Round(rate, 1) & ")"
					Else
						result = .UnitGroup & "(" & mark & ")"
					End If

					' This check runs after the text is built. When CurrentHp is above 0 and
					' GetMemberStage(id, 0) is 0, it replaces any earlier output, including the
					' perk 33 form.
					If GetPlayerCategoryValue(id, CharacterStats2.StatusField.CurrentHp) > 0 Then
						If GetMemberStage(id, 0) = 0 Then
							result = "不明"
						End If
					End If
				End With
			Case 5
				' Luck holds the food number written by SetPetStage. Pets whose slot status is
				' Stage5 show 離乳食 instead of that food's name.
				If GetSlotStatus(id) <> CharacterStats.Phase2.Stage5 Then
					result = GetFoodName(GetPlayerCategoryValue(id, CharacterStats2.StatusField.Luck))
				Else
					result = "離乳食"
				End If
			Case 3
				Dim level As Integer
				level = GetPlayerCategoryValue(id, CharacterStats2.StatusField.Hunger)
				' The upper bounds are inclusive in steps of 20, so Hunger 40 gives △ and 81 gives
				' ☆.
				Select Case level
					Case Is <= 20
						result = "×"
					Case Is <= 40
						result = "△"
					Case Is <= 60
						result = "○"
					Case Is <= 80
						result = "◎"
					Case Else
						result = "☆"
				End Select
			Case 4
				Dim level As Integer
				level = GetPlayerCategoryValue(id, CharacterStats2.StatusField.Fatigue)
				' These Fatigue bands are uneven: at most 100, 250, 500, 800, then anything
				' higher.
				Select Case level
					Case Is <= 100
						result = "×"
					Case Is <= 250
						result = "△"
					Case Is <= 500
						result = "○"
					Case Is <= 800
						result = "◎"
					Case Else
						result = "☆"
				End Select
			Case 6

				' The Karma value is cast to SkillSlot and named when CurrentHp is exactly 0 or
				' GetMemberStage(id, 4) is 1. In every other case the text is 不明.
				If GetPlayerCategoryValue(id, CharacterStats2.StatusField.CurrentHp) = 0 Then
					result = GetTraitName(CType(GetPlayerCategoryValue(id, CharacterStats2.StatusField.Karma), CharacterStats2.SkillSlot))
				ElseIf GetMemberStage(id, 4) = 1 Then
					result = GetTraitName(CType(GetPlayerCategoryValue(id, CharacterStats2.StatusField.Karma), CharacterStats2.SkillSlot))
				Else
					result = "不明"
				End If
			Case 7
				' ActionCount is printed before 戦 and UnfinishedActions before 勝.
				result = CStr(GetPlayerCategoryValue(id, CharacterStats2.StatusField.ActionCount)) & "戦" & GetPlayerCategoryValue(id, CharacterStats2.StatusField.UnfinishedActions) & "勝"
		End Select
		Return result
	End Function
	Public Function CheckPetFlag(ByVal id As Integer, ByVal kind As CharacterStats2.AptitudeKind) As Boolean
		Dim result As Boolean
		Dim speciesId As Integer
		' The species number here comes from the Rarity field, not from Focus as in the growth
		' methods.
		speciesId = GetPlayerCategoryValue(id, CharacterStats2.StatusField.Rarity)
		result = CheckCompatibility(speciesId, kind)
		Return result
	End Function
	Public Sub GetTraitLevels(ByVal trait As CharacterStats2.SkillSlot, ByRef first As Integer, ByRef second As Integer)
		'-性格idを2つのIDに変換
		Select Case trait
			Case CharacterStats2.SkillSlot.Slot1
				first = 1
				second = 1
			Case CharacterStats2.SkillSlot.Slot2
				first = 1
				second = 2
			Case CharacterStats2.SkillSlot.Slot3
				first = 1
				second = 3
			Case CharacterStats2.SkillSlot.Slot4
				first = 1
				second = 4
			Case CharacterStats2.SkillSlot.Slot5
				first = 1
				second = 5
			Case CharacterStats2.SkillSlot.Slot6
				first = 2
				second = 1
			Case CharacterStats2.SkillSlot.Slot7
				first = 2
				second = 2
			Case CharacterStats2.SkillSlot.Slot8
				first = 2
				second = 3
			Case CharacterStats2.SkillSlot.Slot9
				first = 2
				second = 4
			Case CharacterStats2.SkillSlot.Slot10
				first = 2
				second = 5
			Case CharacterStats2.SkillSlot.Slot11
				first = 3
				second = 1
			Case CharacterStats2.SkillSlot.Slot12
				first = 3
				second = 2
			Case CharacterStats2.SkillSlot.Slot13
				first = 3
				second = 3
			Case CharacterStats2.SkillSlot.Slot14
				first = 3
				second = 4
			Case CharacterStats2.SkillSlot.Slot15
				first = 3
				second = 5
			Case CharacterStats2.SkillSlot.Slot16
				first = 4
				second = 1
			Case CharacterStats2.SkillSlot.Slot17
				first = 4
				second = 2
			Case CharacterStats2.SkillSlot.Slot18
				first = 4
				second = 3
			Case CharacterStats2.SkillSlot.Slot19
				first = 4
				second = 4
			Case CharacterStats2.SkillSlot.Slot20
				first = 4
				second = 5
			Case CharacterStats2.SkillSlot.Slot21
				first = 5
				second = 1
			Case CharacterStats2.SkillSlot.Slot22
				first = 5
				second = 2
			Case CharacterStats2.SkillSlot.Slot23
				first = 5
				second = 3
			Case CharacterStats2.SkillSlot.Slot24
				first = 5
				second = 4
			Case CharacterStats2.SkillSlot.Slot25
				first = 5
				second = 5
		End Select
	End Sub
	Public Function GetTraitName(ByVal trait As CharacterStats2.SkillSlot) As String
		Dim result As String = ""
		' Each of the 25 SkillSlot values has its own label; any other value returns "".
		Select Case trait
			Case CharacterStats2.SkillSlot.Slot1
				result = "臆病"
			Case CharacterStats2.SkillSlot.Slot2
				result = "うっかりや"
			Case CharacterStats2.SkillSlot.Slot3
				result = "寂しがり"
			Case CharacterStats2.SkillSlot.Slot4
				result = "おとなしい"
			Case CharacterStats2.SkillSlot.Slot5
				result = "おっとり"
			Case CharacterStats2.SkillSlot.Slot6
				result = "気紛れ"
			Case CharacterStats2.SkillSlot.Slot7
				result = "控えめ"
			Case CharacterStats2.SkillSlot.Slot8
				result = "テレや"
			Case CharacterStats2.SkillSlot.Slot9
				result = "慎重"
			Case CharacterStats2.SkillSlot.Slot10
				result = "穏やか"
			Case CharacterStats2.SkillSlot.Slot11
				result = "せっかち"
			Case CharacterStats2.SkillSlot.Slot12
				result = "能天気"
			Case CharacterStats2.SkillSlot.Slot13
				result = "素直"
			Case CharacterStats2.SkillSlot.Slot14
				result = "のんき"
			Case CharacterStats2.SkillSlot.Slot15
				result = "冷静"
			Case CharacterStats2.SkillSlot.Slot16
				result = "やんちゃ"
			Case CharacterStats2.SkillSlot.Slot17
				result = "無邪気"
			Case CharacterStats2.SkillSlot.Slot18
				result = "生意気"
			Case CharacterStats2.SkillSlot.Slot19
				result = "図太い"
			Case CharacterStats2.SkillSlot.Slot20
				result = "陽気"
			Case CharacterStats2.SkillSlot.Slot21
				result = "腕白"
			Case CharacterStats2.SkillSlot.Slot22
				result = "意地っ張り"
			Case CharacterStats2.SkillSlot.Slot23
				result = "がんばりや"
			Case CharacterStats2.SkillSlot.Slot24
				result = "真面目"
			Case CharacterStats2.SkillSlot.Slot25
				result = "勇敢"
		End Select

		Return result
	End Function
#End Region
	Public Function GetSkillValue(ByVal itemId As Integer, ByVal category As ItemData.ItemCategory) As Integer
		Dim value As Integer

		' Any exception thrown by the lookup, the cast to ItemData or GetField makes the result 0,
		' so callers cannot tell a missing item from a stored 0.
		Try
			Dim item As ItemData = CType(Cooldowns.Item("ID" & itemId), ItemData)
			value = item.GetField(category)
		Catch ex As Exception
			value = 0
		End Try

		Return value
	End Function
#Region "えさ関連"
	Public Function GetFoodName(ByVal food As Integer) As String
		Dim result As String = ""
		' Food numbers 1 to 6 are the same numbers that SetPetStage stores and that GetFoodPrice
		' and ApplyDailyCare read.
		Select Case food
			Case 1
				result = "ジャンク"
			Case 2
				result = "基本食"
			Case 3
				result = "バランス食"
			Case 4
				result = "苦いえさ"
			Case 5
				result = "甘いえさ"
			Case 6
				result = "豪華なえさ"
			Case Else
				result = "エラー"
		End Select
		Return result
	End Function
	Public Function BuildFoodList() As ArrayList
		Dim list As New ArrayList
		For food As Integer = 1 To 6
			Dim row As SortableRow
			' Columns 0 to 3 are written: a constant 0, the label, the price as text, and the food
			' number. The list holds six rows in food order 1 to 6.
			row = New SortableRow(3)
			row.SetText(0, 0)
			row.SetText(1, GetFoodName(food))
			row.SetText(2, CStr(GetFoodPrice(food)))
			row.SetText(3, food)
			list.Add(row)
		Next
		Return list
	End Function
	Public Function GetFoodPrice(ByVal food As Integer) As Integer
		Dim price As Integer
		' Any number outside 1 to 6 costs 0, the same as food 1; food 6 costs 500.
		Select Case food
			Case 1
				price = 0
			Case 2
				price = 10
			Case 3
				price = 25
			Case 4
				price = 50
			Case 5
				price = 100
			Case 6
				price = 500
			Case Else
				price = 0
		End Select
		Return price
	End Function
	''===========================================================================================
	''-ペットのえさを設定する
	''-int ペットのID
	''-int   あげるえさ  1=ジャンク 2=基本食 3=バランス食 4=苦味虫セットえさ 5=甘みのあるえさ 6=豪華えさ
	''===========================================================================================
	Public Sub SetPetStage(ByVal id As Integer, ByVal food As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					' The food number is stored in Luck without a range check. A value outside 1
					' to 6 then shows as エラー, costs 0, and has no effect in the first Select of
					' ApplyDailyCare.
					.Luck = food
					Exit Sub
				End If
			End With
		Next
	End Sub
	'-現在全てのペットのえさの値段を返す
	Public Function CalcTotalCost() As Integer
		' Every pet is charged. A Stage5 pet costs a flat 10 whatever its Luck is, so pets on
		' foods 3 and 6 plus one Stage5 pet give 25 + 500 + 10 = 535.
		Dim total As Integer = 0
		For Each pet As CharacterStats2 In Attributes
			With pet
				If GetSlotStatus(.Generation) <> CharacterStats.Phase2.Stage5 Then
					total += GetFoodPrice(.Luck)
				Else
					total += 10
				End If
			End With
		Next
		Return total
	End Function

	Public Sub ApplyDailyCare(ByVal id As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					' A pet whose slot status is Stage5 takes the Else branch below, which only
					' lowers TotalExp by 1.
					If GetSlotStatus(.Generation) <> CharacterStats.Phase2.Stage5 Then
						'えさをやる
						Select Case .Luck
							Case 1
								.ReduceTotalExp(2)
								.ReduceStamina(2)
								.ReduceFatigue(15)
								.ReduceHunger(5)
							Case 2
								.ReduceTotalExp(1)
								.ReduceStamina(4)
							Case 3
								.ReduceTotalExp(1)
								.ReduceStamina(8)
								.AddFatigue(1)
							Case 4
								.ReduceTotalExp(1)
								.ReduceStamina(16)
								.AddHunger(1)
							Case 5
								.ReduceTotalExp(1)
								.ReduceStamina(24)
								.AddFatigue(2)
								.AddHunger(1)
							Case 6
								.ReduceTotalExp(1)
								.ReduceStamina(48)
								.AddHunger(2)
								.AddFatigue(5)
						End Select
						'えさの好みを表す魂から
						'えさによって魂を変化させる
						Select Case .GetStamina
							Case Is >= 90
								.ReduceTotalExp(2)
								.ReduceFatigue(15)
								.ReduceHunger(3)
							Case Is >= 80
								.ReduceTotalExp(1)
								.ReduceFatigue(8)
								.ReduceHunger(2)
							Case Is >= 70
								.ReduceFatigue(3)
								.ReduceHunger(1)
								If (Globals.Trophies.Seed + GetSlotValue(id, CharacterStats.StatKind.Wins)) Mod 2 = 0 Then
									.ReduceTotalExp(1)
								End If
							Case Is >= 60
								If (Globals.Trophies.Seed + GetSlotValue(id, CharacterStats.StatKind.Wins)) Mod 3 = 0 Then
									.ReduceTotalExp(1)
								End If
								If (Globals.Trophies.Seed + GetSlotValue(id, CharacterStats.StatKind.Wins)) Mod 2 = 0 Then
									.ReduceHunger(1)
									.ReduceFatigue(1)
								End If
							Case Is >= 50
								If (Globals.Trophies.Seed + GetSlotValue(id, CharacterStats.StatKind.Wins)) Mod 2 = 0 Then
									.ReduceHunger(1)
								End If
							Case Is >= 40
								If (Globals.Trophies.Seed + GetSlotValue(id, CharacterStats.StatKind.Wins)) Mod 3 = 0 Then
									.ReduceHunger(1)
								End If
							Case Is >= 30
								If (Globals.Trophies.Seed + GetSlotValue(id, CharacterStats.StatKind.Wins)) Mod 4 = 0 Then
									.ReduceHunger(1)
								End If
							Case Is >= 20
								If (Globals.Trophies.Seed + GetSlotValue(id, CharacterStats.StatKind.Wins)) Mod 3 = 0 Then
									.AddHunger(1)
									.AddFatigue(1)
								End If
							Case Is >= 10
								If (Globals.Trophies.Seed + GetSlotValue(id, CharacterStats.StatKind.Wins)) Mod 2 = 0 Then
									.AddHunger(1)
								End If
								.AddFatigue(1)
							Case Else
								.AddHunger(1)
								.AddFatigue(2)
						End Select
						'ここでペットが成長してしまう
						Dim hungerBonus As Integer
						Dim fatigueBonus As Integer
						' The summed perk values for Grade5 raise Hunger and those for Grade7
						' raise Fatigue, each only when the sum is positive.
						hungerBonus = Globals.Trophies.SumPerkValues(ItemRecord.Grade.Grade5)
						If hungerBonus > 0 Then
							.AddHunger(hungerBonus)
						End If
						fatigueBonus = Globals.Trophies.SumPerkValues(ItemRecord.Grade.Grade7)
						' Both this Exit Sub and the one after AddFatigue end the method at the
						' first matching pet. In the Stage5 branch the loop instead goes on, so
						' any further entry with the same Generation would also lose 1 TotalExp.
						If fatigueBonus <= 0 Then Exit Sub
						.AddFatigue(fatigueBonus)

						Exit Sub
					Else
						.ReduceTotalExp(1)
					End If
				End If
			End With
		Next
	End Sub
#End Region
	'-引数を持つ部隊に配置されているペットがいるか
	'-int 部隊ID
	Public Function IsPetRegistered(ByVal unitId As Integer) As Boolean
		' Matches on the pet's Bonus field, whereas IsPetAvailable and GetSlotName look at the
		' Attack value of _slots.
		Dim result As Boolean = False
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Bonus = unitId Then
					result = True
					Exit For
				End If
			End With
		Next
		Return result
	End Function
	Public Function GetPetNumeric(ByVal id As Integer, ByVal kind As CharacterStats2.AptitudeKind) As Integer
		' Returns 0 when no pet has this id.
		Dim result As Integer = 0
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					result = .GetAptitude(kind)
					Exit For
				End If
			End With
		Next
		Return result
	End Function

	''' <summary>
	''' A value for an unknown id is discarded without notice.
	''' </summary>
	Public Sub SetPetNumeric(ByVal id As Integer, ByVal kind As CharacterStats2.AptitudeKind, ByVal value As Integer)
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then

					.SetAptitude(kind, value)
					Exit Sub
				End If
			End With
		Next
	End Sub

	Public Function GetPetNameByCode(ByVal code As Integer) As String
		Dim result As String
		Dim found As Boolean
		result = ""
		found = False
		' found is reset for each pet, and the aptitudes 1 to 6 are checked in order. The first
		' pet with any aptitude equal to code gives its Name, and found then ends the outer loop.
		For Each pet As CharacterStats2 In Attributes
			With pet
				found = False
				For i As Integer = 1 To 6
					If .GetAptitude(i) = code Then
						result = .Name
						found = True
						Exit For
					End If
				Next
				If found = True Then Exit For
			End With
		Next
		Return result
	End Function
	Public Function GetPetNameByKey(ByVal unitId As Integer) As String
		Dim result As String = ""
		' The name comes from the first pet whose Bonus equals unitId, or "" if none does.
		For Each pet As CharacterStats2 In Attributes
			With pet
				If unitId = .Bonus Then
					result = .Name
					Exit For
				End If
			End With
		Next
		Return result
	End Function
	Public Function IsPetReady(ByVal id As Integer) As Boolean
		' An unknown id gives False; otherwise the result is CheckCompletion's value.
		Dim result As Boolean = False
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					result = .CheckCompletion()
					Exit For
				End If
			End With
		Next
		Return result
	End Function
	Public Function IsPetAnniversary(ByVal id As Integer) As Boolean
		Dim result As Boolean = False
		For Each pet As CharacterStats2 In Attributes
			With pet
				If .Generation = id Then
					' True when the ticks elapsed since GetMana are a whole multiple of 48,
					' including 0 on the birth tick itself. For example, 96 elapsed ticks give
					' True and 100 give False.
					If (Globals.Trophies.TurnIndex - .GetMana) Mod 48 = 0 Then
						result = True
					End If
					Exit For
				End If
			End With
		Next
		Return result
	End Function
End Class
