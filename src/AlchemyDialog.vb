' Lets the player check an equipment row in a grid and, on confirmation, applies a randomized
' alchemy roll to that item's stats and flags, then shows the before and after values. The grid's
' SelectRow handler stores the checked row's ID in num and enables OK only when HasActiveCompanion
' accepts the item's Cost value, so Me_OK always works on the last checked row. Confirming opens
' an ItemUsePanel whose colon-separated result gives the level, added count and mode that drive
' every roll. After the new stats and flags are written back and the item count is decreased, the
' grid is reloaded, or ClosesWithOk is set when no rows remain.
Partial Public Class AlchemyDialog
    Inherits MessageDialog
    '-------------------------------------------------------------------------------
    Private WithEvents cList As GridControl
    '-------------------------------------------------------------------------------
    Private num As Integer
    '-------------------------------------------------------------------------------
    Private Sub Me_OK() Handles MyBase.Confirmed
        Dim lct As Integer = Globals.Monsters.GetManuscriptValue(Globals.Monsters.GetEquipmentStat(num, SaveData.ItemStat.Value), ItemDefinition.DefinitionStat.Cost)
        Dim ds As New ItemUsePanel(New Point(Me.Left, Me.Top), Size, lct, "錬金")
        If ds.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The panel result is read as "lv:add:krt"; "3:2:1" gives lv 3, add 2, krt 1, and
            ' fewer than three parts or a non-numeric part makes the indexing or CInt throw.
            Dim sd() As String = ds.GetResult().Split(CChar(":"))
            Dim lv As Integer = CInt(sd(0))
            Dim add As Integer = CInt(sd(1))
            Dim krt As Integer = CInt(sd(2))
            '強化率
            Dim ここ(9) As Integer
            ' In ここ, slots 1 to 7 hold the item's stats, slot 0 and slot 8 receive the mode
            ' percentages below and slot 9 accumulates points; in ここここ, slots 1 to 7 hold flags
            ' and slot 0 is unused.
            Dim ここここ(7) As Boolean
            Dim wariHennka(3) As Integer
            ' si (the Weight definition value) selects the stat set: 1 and 4 have their own paths
            ' and every other value takes the 威力/命中 path; sid (the Cost value) picks the flag
            ' order when si is 4.
            Dim si As Integer = Globals.Monsters.GetManuscriptValue(Globals.Monsters.GetEquipmentStat(num, SaveData.ItemStat.Value), ItemDefinition.DefinitionStat.Weight)
            Dim sid As Integer = Globals.Monsters.GetManuscriptValue(Globals.Monsters.GetEquipmentStat(num, SaveData.ItemStat.Value), ItemDefinition.DefinitionStat.Cost)
            For i As Integer = 1 To 7
                ここ(i) = Globals.Monsters.GetEquipmentStat(num, CType(i, SaveData.ItemStat))
            Next
            For i As Integer = 1 To 7
                ここここ(i) = Globals.Monsters.GetEquipmentFlag(num, CType(i, SaveData.ItemFlag))
            Next
            ' From the level: index 1 is the base roll count, indexes 2 and 3 gate and count the
            ' second phase, and indexes 0 and 2 are the numbers a 1 to 12 draw must match to add
            ' 10 points to slot 9.
            wariHennka(0) = Globals.Monsters.GetCompanionValue(lv, ItemState.StatKind.Weight)
            wariHennka(1) = Globals.Monsters.GetCompanionValue(lv, ItemState.StatKind.Attack)
            wariHennka(2) = Globals.Monsters.GetCompanionValue(lv, ItemState.StatKind.Defense)
            wariHennka(3) = Globals.Monsters.GetCompanionValue(lv, ItemState.StatKind.Magic)
            ' Snapshots of the stats and flags taken before any change, used to detect whether
            ' anything changed and to build the before and after text.
            Dim まえ(ここ.Length - 1) As Integer
            For i As Integer = 0 To ここ.Length - 1
                まえ(i) = ここ(i)
            Next
            Dim Boolまえ(ここここ.Length - 1) As Boolean
            For i As Integer = 0 To ここここ.Length - 1
                Boolまえ(i) = ここここ(i)
            Next
            ' krt sets the extra-roll chance in slot 0 and the success chance in slot 8; krt 2
            ' with add 3 gives 40 and 53, and a krt outside 0 to 3 leaves both at 0 before add.
            Select Case krt
                Case 0
                    ここ(0) = 20
                    ここ(8) = 70
                Case 1
                    ここ(0) = 10
                    ここ(8) = 80
                Case 2
                    ここ(0) = 40
                    ここ(8) = 50
                Case 3
                    ここ(0) = 60
                    ここ(8) = 30
            End Select
            ここ(8) += add
            ' The first roll draws only from ア作, which lacks 変化 and 追加; later rolls draw from 全項目.
            Dim 全項目() As String
            Dim ア作() As String
            Select Case si
                Case 1
                    ア作 = {"魔防", "Lv", "値段"}
                    全項目 = {"魔防", "Lv", "値段", "変化", "追加"}
                Case 4
                    ア作 = {"防御", "Lv", "値段"}
                    全項目 = {"防御", "Lv", "値段", "変化", "追加"}
                Case Else
                    ア作 = {"威力", "命中", "Lv", "値段"}
                    全項目 = {"威力", "命中", "Lv", "値段", "変化", "追加"}
            End Select

            ' Each of the add tries gains one roll when slot 0 is at least the draw, capped at
            ' base plus 2; base 2 with three hits yields 4 rolls.
            Dim 回数 As Integer = wariHennka(1)
            For i As Integer = 1 To add
                If ここ(0) >= Helpers.NextRandom(1, 100) Then '確率
                    回数 += 1
                End If
            Next
            If 回数 > wariHennka(1) + 2 Then
                回数 = wariHennka(1) + 2
            End If

            For i As Integer = 1 To 回数
                Dim a作 As String()
                ' Ordering by a fresh Guid per element shuffles the labels, and the first element
                ' becomes this roll's target.
                If i = 1 Then a作 = ア作.OrderBy(Function(c) System.Guid.NewGuid()).ToArray() Else a作 = 全項目.OrderBy(Function(c) System.Guid.NewGuid()).ToArray()
                Dim d As Integer = 0
                Dim 対象 As Integer
                ' Each label maps to a slot; 値段, 変化, Lv and 追加 get a fixed step, and 追加 steps by
                ' slot 9 or, when that is 0, by slot 0.
                Select Case a作(0)
                    Case "魔防"
                        対象 = 4
                    Case "防御"
                        対象 = 3
                    Case "威力"
                        対象 = 1
                    Case "命中"
                        対象 = 2
                    Case "値段"
                        対象 = 5
                        d = 5
                    Case "変化"
                        対象 = 0
                        d = 10
                    Case "追加"
                        対象 = 9
                        d = ここ(9)
                        If d = 0 Then
                            d = ここ(0)
                        End If
                    Case "Lv"
                        対象 = 6
                        d = 1
                End Select
                ' A step still at 0 comes from the target's current value: up to 10 gives 1, up to
                ' 20 gives 2, up to 30 gives 3, above that 4, and each doubles when add times 5 is
                ' at least a draw; a value of 15 with add 4 gives 2, or 4 if 20 is at least the
                ' draw.
                If d = 0 Then
                    If ここ(対象) <= 10 Then
                        d = 1
                        If add * 5 >= Helpers.NextRandom(1, 100) Then
                            d = 2
                        End If
                    ElseIf ここ(対象) <= 20 Then
                        d = 2
                        If add * 5 >= Helpers.NextRandom(1, 100) Then
                            d = 4
                        End If
                    ElseIf ここ(対象) <= 30 Then
                        d = 3
                        If add * 5 >= Helpers.NextRandom(1, 100) Then
                            d = 6
                        End If
                    Else
                        d = 4
                        If add * 5 >= Helpers.NextRandom(1, 100) Then
                            d = 8
                        End If
                    End If
                End If
                ' A draw at most slot 8 adds the step; otherwise the step is subtracted and b is
                ' cleared, except slot 9, which gains either way.
                Dim b As Boolean = True
                If ここ(8) >= Helpers.NextRandom(1, 100) Then
                    ここ(対象) += d
                Else
                    If 対象 <> 9 Then
                        ここ(対象) -= d
                        b = False
                    Else
                        ここ(対象) += d
                    End If

                End If
                ' A bonus chance of 2 plus twice add repeats the step, but only on a roll that did
                ' not subtract.
                If 2 + (add * 2) >= Helpers.NextRandom(1, 100) Then
                    If b Then
                        ここ(対象) += d
                    End If
                End If

                If wariHennka(0) = Helpers.NextRandom(1, 12) Then
                    ここ(9) += 10
                End If

                ' In mode 0, a roll aimed at anything but slot 5 adds 5 to slot 5 when the draw is
                ' a multiple of 3.
                If krt = 0 Then
                    If 対象 <> 5 Then
                        If Helpers.NextRandom(1, 100) Mod 3 = 0 Then
                            ここ(5) += 5
                        End If
                    End If
                End If
            Next
            ' The second phase runs only when index 2 is positive, repeats index 3 times, picks
            ' from all labels, uses steps of at most 5 and never subtracts.
            If wariHennka(2) > 0 Then
                For i As Integer = 1 To wariHennka(3)
                    Dim a作 As String() = 全項目.OrderBy(Function(c) System.Guid.NewGuid()).ToArray()
                    Dim d As Integer = 0
                    Dim 対象 As Integer
                    Select Case a作(0)
                        Case "魔防"
                            対象 = 4
                        Case "防御"
                            対象 = 3
                        Case "威力"
                            対象 = 1
                        Case "命中"
                            対象 = 2
                        Case "値段"
                            対象 = 5
                            d = 5
                        Case "変化"
                            対象 = 0
                            d = 5
                        Case "追加"
                            対象 = 9
                            ' Here 追加 steps by slot 0, or by 5 when slot 0 is 0.
                            d = ここ(0)
                            If d = 0 Then
                                d = 5
                            End If
                        Case "Lv"
                            対象 = 6
                            d = 1
                    End Select
                    If d = 0 Then
                        If ここ(対象) <= 10 Then
                            d = 1
                            If add * 5 >= Helpers.NextRandom(1, 100) Then
                                d = 2
                            End If
                        ElseIf ここ(対象) <= 20 Then
                            d = 2
                            If add * 5 >= Helpers.NextRandom(1, 100) Then
                                d = 3
                            End If
                        ElseIf ここ(対象) <= 30 Then
                            d = 3
                            If add * 5 >= Helpers.NextRandom(1, 100) Then
                                d = 4
                            End If
                        Else
                            d = 4
                            If add * 5 >= Helpers.NextRandom(1, 100) Then
                                d = 5
                            End If
                        End If
                    End If
                    ' Success here uses the complement of slot 8; with slot 8 at 53 the step is
                    ' added when 47 is at least the draw.
                    If 100 - ここ(8) >= Helpers.NextRandom(1, 100) Then
                        ここ(対象) += d
                    End If
                    If wariHennka(2) = Helpers.NextRandom(1, 12) Then
                        ここ(9) += 10
                    End If
                Next
            End If
            ' The thresholds 240, 160 and 80 are compared with slot 9 to grant flags or raise slot
            ' 7.
            Dim 色() As Integer = {1, 2, 3}
            Dim fs対象() As Integer = {240, 160, 80}
            Dim asru() As Integer
            Select Case si
                Case 1
                    ' For si 1, flags 1 to 3 are shuffled; the k-th one tried needs slot 9 at
                    ' least (3 - k) times 80, so 240, 160 then 80, and only the first qualifying
                    ' unset flag is set.
                    asru = 色.OrderBy(Function(c) System.Guid.NewGuid()).ToArray()
                    For k As Integer = 0 To 2
                        If ここ(9) >= (3 - k) * fs対象(2) AndAlso Not ここここ(asru(k)) Then
                            ここここ(asru(k)) = True
                            Exit For
                        End If
                    Next
                Case 4
                    ' For si 4, sid 1 to 4 each fix an order of flags 4 to 7 across the three
                    ' thresholds; at most one flag is set, and a set flag falls through to the
                    ' next threshold, which slot 9 then also meets.
                    Select Case sid
                        Case 1
                            If ここ(9) >= fs対象(0) AndAlso Not ここここ(5) Then
                                ここここ(5) = True
                            ElseIf ここ(9) >= fs対象(1) AndAlso Not ここここ(6) Then
                                ここここ(6) = True
                            ElseIf ここ(9) >= fs対象(2) AndAlso Not ここここ(7) Then
                                ここここ(7) = True
                            End If
                        Case 2
                            If ここ(9) >= fs対象(0) AndAlso Not ここここ(4) Then
                                ここここ(4) = True
                            ElseIf ここ(9) >= fs対象(1) AndAlso Not ここここ(7) Then
                                ここここ(7) = True
                            ElseIf ここ(9) >= fs対象(2) AndAlso Not ここここ(6) Then
                                ここここ(6) = True
                            End If
                        Case 3
                            If ここ(9) >= fs対象(0) AndAlso Not ここここ(7) Then
                                ここここ(7) = True
                            ElseIf ここ(9) >= fs対象(1) AndAlso Not ここここ(5) Then
                                ここここ(5) = True
                            ElseIf ここ(9) >= fs対象(2) AndAlso Not ここここ(4) Then
                                ここここ(4) = True
                            End If
                        Case 4
                            If ここ(9) >= fs対象(0) AndAlso Not ここここ(6) Then
                                ここここ(6) = True
                            ElseIf ここ(9) >= fs対象(1) AndAlso Not ここここ(4) Then
                                ここここ(4) = True
                            ElseIf ここ(9) >= fs対象(2) AndAlso Not ここここ(5) Then
                                ここここ(5) = True
                            End If
                    End Select
                Case Else
                    ' For the other path, 240 or more always adds 1 to slot 7; from 160 the chance
                    ' is add times 4 plus (slot 9 minus 160) \ 3, so add 2 with 190 gives 18, and
                    ' from 80 it is add times 2 plus (slot 9 minus 80) \ 3.
                    If ここ(9) >= fs対象(0) Then
                        ここ(7) += 1
                    ElseIf ここ(9) >= fs対象(1) Then
                        If add * 4 + (ここ(9) - fs対象(1)) \ 3 >= Helpers.NextRandom(1, 100) Then
                            ここ(7) += 1
                        End If
                    ElseIf ここ(9) >= fs対象(2) Then
                        If add * 2 + (ここ(9) - fs対象(2)) \ 3 >= Helpers.NextRandom(1, 100) Then
                            ここ(7) += 1
                        End If
                    End If
            End Select
            ' Limits per path: slot 4 or slot 3 stays in 1 to 100, or slots 1 and 2 stay in 1 to
            ' 50 with slot 7 at most 3; slots 5 and 6 are then limited for every path.
            Select Case si
                Case 1
                    If ここ(4) < 1 Then
                        ここ(4) = 1
                    ElseIf ここ(4) > 100 Then
                        ここ(4) = 100
                    End If
                Case 4
                    If ここ(3) < 1 Then
                        ここ(3) = 1
                    ElseIf ここ(3) > 100 Then
                        ここ(3) = 100
                    End If
                Case Else
                    For k As Integer = 1 To 2
                        If ここ(k) < 1 Then
                            ここ(k) = 1
                        ElseIf ここ(k) > 50 Then
                            ここ(k) = 50
                        End If
                    Next
                    If ここ(7) > 3 Then
                        ここ(7) = 3
                    End If
            End Select
            If ここ(5) < 20 Then
                ここ(5) = 20
            End If
            If ここ(5) > 400 Then
                ここ(5) = 400
            End If

            If ここ(6) < 1 Then
                ここ(6) = 1
            End If
            If ここ(6) > 99 Then
                ここ(6) = 99
            End If

            ' When no stat or flag differs from the snapshot, slot 5 is moved by 5, inward at its
            ' 20 and 400 limits, so the stats always change.
            Dim bl As Boolean = False
            For i As Integer = 1 To 7
                If ここ(i) <> まえ(i) Then
                    bl = True
                    Exit For
                End If
            Next
            If Not bl Then
                For i As Integer = 1 To 7
                    If ここここ(i) <> Boolまえ(i) Then
                        bl = True
                        Exit For
                    End If
                Next
            End If
            If Not bl Then
                If ここ(5) = 20 Then
                    ここ(5) += 5
                ElseIf ここ(5) = 400 Then
                    ここ(5) -= 5
                Else
                    If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
                        ここ(5) += 5
                    Else
                        ここ(5) -= 5
                    End If
                End If
            End If

            ' Stats and flags are written back before the item count is decreased.
            For i As Integer = 1 To 7
                Globals.Monsters.SetEquipmentStat(num, CType(i, SaveData.ItemStat), ここ(i))
            Next
            For i As Integer = 1 To 7
                Globals.Monsters.SetEquipmentFlag(num, CType(i, SaveData.ItemFlag), ここここ(i))
            Next
            Globals.Monsters.DecreaseEquipmentCount(num)
            Dim 条件 As String = "錬金結果"
            Dim 詳細 As String = ""
            Dim fs詳細 As String = ""
            ' Slot 5 is shown as a percentage of this Price value; a Price of 1000 with slot 5 at
            ' 120 shows 1200.
            Dim ne As Integer = Globals.Monsters.GetManuscriptValue(Globals.Monsters.GetEquipmentStat(num, SaveData.ItemStat.Value), ItemDefinition.DefinitionStat.Price)

            ' Each stat line comes from 変化表示; in the flag text a flag already set before is plain
            ' and a newly set one is wrapped in a cyan color tag.
            Select Case si
                Case 1
                    詳細 = 変化表示("魔防", まえ(4), ここ(4), True) & vbCrLf
                    詳細 = 詳細 & 変化表示("Lv", まえ(6), ここ(6), False) & vbCrLf
                    詳細 = 詳細 & 変化表示("値段", CInt(ne * (まえ(5) / 100)), CInt(ne * (ここ(5) / 100)), True)
                    If Boolまえ(1) Then
                        fs詳細 = "睡眠耐性"
                    ElseIf ここここ(1) Then
                        fs詳細 = "<color=#00ffff>睡眠耐性</color>"
                    End If
                    If Boolまえ(2) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    ElseIf ここここ(2) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    End If
                    If Boolまえ(3) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    ElseIf ここここ(3) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    End If
                Case 4
                    詳細 = 変化表示("防御", まえ(3), ここ(3), True) & vbCrLf
                    詳細 = 詳細 & 変化表示("Lv", まえ(6), ここ(6), False) & vbCrLf
                    詳細 = 詳細 & 変化表示("値段", CInt(ne * (まえ(5) / 100)), CInt(ne * (ここ(5) / 100)), True)
                    If Boolまえ(4) Then
                        fs詳細 = "やけど耐性"
                    ElseIf ここここ(4) Then
                        fs詳細 = "<color=#00ffff>やけど耐性</color>"
                    End If
                    If Boolまえ(5) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    ElseIf ここここ(5) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    End If
                    If Boolまえ(6) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    ElseIf ここここ(6) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    End If
                    If Boolまえ(7) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    ElseIf ここここ(7) Then
                        fs詳細 = Helpers.AppendLine(fs詳細, "")
                    End If
                Case Else
                    詳細 = 変化表示("攻撃", まえ(1), ここ(1), True) & vbCrLf
                    詳細 = 詳細 & 変化表示("命中", まえ(2), ここ(2), True) & vbCrLf
                    詳細 = 詳細 & 変化表示("会心", まえ(7), ここ(7), True) & vbCrLf
                    詳細 = 詳細 & 変化表示("Lv", まえ(6), ここ(6), False) & vbCrLf
                    詳細 = 詳細 & 変化表示("値段", CInt(ne * (まえ(5) / 100)), CInt(ne * (ここ(5) / 100)), True)
            End Select
            ConfirmDialog.ShowMessage(DisplayPicture, 条件, 詳細, fs詳細, 50)
            ' With rows left, the grid reloads with the same headers as the constructor, OK is
            ' disabled until a new check and both caption areas are cleared; with none left,
            ' ClosesWithOk is set.
            Dim コマ As ArrayList = Globals.Monsters.GetEquippedRows()
            If コマ.Count > 0 Then
                cList.LoadData(Globals.Table.GetHeadersNamed("装備選択"), コマ)
                OkButtonEnabled = False
                CopyBackground(50, 500, 600, 40)
                CopyBackground(500, 50, 250, 200)
            Else
                ClosesWithOk = True
            End If
        End If
        ' The panel is disposed whether or not it returned OK.
        ds.Dispose()
    End Sub
    '-------------------------------------------------------------------------------
    Private Function 変化表示(ByVal 条件 As String, ByVal sh As Integer, ByVal h As Integer, ByVal Istr As Boolean) As Object
        ' Builds "label before ⇒ after"; with Istr True a lower value is red and a higher one
        ' cyan, with Istr False the colors swap, and equal values stay uncolored.
        Dim i As Object = 条件 & " " & sh & " ⇒ "
        If Istr Then
            If sh > h Then
                i = i & "<color=#ff0000>" & h & "</color>"
            ElseIf sh < h Then
                i = i & "<color=#00ffff>" & h & "</color>"
            Else
                i = i & h
            End If
        Else
            If sh < h Then
                i = i & "<color=#ff0000>" & h & "</color>"
            ElseIf sh > h Then
                i = i & "<color=#00ffff>" & h & "</color>"
            Else
                i = i & h
            End If
        End If
        Return i
    End Function
    '-------------------------------------------------------------------------------
    Public Sub New(ByVal p As Point, ByVal s As Size, ByRef c As ArrayList, Optional ByVal ok As String = "閉じる")
        ' OK starts disabled and ClosesWithOk False; Me_OK sets ClosesWithOk True only when no
        ' rows remain.
        MyBase.New(p, s, ok)
        OkButtonEnabled = False
        ' The grid is drawn at 50,50 on DisplayPicture's image, shows 21 rows and loads c with the
        ' "装備選択" headers.
        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        With cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("装備選択"), c)
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)
        ClosesWithOk = False
        DrawCaption("錬金に使うマテリアルは、装備と同属性か無属性しか使用できません", 50, 500, 600, 40, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        ' The MouseLeft handler is attached here, not through a Handles clause, and restores the
        ' effect area when the pointer leaves the grid.
        AddHandler cList.MouseLeft, AddressOf 欄一覧離脱
    End Sub
    '-------------------------------------------------------------------------------
    Private Sub 表示(ByVal num As Integer)
        ' The effect text for an ID is drawn into the 150 by 200 area at 650,50, the area the
        ' other handlers clear with CopyBackground.
        DrawCaption(Globals.Monsters.GetEquipmentEffectText(num), 650, 50, 150, 200, Color.White, StringAlignment.Near, StringAlignment.Near, True)
    End Sub
    '-------------------------------------------------------------------------------
    Private Sub 欄一覧離脱()
        ' 決定済みの行があればその効果に戻し、なければ効果欄を消す
        If cList.SelectedIndex >= 0 Then
            表示(num)
        Else
            CopyBackground(650, 50, 150, 200)
        End If
        DisplayPicture.Refresh()
    End Sub
    '-------------------------------------------------------------------------------
    Private Sub 欄一覧カーソル移動後(ByVal 行 As Integer, ByVal 列 As Integer) Handles cList.MouseRowChanged
        表示(CInt(cList.GetCellText(行, "ID")))
        ' The hover preview uses the hovered row's ID and leaves num unchanged, so moving the
        ' cursor never changes the checked item.
        DisplayPicture.Refresh()
    End Sub
    '-------------------------------------------------------------------------------
    Private Sub 欄一覧項目決定(ByVal 行 As Integer, ByVal 列 As Integer) Handles cList.SelectRow
        ' Checking a row stores its ID in num; m is the same Cost value Me_OK passes to
        ' ItemUsePanel, and HasActiveCompanion on it decides whether OK is enabled.
        If cList.IsRowChecked(行) Then
            num = CInt(cList.GetCellText(行, "ID"))
            表示(num)
            Dim m As Integer = Globals.Monsters.GetManuscriptValue(Globals.Monsters.GetEquipmentStat(num, SaveData.ItemStat.Value), ItemDefinition.DefinitionStat.Cost)
            If Not Globals.Monsters.HasActiveCompanion(m) Then
                OkButtonEnabled = False
                DrawCaption("錬金に使うマテリアルがありません" & vbCrLf & "同じ属性か、無属性のマテリアルが必要です", 50, 500, 600, 40, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            Else
                OkButtonEnabled = True
                CopyBackground(50, 500, 600, 40)
                DrawCaption("錬金に使うマテリアルは、装備と同属性か無属性しか使用できません", 50, 500, 600, 40, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            End If
            DisplayPicture.Refresh()
        Else
            ' Unchecking disables OK and clears the caption and effect areas, while num keeps the
            ' last checked ID.
            OkButtonEnabled = False
            CopyBackground(50, 500, 600, 40)
            CopyBackground(650, 50, 150, 200)
            DisplayPicture.Refresh()
        End If
    End Sub
    '-------------------------------------------------------------------------------
End Class
