Partial Public Class CreatureRoster
    ''' <summary>
    ''' Builds seven sections in a fixed order: attributes, skill definitions, flags, the four font
    ''' slots, skill levels, action entries and labels. Inside each section the items are joined by
    ''' ":" and the sections are then joined by "/". For example, two attributes serialising to "a"
    ''' and "b" give a first section of "a:b", and the result has the form "a:b/.../...".
    ''' Deserialize splits in the same order, so changing the order here means changing it there
    ''' too.
    ''' </summary>
    Public Function Serialize() As String
        'ファイル内容は
        'スイッチ ^スイッチ名:スイッチ名:
        'ローカルスイッチ ^スクリプト名;スイッチ名:^スクリプト名;スイッチ名:
        'ピクチャ ^ピクチャ名:ピクチャ名:
        'フォント名 フォント名;サイズ;太文字;下線の有無;自動アンチエイリアス:フォント名;サイズ;太文字;下線の有無;自動アンチエイリアス
        'リソース *リソース名:*リソース名:
        '言語 言語名:言語名:
        '1. 保存するデータを生成
        Dim lines(6) As String
        'スイッチ
        For Each attr As CharacterStats2 In Attributes
            ' VB string concatenation with + treats the initial Nothing element as an empty
            ' string, so the first pass yields just the item text followed by ":".
            lines(0) = lines(0) + attr.Serialize + ":"
        Next
        ' Strips the colon left after the last item, turning "a:b:" into "a:b".
        lines(0) = Helpers.RemoveLastChar(lines(0))
        'ローカルスイッチ
        For Each definition As EnergyRecord In SkillDefinitions
            ' Deserialize reads each of these items back by splitting on ";" and using the first
            ' field as the Id and the second as the cell value, so GetText must keep that layout.
            lines(1) = lines(1) + definition.GetText + ":"
        Next
        lines(1) = Helpers.RemoveLastChar(lines(1))
        'ピクチャ
        For Each picture As CharacterStats3 In Flags
            ' Deserialize matches each item by its first ";" field against Grade2 and hands the
            ' whole item to the record's own Deserialize.
            lines(2) = lines(2) + picture.Serialize + ":"
        Next
        lines(2) = Helpers.RemoveLastChar(lines(2))
        'フォント
        For index As Integer = 0 To 3
            ' Only the four slots created in New are written, by position, so the font section
            ' always holds slot 0 through slot 3 in that order.
            lines(3) = lines(3) + _slots(index).Serialize + ":"
        Next
        lines(3) = Helpers.RemoveLastChar(lines(3))
        'リソース
        For Each level As TrainingProgress In SkillLevels
            ' Read back by matching the first ";" field against Stage, with the second field
            ' passed to SetGauge.
            lines(4) = lines(4) + level.Serialize + ":"
        Next
        lines(4) = Helpers.RemoveLastChar(lines(4))
        '言語
        For Each entry As CounterRecord In ActionEntries
            ' Read back like the skill definitions: the first ";" field is matched against Id and
            ' the second becomes the cell value.
            lines(5) = lines(5) + entry.GetText + ":"
        Next
        lines(5) = Helpers.RemoveLastChar(lines(5))
        '仮想コントロール
        For Each label As SortableRow In Labels
            ' Each label row is written as its texts joined by ";". Deserialize rebuilds a row
            ' from only the first two fields, and uses the first as the key.
            lines(6) = lines(6) + label.JoinTexts(";") + ":"
        Next
        lines(6) = Helpers.RemoveLastChar(lines(6))

        'スラッシュ区切り連結
        Serialize = String.Join("/", lines)
    End Function
    ''' <summary>
    ''' Restores the state written by Serialize. Text with fewer than seven "/" parts is ignored
    ''' entirely and nothing is cleared. Sections 0 and 6 create new records and add them. Sections
    ''' 1, 2, 4 and 5 only update records already in the matching collection, found by numeric id,
    ''' so an item with no matching record has no effect. Section 3 writes into the existing font
    ''' slots by position.
    ''' </summary>
    Public Sub Deserialize(ByVal text As String)
        '1. スラッシュ区切り分解
        Dim parts() As String = text.Split("/"c)
        ' UBound of 6 means seven parts. Extra parts beyond the seventh are ignored.
        If UBound(parts) >= 6 Then
            'コレクションを廃棄
            ClearAll()
            '2. データをロード
            'スイッチ
            If parts(0) <> "" Then
                ' Empty items between doubled colons are skipped.
                For Each item As String In parts(0).Split(":"c)
                    If item <> "" Then
                        Dim attr As New CharacterStats2(item)
                        ' The attribute's Name is the Collection key, so two items with the same
                        ' name make Add throw partway through loading.
                        Attributes.Add(attr, attr.Name)
                    End If
                Next
            End If
            'ローカルスイッチ
            If parts(1) <> "" Then
                For Each item As String In parts(1).Split(":"c)
                    If item <> "" Then
                        ' A non-numeric first field makes CInt throw. An item without a ";" makes
                        ' fields(1) go out of range.
                        Dim fields() As String = item.Split(";"c)
                        ' No Exit For here, so every definition whose Id matches receives the
                        ' value, not just the first.
                        For Each definition As EnergyRecord In SkillDefinitions
                            With definition
                                If .Id = CInt(fields(0)) Then
                                    .SetCellValue(fields(1))
                                End If
                            End With
                        Next
                    End If
                Next
            End If
            'ピクチャ
            If parts(2) <> "" Then
                For Each item As String In parts(2).Split(":"c)
                    If item <> "" Then
                        Dim fields() As String = item.Split(";"c)
                        For Each picture As CharacterStats3 In Flags
                            With picture
                                ' The match uses Grade2, which is also the value LoadChannels keys
                                ' these records by.
                                If .Grade2 = CInt(fields(0)) Then
                                    ' The whole item string, including its id field, is passed on,
                                    ' not just the fields after it.
                                    .Deserialize(item)
                                End If
                            End With
                        Next
                    End If
                Next
            End If
            'フォント
            If parts(3) <> "" Then
                Dim fonts() As String = parts(3).Split(":"c)
                ' Entries are applied to the slots by position. More than four entries would index
                ' past the four-element _slots array and throw.
                For index As Integer = 0 To fonts.Length - 1
                    If fonts(index) <> "" Then
                        ' An empty entry leaves that slot's current values untouched.
                        _slots(index).Deserialize(fonts(index))
                    End If
                Next
            End If
            'リソース
            If parts(4) <> "" Then
                For Each item As String In parts(4).Split(":"c)
                    If item <> "" Then
                        Dim fields() As String = item.Split(";"c)
                        For Each level As TrainingProgress In SkillLevels
                            With level
                                If .Stage = CInt(fields(0)) Then
                                    .SetGauge(fields(1))
                                    ' Only the first level with a matching Stage is updated.
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                Next
            End If
            '言語
            If parts(5) <> "" Then
                For Each item As String In parts(5).Split(":"c)
                    If item <> "" Then
                        Dim fields() As String = item.Split(";"c)
                        For Each entry As CounterRecord In ActionEntries
                            With entry
                                If .Id = CInt(fields(0)) Then
                                    .SetCellValue(fields(1))
                                    ' Stops at the first entry with a matching Id.
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                Next
            End If
            '仮想コントロール
            If parts(6) <> "" Then
                For Each item As String In parts(6).Split(":"c)
                    If item <> "" Then
                        Dim fields() As String = item.Split(";"c)
                        ' Only texts 0 and 1 are filled in, from the first two ";" fields. An item
                        ' without a ";" throws on fields(1).
                        Dim row As New SortableRow(1)
                        row.SetText(0, fields(0))
                        row.SetText(1, fields(1))
                        ' The key is "ID" plus the first field, so a repeated first field makes
                        ' Add throw.
                        Labels.Add(row, "ID" + fields(0))
                    End If
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Routes one block of line-based text to the loader for its data-type code. Codes not listed
    ''' here are ignored without error. Each loader only adds to its collection, so loading the same
    ''' section twice duplicates records, or throws where a key repeats.
    ''' </summary>
    Public Sub LoadSection(ByVal dataType As Integer, ByRef text As String)
        'データ型による処理分け
        '    dtEvents        = 3
        '    dtDatabase      = 4
        '    dtImageLibrary  = 7
        '    dtSound         = 8
        '    dtAniLibrary    = 10
        '    dtLangMes       = 12
        '    dtFontInfo      = 13
        '    dtResource      = 14
        '    dtVirtualControl= 17
        '    dtPathObject    = 18
        Select Case dataType
            Case 3      'イベント
                LoadChannels(text)
            Case 4      'データベース
                LoadPages(text)
            Case 7      '画像ライブラリ
                LoadStyles(text)
            Case 8      'サウンドライブラリ
                LoadSpans(text)
            Case 10     'アニメライブラリ
                LoadBindings(text)
            Case 12     '言語メッセージ
                LoadSteps(text)
            Case 13     'フォントデータ
                LoadTimers(text)
            Case 14     'リソース
                LoadTones(text)
            Case 17     '仮バーチャルコントロール
                LoadViews(text)
            Case 18     'パスオブジェクト
                LoadRanges(text)
                '追加処理
            Case 19
                ' Codes 19 and 20 route to the loaders for SkillEffects and Commands.
                LoadLinks(text)
            Case 20
                LoadGates(text)
        End Select
    End Sub
    ''' <summary>
    ''' Each loader in this group turns CRLF into CR, splits on CR and parses one record per
    ''' non-empty line. A bare LF is therefore not a line break. For example, "a" CRLF "b" CRLF
    ''' becomes "a", "b" and a trailing "", giving two records.
    ''' </summary>
    Private Sub LoadChannels(ByVal text As String)
        '"変数名,スコープ,コメント,デフォルト"
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        ' The loop runs 1 to Count and reads index - 1, so every element from 0 to the last is
        ' visited.
        For index As Integer = 1 To lines.Count
            ' Skips blank lines, including the empty element after a final line break.
            If lines(index - 1) <> "" Then
                Dim record As New CharacterStats3
                record.Load(lines(index - 1))
                ' Keyed by Grade2. Deserialize later finds these records by the same value, and a
                ' repeated Grade2 makes Add throw.
                Flags.Add(record, "ID" + record.Grade2.ToString)
                ' Clears only the local variable; the collection keeps the record.
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadPages(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New EnergyRecord
                record.LoadFromText(lines(index - 1))
                ' Keyed by Id, which Deserialize matches in the skill-definition section.
                SkillDefinitions.Add(record, "ID" + record.Id.ToString)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadStyles(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New FlagRecord
                record.LoadFromText(lines(index - 1))
                ' Keyed by Id. ResolveViewVisibility, BuildEntryList and ApplyLinkRules look
                ' records up here by "ID" plus a number, so a missing key there throws.
                Unlocks.Add(record, "ID" + record.Id.ToString)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadSpans(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New UnitData
                record.ParseLine(lines(index - 1))
                ' Keyed by UnitId, parsed with ParseLine rather than LoadFromText.
                Traits.Add(record, "ID" + record.UnitId.ToString)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadBindings(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New UnitRecord2
                record.LoadFromText(lines(index - 1))
                ' Keyed by Value1, which ApplyLinkRules compares against SkillEffects and
                ' Commands.
                SkillRecords.Add(record, "ID" + record.Value1.ToString)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadSteps(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New TrainingProgress
                record.Load(lines(index - 1))
                ' Keyed by Stage, the value Deserialize matches for the skill-level section.
                SkillLevels.Add(record, "ID" + record.Stage.ToString)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadTimers(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New DojoRecord
                record.Load(lines(index - 1))
                ' Keyed by Power.
                Equipments.Add(record, "ID" + record.Power.ToString)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadTones(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New ItemData
                record.ParseLine(lines(index - 1))
                ' Keyed by ItemId.
                Cooldowns.Add(record, "ID" + record.ItemId.ToString)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadViews(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New CounterRecord
                record.LoadFromText(lines(index - 1))
                ' Keyed by Id, which Deserialize matches in the action-entry section.
                ActionEntries.Add(record, "ID" + record.Id.ToString)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadRanges(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New RangeRecord
                record.LoadFromText(lines(index - 1))
                ' Added without a key, so duplicates are allowed and records are reached only by
                ' enumeration.
                Effects.Add(record)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadLinks(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New ScoreRecord
                record.LoadFromText(lines(index - 1))
                ' Unkeyed like Effects. ApplyLinkRules enumerates these records and compares
                ' Value1.
                SkillEffects.Add(record)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadGates(ByVal text As String)
        'データへ読み込み
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr.ToCharArray)
        For index As Integer = 1 To lines.Count
            If lines(index - 1) <> "" Then
                Dim record As New LevelRange
                record.ParseLine(lines(index - 1))
                ' Unkeyed. ApplyLinkRules matches records by MinLevel.
                Commands.Add(record)
                record = Nothing
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates every collection empty and builds the four font slots. Serialize and Deserialize
    ''' index _slots 0 to 3 directly, so both depend on this constructor having run.
    ''' </summary>
    Public Sub New()
        Flags = New Collection()  'ピクチャ
        Unlocks = New Collection()  'アニメーション
        Traits = New Collection()  'FX
        SkillRecords = New Collection()  'インターフェース
        SkillLevels = New Collection()  'リソース
        Equipments = New Collection()  'フォント
        Cooldowns = New Collection()  'バーチャル
        ActionEntries = New Collection()  '言語
        Effects = New Collection()  'パスオブジェクト
        SkillEffects = New Collection()  'パスオブジェクトチャート
        Commands = New Collection()  'パスオブジェクトポイント
        SkillDefinitions = New Collection()  'ローカルスイッチ
        Attributes = New Collection()  'グローバルスイッチ
        Labels = New Collection()  '仮想コントロール
        'フォントを生成
        ReDim _slots(3)            '0 - ゲームフォント
        '                          '1 - メッセージフォント
        '                          '2 - 名前フォント
        '                          '3 - 選択肢フォント
        For index As Integer = 0 To 3
            ' Each slot is built from the string "ID0" through "ID3".
            _slots(index) = New CharacterStats("ID" + index.ToString)
        Next
    End Sub
    ''' <summary>
    ''' ページ管理用フラグを立てる
    ''' </summary>
    Public Sub ResolveViewVisibility()
        '条件のon/off
        For Each counter As CounterRecord In ActionEntries
            ' For each action entry, looks up the flag set for the creature in Value1 and picks a
            ' visibility from the condition code on the skill definition that Value4 refers to.
            With counter
                '言語設定を判定
                Dim flagSet As FlagRecord = Unlocks("ID" + GetCreatureStat(.Value1, CharacterStats3.StatKind.Spirit).ToString)
                Dim visible As Boolean = False
                ' Code 0 means visible, codes 1 to 7 choose the flag with the same number, and any
                ' other code keeps False. For example, a code of 3 takes Flag3.
                Select Case GetSkillValue(.Value4, EnergyRecord.EnergySlot.Value5)
                    Case 0 '常時
                        visible = True
                    Case 1 'フラグ1起動
                        visible = flagSet.Flag1
                    Case 2 'フラグ2起動
                        visible = flagSet.Flag2
                    Case 3 'フラグ3起動
                        visible = flagSet.Flag3
                    Case 4 'フラグ4起動
                        visible = flagSet.Flag4
                    Case 5 'フラグ5起動
                        visible = flagSet.Flag5
                    Case 6 'フラグ6起動
                        visible = flagSet.Flag6
                    Case 7 'フラグ7起動
                        visible = flagSet.Flag7
                End Select
            End With
        Next
    End Sub
    ''' <summary>
    ''' 言語のリスト集合を生成
    ''' </summary>
    Public Function BuildEntryList(ByVal id As Integer) As Collection
        ' Builds a list of rows for a picker: text in column 0 and a definition Id in column 1.
        Dim list As New Collection
        ' The creature's Stamina value serves as the group that definitions must match.
        Dim groupId As Integer = GetCreatureStat(id, CharacterStats3.StatKind.Stamina)
        ' As in ResolveViewVisibility, the flag set comes from Unlocks keyed by the creature's
        ' Spirit value, and a missing key throws.
        Dim flagSet As FlagRecord = Unlocks("ID" + GetCreatureStat(id, CharacterStats3.StatKind.Spirit).ToString)
        Dim row As SortableRow
        'なし
        row = New SortableRow(2)
        row.SetText(0, "")
        row.SetText(1, 0)
        list.Add(row, "")
        '資料
        Dim condition As Integer
        Dim visible As Boolean
        For Each definition As EnergyRecord In SkillDefinitions
            With definition
                ' Definitions with Value1 of 0 apply to every group. For example, with groupId 2,
                ' definitions whose Value1 is 0 or 2 are checked and one with 5 is skipped.
                If .Value1 = 0 OrElse .Value1 = groupId Then
                    condition = .Value5
                    ' Code 0 always shows the definition, codes 1 to 7 follow the flag of the same
                    ' number, and any other code hides it.
                    Select Case condition
                        Case 0 '常時
                            visible = True
                        Case 1 'フラグ1起動
                            visible = flagSet.Flag1
                        Case 2 'フラグ2起動
                            visible = flagSet.Flag2
                        Case 3 'フラグ3起動
                            visible = flagSet.Flag3
                        Case 4 'フラグ4起動
                            visible = flagSet.Flag4
                        Case 5 'フラグ5起動
                            visible = flagSet.Flag5
                        Case 6 'フラグ6起動
                            visible = flagSet.Flag6
                        Case 7 'フラグ7起動
                            visible = flagSet.Flag7
                        Case Else
                            visible = False
                    End Select
                    If visible = True Then
                        row = New SortableRow(2)
                        ' The shown text joins Label, Value2 and Value3 with "/ ", for example
                        ' "Fire/ 3/ 10", and the Id goes in column 1 as the selection value.
                        row.SetText(0, .Label + "/ " + .Value2.ToString + "/ " + .Value3.ToString)
                        row.SetText(1, .Id)
                        ' Added without a key, so definitions with equal labels do not collide.
                        list.Add(row)
                    End If
                End If
            End With
        Next
        Return list
    End Function
    ''' <summary>
    ''' ローカルスイッチの参照先を更新
    ''' </summary>
    Private Sub ScanPageFlags()
        For Each definition As EnergyRecord In SkillDefinitions
            With definition
                If .Value2 = 1 Then

                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' バーチャルコントロールの取得
    ''' </summary>
    Private Sub ScanRangeFlags()
        For Each range As RangeRecord In Effects
            With range
                If .Value4 = 18 Then
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' バーチャルコントロールの取得
    ''' </summary>
    Private Sub ApplyLinkRules()
        'インターフェースライブラリの数だけループ
        For Each record As UnitRecord2 In SkillRecords
            ' For each skill record, found starts False and becomes True once any matching
            ' SkillEffects or Commands entry passes its condition. Once True it stays True for
            ' that record.
            With record
                'アニメライブラリを取得
                Dim flagSet As FlagRecord = Unlocks("ID" + GetCreatureStat(.Value7, CharacterStats3.StatKind.Spirit).ToString)
                'アニメライブラリから始まるページの条件を調べる
                Dim found As Boolean = False
                For Each effect As ScoreRecord In SkillEffects
                    With effect
                        Select Case True
                            'アニメIDが合致するかつページIDと一致した時
                            Case .Value1 = record.Value1
                                '開始言語が自動でない場合
                                Dim category As Integer = GetSkillValue(.Value3, EnergyRecord.EnergySlot.Value1)
                                If category > 0 AndAlso GetCreatureStat(record.Value7, CharacterStats3.StatKind.Stamina) <> category Then
                                    '条件に一致しない場合
                                End If
                                '言語判定
                                Select Case GetSkillValue(.Value3, EnergyRecord.EnergySlot.Value5)
                                    Case 0     '常時
                                        found = True
                                    Case 1     'フラグ1起動
                                        If flagSet.Flag1 Then found = True
                                    Case 2     'フラグ2起動
                                        If flagSet.Flag2 Then found = True
                                    Case 3     'フラグ3起動
                                        If flagSet.Flag3 Then found = True
                                    Case 4     'フラグ4起動
                                        If flagSet.Flag4 Then found = True
                                    Case 5     'フラグ5起動
                                        If flagSet.Flag5 Then found = True
                                    Case 6     'フラグ6起動
                                        If flagSet.Flag6 Then found = True
                                    Case 7     'フラグ7起動
                                        If flagSet.Flag7 Then found = True
                                    Case Else
                                        '必要な場合は遅延設定読み込みが必要な場合も生じる
                                End Select
                        End Select
                    End With
                Next
                'ポイントから取得を検討
                For Each command As LevelRange In Commands
                    With command
                        Select Case True
                            ' A command applies when its MinLevel equals the record's Value1. Its
                            ' values are read through Globals.Monsters using MaxLevel.
                            Case .MinLevel = record.Value1
                                Dim category As Integer = Globals.Monsters.GetManuscriptValue(.MaxLevel, ItemDefinition.DefinitionStat.Cost)
                                If category > 0 AndAlso GetCreatureStat(record.Value7, CharacterStats3.StatKind.Stamina) <> category Then
                                End If
                                '言語判定
                                Select Case Globals.Monsters.GetManuscriptValue(.MaxLevel, ItemDefinition.DefinitionStat.Weight)
                                    Case 1
                                        found = True
                                    Case 2    'フラグ2起動
                                        If flagSet.Flag2 Then found = True
                                    Case 3    'フラグ3起動
                                        If flagSet.Flag3 Then found = True
                                    Case 4
                                        found = True
                                    Case 5    'フラグ4起動
                                        If flagSet.Flag4 Then found = True
                                    Case 6    'フラグ1起動
                                        If flagSet.Flag1 Then found = True
                                End Select
                        End Select
                    End With
                Next
            End With
        Next
    End Sub
End Class
