' Lets the player fill a core's creation slots with materials and then create a monster from them.
' The constructor derives slotCount from the core's rank, gives each slot a 200×100 bitmap in a
' PictureBox and draws it with DrawSlot. A left click fills a slot through MaterialSelectForm and
' a right click clears it, while the guide button marks each slot with a recipe's required
' attribute through MonsterSelectForm. slotMaterials, slotRecipes and slotCount are the state all
' of these share. On Confirmed, CreateMonster scores the twenty species of the core's element
' against the materials, asks for an unused name and creates the companion.
Option Strict Off
Option Explicit On

Partial Public Class CraftingForm
    Inherits MessageDialog

    'レシピ表示ボタン
    Private WithEvents cGuide As GraphicalLabelControl

    '作成枠のピクチャボックスを生成
    '0 1 2 3
    '4 5 6 7
    '8 9 10 11
    Private slotBoxes(11) As PictureBox

    '作成枠に入れられるマテリアルの種類を格納
    Private slotMaterials(11) As Integer

    '作成枠に入れられるレシピの種類を格納
    'レシピのアイコン表示のためにマテリアルとは別で管理
    Private slotRecipes(11) As Integer

    '作成枠にいくつのマテリアルが置かれているか保存
    Private slotCount As Integer

    '選択したコアの属性ID
    Private coreElement As Integer

    'プレイヤーが選択したコアのID
    Private coreId As Integer

    '作成されたモンスターのID
    Private createdMonsterId As Integer

    '枠開始地点と枠の間隔
    Private Const SlotLeft As Integer = 10
    ''' <summary>
    ''' Slot i's box sits at SlotLeft + (i \ 4) × SlotPitchX, SlotTop + (i Mod 4) × SlotPitchY. The
    ''' constructor and both hover handlers compute the same position, so changing a constant moves
    ''' boxes and frames together.
    ''' </summary>
    Private Const SlotTop As Integer = 50
    Private Const SlotPitchX As Integer = 210
    Private Const SlotPitchY As Integer = 110

    ''' <summary>
    ''' Stays 0 unless CreateMonster found a species with a positive score and created the
    ''' companion.
    ''' </summary>
    Public Function GetCreatedMonsterId() As Integer
        Return Me.createdMonsterId
    End Function

    '指定した枠を描画
    Private Sub DrawSlot(ByVal index As Integer)

        Dim numberFont As Font = New Font("MS UI Gothic", 14, FontStyle.Bold)
        Dim nameFont As Font = New Font("MS UI Gothic", 18)
        Dim recipeImage As String = ""

        ' Draws into the bitmap the constructor gave this slot's PictureBox, and callers Refresh
        ' the box afterwards to show the result. A material value of 0 means the slot is empty,
        ' and -1 in slotRecipes means no recipe marker.
        Using g As Graphics = Graphics.FromImage(Me.slotBoxes(index).Image)
            '作成枠を描画
            g.DrawImage(Globals.Images.GetImage("作成"), 0, 0, New Rectangle(0, 0, 200, 100), GraphicsUnit.Pixel)

            '作成場所の番号を描画
            Helpers.DrawAlignedText(g, CStr(index + 1), numberFont, New RectangleF(35, 15, 30, 23), Color.Black, StringAlignment.Far, StringAlignment.Center, False)

            '作成枠にマテリアルがある場合
            If Me.slotMaterials(index) > 0 Then

                'マテリアルの名前を描画
                Helpers.DrawAlignedText(g, Globals.Monsters.GetCompanionName(Me.slotMaterials(index)), nameFont, New RectangleF(0, 45, 200, 26), Color.White, StringAlignment.Center, StringAlignment.Center, False)

                '作成枠にあるマテリアルを種類別に保管
                Dim coreFactor As Integer = Globals.Monsters.GetCompanionValue(Me.slotMaterials(index), ItemState.StatKind.Weight)
                ' The companion's stat fields are read under other meanings here. Weight gives the
                ' core factor image number and Attack the core icon count, Defense and Magic do
                ' the same for the power factor, and Health is the level that unlocks them.
                Dim coreSlots As Integer = Globals.Monsters.GetCompanionValue(Me.slotMaterials(index), ItemState.StatKind.Attack)
                Dim powerFactor As Integer = Globals.Monsters.GetCompanionValue(Me.slotMaterials(index), ItemState.StatKind.Defense)
                Dim powerSlots As Integer = Globals.Monsters.GetCompanionValue(Me.slotMaterials(index), ItemState.StatKind.Magic)
                Dim level As Integer = Globals.Monsters.GetCompanionValue(Me.slotMaterials(index), ItemState.StatKind.Health)

                'レシピ属性が未設定ではない場合、レシピの属性に応じた文字列を作成
                If Me.slotRecipes(index) <> -1 Then
                    ' Recipe values are the attributes from GetCompatibilityValue: 0 to 4 are the
                    ' elements and 5 is free. Any other value leaves recipeImage empty.
                    Select Case Me.slotRecipes(index)
                        Case 0
                            recipeImage = "レシピ無属性"
                        Case 1
                            recipeImage = "レシピ火属性"
                        Case 2
                            recipeImage = "レシピ水属性"
                        Case 3
                            recipeImage = "レシピ風属性"
                        Case 4
                            recipeImage = "レシピ土属性"
                        Case 5
                            recipeImage = "レシピ自由"
                    End Select

                    'レシピ属性を描画
                    g.DrawImage(Globals.Images.GetImage(recipeImage), 93, 24, New Rectangle(0, 0, 37, 11), GraphicsUnit.Pixel)
                End If

                '核数20以上から核枠インデックスの因子を描画
                If level >= 20 Then
                    ' Levels 20 to 39 draw one core icon at x 25. From level 40 each slot up to
                    ' coreSlots adds one icon 20 px further right, so level 45 with coreSlots 3
                    ' draws at 25, 45 and 65.
                    g.DrawImage(Globals.Images.GetImage("因子" & CStr(coreFactor)), 25, 73, New Rectangle(0, 0, 20, 25), GraphicsUnit.Pixel)
                    '40以上から核枠拡張
                    If level >= 40 AndAlso coreSlots >= 2 Then
                        For i As Integer = 2 To coreSlots
                            g.DrawImage(Globals.Images.GetImage("因子" & CStr(coreFactor)), 25 + (i - 1) * 20, 73, New Rectangle(0, 0, 20, 25), GraphicsUnit.Pixel)
                        Next
                    End If
                End If

                '60以上から力枠描画
                If level >= 60 AndAlso powerFactor > 0 Then
                    ' The power row starts at x 135 and needs a nonzero factor. For example, level
                    ' 85 with powerSlots 2 and powerFactor 3 draws 因子3 at 135 and 155.
                    g.DrawImage(Globals.Images.GetImage("因子" & CStr(powerFactor)), 135, 73, New Rectangle(0, 0, 20, 25), GraphicsUnit.Pixel)
                    '80以上から力枠拡張
                    If level >= 80 AndAlso powerSlots >= 2 AndAlso powerFactor > 0 Then
                        For i As Integer = 2 To powerSlots
                            g.DrawImage(Globals.Images.GetImage("因子" & CStr(powerFactor)), 135 + (i - 1) * 20, 73, New Rectangle(0, 0, 20, 25), GraphicsUnit.Pixel)
                        Next
                    End If
                End If

                Dim elementImage As String = ""
                ' The Cost field holds the material's element (0 to 4), the same value
                ' CreateMonster compares with the recipe attribute. It is shown as an icon in the
                ' top-right corner.
                Select Case Globals.Monsters.GetCompanionValue(Me.slotMaterials(index), ItemState.StatKind.Cost)
                    Case 0
                        elementImage = "無のマテリアル"
                    Case 1
                        elementImage = "火のマテリアル"
                    Case 2
                        elementImage = "水のマテリアル"
                    Case 3
                        elementImage = "風のマテリアル"
                    Case 4
                        elementImage = "土のマテリアル"
                End Select
                g.DrawImage(Globals.Images.GetImage(elementImage), 150, 2, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)

            Else
                'レシピだけ入っている場合
                If Me.slotRecipes(index) <> -1 Then
                    ' A slot with a recipe marker but no material still shows the marker, so the
                    ' guide's requirements stay visible on empty slots.
                    Select Case Me.slotRecipes(index)
                        Case 0
                            recipeImage = "レシピ無属性"
                        Case 1
                            recipeImage = "レシピ火属性"
                        Case 2
                            recipeImage = "レシピ水属性"
                        Case 3
                            recipeImage = "レシピ風属性"
                        Case 4
                            recipeImage = "レシピ土属性"
                        Case 5
                            recipeImage = "レシピ自由"
                    End Select
                    g.DrawImage(Globals.Images.GetImage(recipeImage), 93, 24, New Rectangle(0, 0, 37, 11), GraphicsUnit.Pixel)
                End If
            End If
        End Using

        numberFont.Dispose()
        nameFont.Dispose()
    End Sub

    Public Sub New(ByVal formLocation As Point, ByVal formSize As Size, ByVal selectedCoreId As Integer, Optional ByVal buttonText As String = "閉じる")
        MyBase.New(formLocation, formSize, buttonText)

        ' OK stays off until UpdateCreateEnabled finds every slot filled.
        Me.OkButtonEnabled = False
        Me.coreId = selectedCoreId
        '選択したコアの属性IDを取得
        Me.coreElement = Globals.Monsters.GetFacilityValue(selectedCoreId, CoreData.CoreAttribute.Grade)

        'レシピ表示ボタン初期化
        Me.cGuide = New GraphicalLabelControl(New Point(Me.Size.Width - 100, Me.Size.Height - 70), New Size(80, 25))
        ' The guide button sits 100 px from the right and 70 px from the bottom of the form.
        With Me.cGuide
            .Caption = "レシピ表示"
            .CaptionSize = 14
            .SetSourceImage(Me.DisplayPicture.Image)
            .Interactive = True
        End With
        Me.DisplayPicture.Controls.Add(Me.cGuide)

        '作成枠作成
        '核の数からマテリアルの数を計算
        Dim m As Integer = Globals.Monsters.GetFacilityValue(selectedCoreId, CoreData.CoreAttribute.Rank)
        ' Each rank gives two slots, with two extra at rank 5: rank 3 gives 6 slots and rank 5
        ' gives 12, the size of the slot arrays.
        Dim mm As Integer = m * 2
        If m = 5 Then
            mm += 2
        End If
        Me.slotCount = mm

        '元絵
        Dim b(mm - 1) As Bitmap
        ' Each slot starts with material 0 and recipe -1, which DrawSlot and UpdateCreateEnabled
        ' treat as empty. Tag stores the index so the shared mouse handlers know which slot raised
        ' the event.
        For i As Integer = 0 To Me.slotCount - 1

            '枠生成の前に、マテリアルを入れられる場所とレシピを入れられる場所の目印として、入っているマテリアルのインデックス情報を含まない作成枠作成
            Me.slotRecipes(i) = -1
            Me.slotBoxes(i) = New PictureBox()
            b(i) = New Bitmap(200, 100)
            With Me.slotBoxes(i)
                ' Indices fill columns from top to bottom, so slot 5 is column 1, row 1, at (220,
                ' 160).
                .Location = New Point(SlotLeft + (i \ 4) * SlotPitchX, SlotTop + (i Mod 4) * SlotPitchY)
                .Size = New Size(200, 100)
                .Image = b(i)
                .Visible = True
                .Enabled = True
                .Tag = i
            End With

            '作成枠のピクチャボックスにマウスカーソルが入った場合、作成枠が映えるようにする
            AddHandler Me.slotBoxes(i).MouseEnter, AddressOf Slot_MouseEnter
            '作成枠のピクチャボックスからマウスカーソルが出た場合、作成枠が元に戻るようにする
            AddHandler Me.slotBoxes(i).MouseLeave, AddressOf Slot_MouseLeave
            '作成枠のピクチャボックスがクリックされた場合
            AddHandler Me.slotBoxes(i).MouseClick, AddressOf Slot_MouseClick

            ' The frame is drawn on the form's background, 3 px up and left of the box and 206 ×
            ' 106 in size. The hover handlers redraw the same area with 作成枠over or 作成枠base.
            Me.DrawOverlay(Globals.Images.GetImage("作成枠base"), Me.slotBoxes(i).Left - 3, Me.slotBoxes(i).Top - 3, 0, 0, 101 * 2 + 4, 106, False)

            Me.DisplayPicture.Controls.Add(Me.slotBoxes(i))

            '作成位置の番号が記された作成枠を生成
            Me.DrawSlot(i)

            '更新
            Me.slotBoxes(i).Refresh()
        Next i

        Me.DrawOverlay(Globals.Images.GetImage("因子一覧"), 30, 500, 0, 0, 180 * 2, 60, False)
        Me.DrawOverlay(Globals.Images.GetImage("レシピ一覧"), 390, 500, 0, 0, 150 * 2, 60, False)

        ' Core details are shown only for an enabled core; otherwise just the 未鑑定 caption is
        ' drawn.
        If Globals.Monsters.IsFacilityEnabled(Me.coreId) = True Then
            Me.DrawCaption("コア情報", 650, 200, 150, 20, Color.White, StringAlignment.Near, StringAlignment.Near, True)
            Me.DrawCaption(Globals.Monsters.GetFacilityDescription(Me.coreId, 0), 650, 220, 85, 140, Color.White, StringAlignment.Near, StringAlignment.Near, True)
            Me.DrawCaption(Globals.Monsters.GetFacilityDescription(Me.coreId, 1), 720, 220, 85, 140, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        Else
            Me.DrawCaption("コア未鑑定", 650, 200, 150, 20, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        End If

        Me.DisplayPicture.Refresh()

        AddHandler Me.cGuide.LeftClicked, AddressOf Me.Guide_LeftClicked
    End Sub

    Private Sub CreateMonster() Handles MyBase.Confirmed
        'モンスター作成処理
        Dim bestscore As Integer
        ' bestscore and bestid start at 0, and only a strictly higher score replaces them. So a
        ' species needs a positive total, ties keep the lower ID, and if no species scores above 0
        ' nothing is created.
        Dim bestid As Integer
        Dim tmp(20) As Integer
        ' Candidate IDs are the twenty species of the core's element, so element 2 gives 21 to 40.
        For i As Integer = 1 To 20
            Dim elementID As Integer = (Me.coreElement - 1) * 20 + i
            ' All 12 positions are scored, even those beyond slotCount. AddCompanionExp sits
            ' inside the candidate loop, so it runs for the first candidate only: once a material.
            For j As Integer = 0 To 11

                '作成枠に置かれたマテリアルを処理
                If j < Me.slotCount Then

                    '属性が合っている場合、点数を加算
                    If Globals.Monsters.GetCompanionValue(Me.slotMaterials(j), ItemState.StatKind.Cost) = Globals.Monsters.GetCompatibilityValue(elementID, j) Then
                        ' A placed material scores +10 when its element equals the species'
                        ' attribute for that position, -10 when it differs and the attribute is
                        ' not 5 (free), and nothing on a free position. Unused positions cost 50
                        ' unless free. For example, 4 slots with three matches, one mismatch and
                        ' eight free positions total 20.
                        tmp(i) += 10
                    ElseIf Globals.Monsters.GetCompatibilityValue(elementID, j) <> 5 Then
                        tmp(i) -= 10
                    End If
                    'doneに設定
                    If i = 1 Then Globals.Monsters.AddCompanionExp(Me.slotMaterials(j), 1)
                ElseIf Globals.Monsters.GetCompatibilityValue(elementID, j) <> 5 Then
                    'レシピが自由型以外で素材が欠けている場合はすごく減点
                    tmp(i) -= 50
                End If
            Next j
            'ベストスコア更新判定
            If tmp(i) > bestscore Then
                bestscore = tmp(i)
                bestid = elementID
            End If
        Next i

        'マテリアルの不足を計算
        For i As Integer = 0 To Me.slotCount - 1
            ' Runs for every placed material whether or not a species was found.
            Globals.Monsters.ApplyFacilityBonus(Me.coreId, Me.slotMaterials(i))
        Next

        'モンスター作成
        If bestid <> 0 Then
            Dim zname As String = Globals.Items.GetCreatureName(bestid)
            ' A messageform setting of 1 to 5 picks a message frame image for the result. Any
            ' other value builds the frame from a capture of this form's display with a gold
            ' border.
            Dim zvalue As Integer = CInt(Globals.Effects.Item("messageform"))

            'リザルト枠生成
            Dim zbit As Bitmap = New Bitmap(480, 320)
            Dim zimage As Bitmap
            Dim zg As Graphics = Graphics.FromImage(zbit)

            'リザルト枠生成
            If zvalue < 1 OrElse zvalue > 5 Then
                zimage = Helpers.CaptureControl(Me.DisplayPicture)
                Helpers.OverlayColorMatrix(zimage, zbit, New Point(160, 137), New Size(480, 320), Color.Black, 50)
                Helpers.DrawBorder(zg, zbit.Width, zbit.Height, 1, Color.Gold)
                zimage.Dispose()
            Else
                'メッセージ枠生成
                zg.DrawImage(Globals.Images.GetImage("メッセージ画面" & zvalue), 0, 0, New Rectangle(0, 0, 480, 320), GraphicsUnit.Pixel)
            End If

            '作成されたモンスターの画像を生成
            zg.DrawImage(Globals.Images.GetImage(zname), 50, 80, New Rectangle(0, 0, Globals.Images.GetImageSize(zname).Width, Globals.Images.GetImageSize(zname).Height), GraphicsUnit.Pixel)
            ' zbit stays alive as the picture shown by each naming dialog and is disposed after
            ' the loop.
            zg.Dispose()

            'モンスターの名前を入力
            'ボタンのないメッセージウィンドウの表示位置を呼び出し元の座標の基にする
            Dim parentGUIPoint As Point = Me.DisplayPicture.PointToScreen(Me.DisplayPicture.Bounds.Location)
            Dim name As String = ""

            Dim flag As Boolean = False
            ' The only way out is IsPetNameFree returning True for the name. A cancelled dialog leaves name
            ' at its previous value, and that value is checked again.
            Do
                'メッセージウィンドウの描画
                Dim form As MessageForm = New MessageForm(New Point(160 + parentGUIPoint.X, 137 + parentGUIPoint.Y), zbit, "はい", "いいえ")
                form.ShowMessage(zname & "が生まれました" & vbCrLf & "名前を入力してください(8文字)" & vbCrLf & _
                "現在育成中のモンスターと同じ名前は使えません", False, True, 8, "")
                'フォームの呼び出し情報がOKの場合、育成中のモンスター名を代入
                If form.ShowDialog() = DialogResult.OK Then
                    name = form.GetResult()
                End If
                form.Dispose()

                ' A taken name shows a message and the loop asks again; the first free name leaves
                ' the loop.
                If Globals.Items.IsPetNameFree(name) = False Then
                    flag = False
                    ConfirmDialog.ShowMessage(Me.DisplayPicture, name & "はすでに使われています", "", "", 50)
                Else
                    flag = True
                End If
            Loop Until flag = True

            'リザルトのビットマップが必要なくなるので解放
            zbit.Dispose()

            '作成
            Me.createdMonsterId = Globals.Items.CreateCompanion(Me.coreId, bestid, name, True)
            ' ResetCreature takes the species ID, while createdMonsterId holds what
            ' CreateCompanion returned.
            Globals.Items.ResetCreature(bestid) '保管に加える

            '保存したプロットをセット
            Dim aggr As Integer = Globals.Monsters.MapRequirementToTier(Globals.Monsters.GetFacilityValue(Me.coreId, CoreData.CoreAttribute.Rank))
            ' A tier above 0 from the core's rank grants one ticket of the matching colour.
            If aggr > 0 Then
                Globals.Trophies.AdjustTicket(CType(aggr, GameSession.TicketColor), 1)
            End If
        End If
    End Sub

    'レシピ表示
    ''' <summary>
    ''' Lists the obtained recipes that this core can make (its element, up to rank × 4), and marks
    ''' each slot with the material attribute the chosen recipe asks for (0 to 4, 5 = free), the
    ''' same values CreateMonster scores against.
    ''' </summary>
    Private Sub Guide_LeftClicked()
        Dim coreRank As Integer = Globals.Monsters.GetFacilityValue(Me.coreId, CoreData.CoreAttribute.Rank)
        Dim recipes As ArrayList = Globals.Items.GetLevelUpMoves(Me.coreElement, coreRank)

        Dim selector As New MonsterSelectForm(Me.Location, Me.Size, recipes, "選択")
        If selector.ShowDialog() = DialogResult.OK Then
            Dim species As Integer = selector.GetSelectedMonsterId()
            For i As Integer = 0 To Me.slotCount - 1
                ' Only the recipe markers change and placed materials stay. Cancelling the
                ' selector leaves the old markers.
                Me.slotRecipes(i) = Globals.Monsters.GetCompatibilityValue(species, i)
                Me.DrawSlot(i)
                Me.slotBoxes(i).Refresh()
            Next
        End If
        selector.Dispose()
    End Sub

    '全ての作成枠にマテリアルが入っている場合のみ作成可能にする
    Private Sub UpdateCreateEnabled()
        ' Any empty slot disables OK. With slotCount 0 the loop is skipped and OK is enabled.
        Dim filled As Boolean = True
        For i As Integer = 0 To Me.slotCount - 1
            If Me.slotMaterials(i) = 0 Then
                filled = False
                Exit For
            End If
        Next
        Me.OkButtonEnabled = filled
    End Sub

    Private Sub Slot_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' The hover frame is drawn at the slot's layout position less 3 px, matching the base
        ' frame drawn in the constructor.
        Dim slot As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Me.DrawOverlay(Globals.Images.GetImage("作成枠over"), SlotLeft + (slot \ 4) * SlotPitchX - 3, SlotTop + (slot Mod 4) * SlotPitchY - 3, 0, 0, 101 * 2 + 4, 106, False)
        Me.DisplayPicture.Refresh()
    End Sub

    Private Sub Slot_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Dim slot As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Me.DrawOverlay(Globals.Images.GetImage("作成枠base"), SlotLeft + (slot \ 4) * SlotPitchX - 3, SlotTop + (slot Mod 4) * SlotPitchY - 3, 0, 0, 101 * 2 + 4, 106, False)
        Me.DisplayPicture.Refresh()
    End Sub

    Private Sub Slot_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim row As SortableRow
        Dim rows As New ArrayList
        Dim candidates As ArrayList
        Dim found As Boolean = False
        Dim slotIndex As Integer = CType(CType(sender, PictureBox).Tag, Integer)

        If e.Button = Windows.Forms.MouseButtons.Left Then
            '作成枠に入っているマテリアルを一覧にする
            For i As Integer = 0 To Me.slotCount - 1

                '作成枠にマテリアルが入っている場合
                If Me.slotMaterials(i) > 0 Then

                    'マテリアルが既に一覧に入っている場合、個数を++する
                    found = False
                    ' Counts how many slots hold each material, so slots with 7, 7 and 9 give rows
                    ' 7:2 and 9:1. These rows and the core element go to GetPendingCompanionRows
                    ' to get the choices.
                    For Each existing As SortableRow In rows
                        If CType(existing.GetText(0), Integer) = Me.slotMaterials(i) Then
                            found = True
                            existing.SetText(1, CType(CType(existing.GetText(1), Integer) + 1, String))
                            Exit For
                        End If
                    Next

                    'まだ一覧に追加されていない場合、追加する
                    If found = False Then
                        row = New SortableRow(1)
                        row.SetText(0, CType(Me.slotMaterials(i), String))
                        row.SetText(1, CType(1, String))
                        rows.Add(row)
                        row = Nothing
                    End If
                End If
            Next

            'コアの属性に合う使用可能なマテリアルの一覧を取得
            candidates = Globals.Monsters.GetPendingCompanionRows(Me.coreElement, rows)

            '選択可能なマテリアルがあれば、選択場所を表示
            If candidates.Count > 0 Then
                Dim selector As New MaterialSelectForm(Me.Location, Me.Size, candidates, "選択", "研究")
                '選択された場合、クリックされた作成枠に選択されたマテリアルのインデックスを書き込む
                If selector.ShowDialog() = DialogResult.OK Then
                    ' The choice replaces whatever material the clicked slot held.
                    Me.slotMaterials(slotIndex) = selector.GetSelectedId()
                    'マテリアルを表示し、ピクチャボックスを更新
                    Me.DrawSlot(slotIndex)
                    Me.slotBoxes(slotIndex).Refresh()
                End If
                selector.Dispose()

                '全ての作成枠が埋まっているか確認
                Me.UpdateCreateEnabled()
            Else
                ' With no candidates the slot is left as it was.
                ConfirmDialog.ShowMessage(Me.DisplayPicture, "使用できるマテリアルがありません", "", "", 50)
            End If

        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            '記録が残っている場合、記録を消すだけ
            Me.slotMaterials(slotIndex) = 0
            ' A right click empties the slot and turns OK off, since at least this slot is now
            ' empty.
            Me.DrawSlot(slotIndex)
            Me.slotBoxes(slotIndex).Refresh()
            Me.OkButtonEnabled = False
        End If
    End Sub
End Class
