''' <summary>
''' Dialog that lets the user check one area row in a grid for character D and pick one of four
''' search options, then stores the choice through SetSlotAssignment when confirmed. Grid row events
''' set done to the checked area's ID and redraw the owned count. The toggle buttons go through
''' OptionChanged, which uses SelectOption to keep one button pressed and records the committed
''' choice in p1, so a failed or cancelled pick can revert to it. Option 3 needs an area first and
''' opens a sub-dialog that fills done2. OnConfirmed turns the pressed option into the final done2
''' value.
''' </summary>
Public Class ExplorationPanel
    Inherits MessageDialog
    Private WithEvents cList As GridControl
    ''' <summary>
    ''' ID of the checked grid row; 0 means no area is selected, which blocks option 3 and clears
    ''' the count caption.
    ''' </summary>
    Dim done As Integer
    Dim charID As Integer

    ''' <summary>
    ''' Index of the last committed option button, restored whenever an option 3 pick fails or is
    ''' cancelled.
    ''' </summary>
    Dim p1 As Integer

    Dim chk(3) As GraphicalButton
    ''' <summary>
    ''' Passed with the area ID to the companion count and companion list lookups.
    ''' </summary>
    Dim mT As Integer

    Public Sub New(ByVal l As Point, ByVal s As Size, ByVal D As Integer, Optional ByVal txt As String = "閉じる")
        MyBase.New(l, s, txt)

        ' OK stays disabled until a grid row is checked.
        OkButtonEnabled = False
        charID = D

        '選択した地域に含まれる採集可能マテリアルを検索する
        mT = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(D, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength)

        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        With cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("探索"), Globals.Monsters.GetResearchList(D))
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)

        '探索条件
        '00:手当り次第 01:同属性素材 02:無属性素材 03:マテリアル
        Dim str() As String = {"手当り次第", "同属性素材", "無属性素材", "指定マテリアル"}
        p1 = 0

        ' Each button's Tag is its index i, which OptionChanged reads back to know which option
        ' was clicked; only button 0 starts pressed, matching p1 = 0.
        For i As Integer = 0 To 3
            chk(i) = New GraphicalButton(New Point(580, 80 + i * 30), New Size(120, 25), GraphicalButton.ButtonMode.Toggle, i)
            With chk(i)
                .FontSize = 14
                .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), str(i), False, True)
                .Visible = True
                .Enabled = True
                If i = 0 Then .ShowPressedImage = True Else .ShowPressedImage = False
                AddHandler chk(i).Changed, AddressOf OptionChanged
            End With
            DisplayPicture.Controls.Add(chk(i))
        Next

        DrawCaption("探索命令", 560, 50, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        DrawCaption(Globals.Trophies.BuildTournamentSchedule(D, True), 560, 240, 260, 300, Color.White, StringAlignment.Near, StringAlignment.Near, True)
    End Sub

    ''' <summary>
    ''' Clears all four buttons before pressing n, so one button shows pressed; n must be 0 to 3.
    ''' </summary>
    Private Sub SelectOption(ByVal n As Integer)
        For i As Integer = 0 To 3
            chk(i).ShowPressedImage = False
        Next
        chk(n).ShowPressedImage = True
    End Sub

    ''' <summary>
    ''' OnConfirmed reads the pressed images rather than the toggle state, so every branch here ends
    ''' by calling SelectOption.
    ''' </summary>
    Private Sub OptionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim tagText As String = CStr(CType(sender, PictureBox).Tag)
        Select Case tagText
            Case 3
                '目的物を選択
                If done > 0 Then
                    Dim Lst As ArrayList = Globals.Monsters.GetCompanionList(done, mT)
                    If Lst.Count > 0 Then
                        Dim z As New MaterialSelectForm(Location, Size, Lst, "選択", "研究")
                        If z.ShowDialog = Windows.Forms.DialogResult.OK Then
                            done2 = z.GetSelectedId
                            SelectOption(CInt(tagText))
                            DrawCaption(Globals.Monsters.GetCompanionName(done2), 600, 200, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
                            p1 = CInt(tagText)
                        Else
                            ' On cancel the previous option is restored, and the target caption at
                            ' 600,200 is wiped only when no target was chosen before, so an
                            ' earlier pick stays visible.
                            If done2 = 0 Then
                                SelectOption(p1)
                                CopyBackground(600, 200, 200, 25)
                            Else
                                SelectOption(p1)
                            End If
                        End If
                        z.Dispose()
                    Else
                        ConfirmDialog.ShowMessage(DisplayPicture, "この探索エリアではマテリアルを見つけていません", "", "", 50)
                        SelectOption(p1)
                        CopyBackground(600, 200, 200, 25)
                    End If
                Else
                    ConfirmDialog.ShowMessage(DisplayPicture, "探索エリアを指定してください", "", "", 50)
                    SelectOption(p1)
                    CopyBackground(600, 200, 200, 25)
                End If
            ' Options 0 to 2 need no target, so any caption from an earlier option 3 pick is
            ' erased; done2 is left as is and is replaced in OnConfirmed.
            Case Else
                '目的物を削除
                SelectOption(CInt(tagText))
                p1 = CInt(tagText)
                CopyBackground(600, 200, 200, 25)
        End Select
        DisplayPicture.Refresh()
    End Sub

    ''' <summary>
    ''' Target ID chosen in the option 3 sub-dialog; 0 means none.
    ''' </summary>
    Dim done2 As Integer

    ''' <summary>
    ''' When the pointer leaves the grid, the count caption goes back to the checked area rather
    ''' than the last hovered row.
    ''' </summary>
    Private Sub AreaList_MouseLeft() Handles cList.MouseLeft
        If done = 0 Then
            CopyBackground(710, 170, 120, 25)
        Else
            DrawCaption("(" & Globals.Monsters.CountCompanionsOwned(done, mT) & "個)", 710, 170, 120, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        End If
        DisplayPicture.Refresh()
    End Sub

    Private Sub AreaList_MouseRowChanged(ByVal px As Integer, ByVal py As Integer) Handles cList.MouseRowChanged
        ' Previews the owned count for the hovered row, read from its ID column.
        DrawCaption("(" & Globals.Monsters.CountCompanionsOwned(CInt(cList.GetCellText(px, "ID")), mT) & "個)", 710, 170, 120, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        DisplayPicture.Refresh()
    End Sub

    Private Sub AreaList_SelectRow(ByVal px As Integer, ByVal py As Integer) Handles cList.SelectRow
        If cList.IsRowChecked(px) Then
            done = CInt(cList.GetCellText(px, "ID"))
            DrawCaption("(" & Globals.Monsters.CountCompanionsOwned(done, mT) & "個)", 710, 170, 120, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            OkButtonEnabled = True
        Else
            ' Unchecking drops the area and any target picked from it, and option 3 falls back to
            ' option 0 because it depends on the area.
            OkButtonEnabled = False
            'フィールドの直接選択を解除する
            done = 0
            done2 = 0
            If p1 = 3 Then
                p1 = 0
                SelectOption(p1)
            End If
            CopyBackground(600, 200, 200, 25)
        End If
        DisplayPicture.Refresh()
    End Sub

    Private Sub OnConfirmed() Handles MyBase.Confirmed
        ' For options 0 to 2, done2 becomes a code: option 1 gives 501, option 2 gives 502 and
        ' option 0 gives 0. Option 3 keeps the ID chosen in the sub-dialog. For example, with
        ' button 2 pressed and area 7 checked, the call passes done 7 and done2 502.
        If chk(3).ShowPressedImage = False Then
            done2 = 0
            If chk(1).ShowPressedImage Then
                done2 = 501
            ElseIf chk(2).ShowPressedImage Then
                done2 = 502
            End If
        End If

        ' The area's Stock value is looked up from done at confirm time, not when the row was
        ' checked.
        Globals.Items.SetSlotAssignment(charID, CharacterStats.Phase2.Stage2, done, Globals.Monsters.GetResearchValue(done, ItemDefinition2.ItemField.Stock), done2, 0)
    End Sub

End Class
