' Tests the tower screen's monster pop-up, management jobs, slot clicks, drops and weekly
' production and research by invoking the tower's private handlers through GameFixture.Run and
' reading the results through Globals. OnScreen hooks the next modal screen of a type and posts
' the test's work into that screen's message loop. Messages pauses the fixture's answering timer
' and uses its own timer to count and answer the boxes that one action opens. Slot positions are
' computed from the tower bitmap's height. Exceptions raised in posted work land in screenError
' and are raised again in Dispose, after the test body.
Imports System.Reflection

''' <summary>
''' The monster pop-up's menu and the tower's own jobs, each worked from a new
''' game through the tower's handlers, with weeks advanced by 進行.
''' </summary>
<Collection("game")>
Public Class TowerTests
    Implements IDisposable
    Private ReadOnly game As GameFixture
    ''' <summary>
    ''' Set by OnScreen's posted work when it throws; each failure replaces the previous one.
    ''' Dispose wraps it so the failure surfaces after the test.
    ''' </summary>
    Private screenError As Exception

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If screenError IsNot Nothing Then Throw New Exception("a screen's work failed", screenError)
    End Sub

    ''' <summary>Points at the grid row whose ID is id (wheeling down to it) and clicks it.</summary>
    Private Shared Sub ClickRow(ByVal grid As GridControl, ByVal id As Integer)
        ' First throws when no row has the ID.
        Dim row As Integer = Enumerable.Range(0, grid.LastRowIndex + 1).First(Function(r) grid.GetCellText(r, "ID") = CStr(id))
        Dim top As Func(Of Integer) = Function() CInt(GameFixture.Member(GameFixture.Member(grid, "vGrid"), "TopRow"))
        Dim point As Action(Of Integer) = Sub(r) GameFixture.Run(grid, "DispBox_MouseMove", grid, New MouseEventArgs(MouseButtons.None, 0, 5, r * grid.RowHeight + 2, 0))
        ' The pointer enters on the first data line first.
        point(1)
        Do While row - top() + 1 >= grid.VisibleRows
            GameFixture.Run(grid, "DispBox_MouseWheel", grid, New MouseEventArgs(MouseButtons.None, 0, 5, grid.RowHeight + 2, -120))
        Loop
        point(row - top() + 1)
        GameFixture.Run(grid, "DispBox_Click", grid, EventArgs.Empty)
    End Sub

    Private Shared Function OkEnabled(ByVal dialog As Form) As Boolean
        ' Calls the Interactive getter by name on the OK label.
        Return CBool(GameFixture.Run(GameFixture.Member(dialog, "cmdOK"), "get_Interactive"))
    End Function

    ''' <summary>Clicks OK; a dialog left open (OK off) is closed with ×. True when OK closed it.</summary>
    Private Shared Function PressOk(ByVal dialog As Form) As Boolean
        Dim ok As Object = GameFixture.Member(dialog, "cmdOK")
        ' A left-button mouse-up on the OK label is what presses it.
        GameFixture.Run(ok, "DisplayPicture_MouseUp", ok, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
        ' A closed dialog means OK accepted the choice.
        If Not dialog.Visible Then Return True
        ' Setting DialogResult ends the modal loop, so a refused OK does not leave the test
        ' waiting.
        dialog.DialogResult = DialogResult.Cancel
        Return False
    End Function

    ''' <summary>
    ''' Works the next modal screen of type T (others that come first are left waiting), posted to the
    ''' screen's own message loop so that the boxes it opens are answered in their turn.
    ''' </summary>
    Private Sub OnScreen(Of T As Form)(ByVal work As Action(Of T))
        ' Unlike ShopTests' Arm, nothing closes the screen after the work succeeds: the work
        ' itself must set DialogResult or press OK. Screens of other types only re-arm the hook.
        game.OnDialog = Sub(form)
                            If TypeOf form Is T Then
                                form.BeginInvoke(Sub()
                                                     Try
                                                         work(CType(form, T))
                                                     Catch ex As Exception
                                                         screenError = ex
                                                         ' Cancelling lets the modal call return so the
                                                         ' failure can be reported from Dispose.
                                                         form.DialogResult = DialogResult.Cancel
                                                     End Try
                                                 End Sub)
                            Else
                                OnScreen(work)
                            End If
                        End Sub
    End Sub

    Private Function SlotPoint(ByVal floor As Integer, ByVal slot As Integer) As Point
        ' Slots are 70 wide from x = 25, so +35 is a slot's centre: slot 1 gives 60 and slot 3
        ' gives 200. Floors are 90 high and counted up from the bitmap's bottom, so +45 is a
        ' floor's centre, from which the tower's SelectF value is subtracted. Example: height 900,
        ' floor 2, SelectF 0 give y = 765.
        Return New Point(25 + (slot - 1) * 70 + 35, CType(GameFixture.Member(game.Tower, "PictureInfoTower"), Bitmap).Height - floor * 90 + 45 - CInt(GameFixture.Member(game.Tower, "SelectF")))
    End Function

    ''' <summary>Moves the pointer onto a tower slot and clicks it.</summary>
    Private Sub ClickSlot(ByVal floor As Integer, ByVal slot As Integer, ByVal button As MouseButtons)
        Dim p As Point = SlotPoint(floor, slot)
        ' The pointer move comes before the click at the same point, as with a real pointer.
        GameFixture.Run(game.Tower, "Id_Tower_MouseMove", GameFixture.Member(game.Tower, "Tower"), New MouseEventArgs(MouseButtons.None, 0, p.X, p.Y, 0))
        GameFixture.Run(game.Tower, "Id_Tower_MouseClick", GameFixture.Member(game.Tower, "Tower"), New MouseEventArgs(button, 1, p.X, p.Y, 0))
    End Sub

    Private Function Kind(ByVal floor As Integer, ByVal slot As Integer) As Integer
        ' The Combat stat of the slot's facility is its type ID. The tests read 0 as an empty
        ' slot.
        Return Globals.Trophies.GetFacilityStat(Globals.Trophies.FindFacilityId(floor, slot), SessionData.ActionType.Combat)
    End Function

    ''' <summary>Installs facility type id in an empty slot through the 施設設置 window.</summary>
    Private Sub Install(ByVal floor As Integer, ByVal slot As Integer, ByVal id As Integer)
        ' The hook must be registered before the left click, because that click opens the window
        ' modally.
        OnScreen(Of FacilityWindow)(Sub(w)
                                        ClickRow(CType(GameFixture.Member(w, "cList"), GridControl), id)
                                        PressOk(w)
                                    End Sub)
        ClickSlot(floor, slot, MouseButtons.Left)
    End Sub

    ''' <summary>Drags a monster over a tower slot and drops it there when the slot accepts it.</summary>
    Private Sub DropOnSlot(ByVal floor As Integer, ByVal slot As Integer, ByVal monsterId As Integer)
        Dim box As PictureBox = CType(GameFixture.Member(game.Tower, "Tower"), PictureBox)
        ' Drag event coordinates are screen coordinates, so the slot point is converted from the
        ' picture box.
        Dim p As Point = box.PointToScreen(SlotPoint(floor, slot))
        ' The data is a string made of this prefix and the monster's ID.
        Dim e As New DragEventArgs(New DataObject("魔術師の塔:" & monsterId), 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.None)
        GameFixture.Run(game.Tower, "Id_Tower_DragOver", box, e)
        ' Stops the tower's MoveTimer between the drag-over and the drop.
        CType(GameFixture.Member(game.Tower, "MoveTimer"), Timer).Enabled = False
        ' The drop is made only when DragOver set an effect, as Windows drops only where a target
        ' accepts.
        If e.Effect <> DragDropEffects.None Then GameFixture.Run(game.Tower, "Id_Tower_DragDrop", box, e)
    End Sub

    ''' <summary>Hovers a monster panel (the pop-up opens) and clicks one of its labels.</summary>
    Private Sub ClickPopup(ByVal labels As String, ByVal index As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left, Optional ByVal panel As Integer = 0)
        ' Entering the monster panel fills the pop-up's label arrays that are read below.
        GameFixture.Run(game.Tower, "id_Disp_Monster_Enter", CType(GameFixture.Member(game.Tower, "panDisp_Monsters"), PictureBox())(panel), EventArgs.Empty)
        Dim label As Label = CType(GameFixture.Member(game.Tower, labels), Label())(index)
        ' Each label array has its own click handler. Any array other than the first two goes to
        ' the 3f handler.
        Dim handler As String = If(labels = "cLine_TowerOwnDataValue", "id_Disp_InfoTower_8f_Detail_Click",
                                   If(labels = "cLine_TowerAbilityName", "id_Disp_InfoTower_6f_Detail_Click", "id_Disp_InfoTower_3f_Detail_Click"))
        GameFixture.Run(game.Tower, handler, label, New MouseEventArgs(button, 1, 1, 1, 0))
    End Sub

    ''' <summary>
    ''' Runs act with the fixture's answering paused and answers the message boxes it opens (with
    ''' game.Answer, or in a list box by picking the row whose ID is pick). Returns how many opened;
    ''' any other screen is closed and counts 100.
    ''' </summary>
    Private Function Messages(ByVal act As Action, Optional ByVal pick As Integer = 0) As Integer
        Dim answerer As Timer = CType(GameFixture.Member(game, "answerer"), Timer)
        ' Forms already open are excluded, so only boxes opened by act are counted.
        Dim before As Form() = Application.OpenForms.Cast(Of Form)().ToArray()
        Dim count As Integer
        Dim mine As New Timer With {.Interval = 50}
        AddHandler mine.Tick, Sub()
                                  For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso x.Visible AndAlso Not before.Contains(x)).ToList()
                                      ' A message box counts 1 and any other modal screen counts
                                      ' 100, so an unexpected screen breaks an exact count.
                                      count += If(TypeOf box Is MessageForm, 1, 100)
                                      If pick > 0 AndAlso GameFixture.Member(box, "cList") IsNot Nothing Then
                                          ClickRow(CType(GameFixture.Member(box, "cList"), GridControl), pick)
                                          PressOk(box)
                                      Else
                                          ' OK is given only to message boxes, and only while
                                          ' game.Answer is True. Every other screen is cancelled.
                                          box.DialogResult = If(game.Answer AndAlso TypeOf box Is MessageForm, DialogResult.OK, DialogResult.Cancel)
                                      End If
                                  Next
                              End Sub
        ' Stopping the fixture's answerer keeps it from answering, uncounted, the boxes this timer
        ' handles.
        answerer.Stop()
        mine.Start()
        ' act runs synchronously, and the modal loops it opens keep pumping this timer's ticks.
        act()
        mine.Dispose()
        answerer.Start()
        Return count
    End Function

    Private Function AdvanceWeek() As String
        ' Runs the 進行 handler and returns the week's WorkingMsg text.
        GameFixture.Run(game.Tower, "cTurn_Pressed")
        Return CStr(GameFixture.Member(game.Tower, "WorkingMsg"))
    End Function

    Private Function PopupText(ByVal labels As String, ByVal index As Integer) As String
        ' Re-entering panel 0 refreshes the label before its text is read.
        GameFixture.Run(game.Tower, "id_Disp_Monster_Enter", CType(GameFixture.Member(game.Tower, "panDisp_Monsters"), PictureBox())(0), EventArgs.Empty)
        Return CType(GameFixture.Member(game.Tower, labels), Label())(index).Text
    End Function

    <Fact>
    Public Sub PopupFeedsTheMonsterAndShowsItsHistoryAndSkills()
        game.NewGame(element:=1)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        ' The food label opens a list box, counted once, in which row 3 is chosen.
        Assert.Equal(1, Messages(Sub() ClickPopup("cLine_TowerOwnDataValue", 5), pick:=3))
        Assert.Equal("バランス食", PopupText("cLine_TowerOwnDataValue", 5))
        Assert.Equal(25, Globals.Items.CalcTotalCost())

        ' With no history yet, the label shows a single box instead of the history list.
        Assert.Equal(1, Messages(Sub() ClickPopup("cLine_TowerOwnDataValue", 7)))
        ' Recording an event gives the history dialog a row to show.
        Globals.Items.RecordPetEvent(id, 2, 1)
        Dim history As String = Nothing
        OnScreen(Of BattleHistoryDialog)(Sub(d)
                                             history = CType(GameFixture.Member(d, "cList"), GridControl).GetCellText(0, "大会名")
                                             d.DialogResult = DialogResult.Cancel
                                         End Sub)
        ClickPopup("cLine_TowerOwnDataValue", 7)
        Assert.Equal("若葉杯", history)

        Dim skill As String = Nothing
        OnScreen(Of SkillListDialog)(Sub(d)
                                         skill = CType(GameFixture.Member(d, "cList"), GridControl).GetCellText(0, "技名")
                                         PressOk(d)
                                     End Sub)
        ClickPopup("cLine_TowerAbilityName", 0)
        Assert.Equal("火の粉", skill)
    End Sub

    <Fact>
    Public Sub PopupRefusesFoodAndEquipmentWhileAwayAndSkillsWhileUnknown()
        game.NewGame(element:=1)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        ' In both away phases, food and equipment clicks (left and right) are each refused with
        ' one box.
        For Each away As CharacterStats.Phase2 In {CharacterStats.Phase2.Stage2, CharacterStats.Phase2.Stage8}
            Globals.Items.SetSlotAssignment(id, away, 0, 4)
            Assert.Equal(1, Messages(Sub() ClickPopup("cLine_TowerOwnDataValue", 5)))
            Assert.Equal(1, Messages(Sub() ClickPopup("cLine_TowerOwnNamePlateValue", 0)))
            Assert.Equal(1, Messages(Sub() ClickPopup("cLine_TowerOwnNamePlateValue", 0, MouseButtons.Right)))
        Next
        ' The refused food choice left the starting food unchanged.
        Assert.Equal("基本食", Globals.Items.GetPetInfo(id, 5))
        ' A monster made from a core is raised (resting) first: no food choice, its skills not yet known.
        Dim young As Integer = Globals.Items.CreateCompanion(1, 2, "コドモ", True)
        ' The young monster's panel index is read from its Potential value.
        Dim panel As Integer = Globals.Items.GetPlayerCategoryValue(young, CharacterStats2.StatusField.Potential)
        Assert.Equal(CharacterStats.Phase2.Stage5, Globals.Items.GetSlotStatus(young))
        Assert.Equal(1, Messages(Sub() ClickPopup("cLine_TowerOwnDataValue", 5, panel:=panel)))
        Assert.Equal(1, Messages(Sub() ClickPopup("cLine_TowerAbilityName", 0, panel:=panel)))
    End Sub

    <Fact>
    Public Sub EquipsAnItemInASlotItsBodyAllowsAndTakesItOff()
        game.NewGame(element:=1)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        Globals.Monsters.AddEquipment(1)
        ' With one item added, the helm's ID is taken to be the equipment count.
        Dim helm As Integer = Globals.Monsters.GetEquipmentCount()
        Assert.Equal("装備不可", PopupText("cLine_TowerOwnNamePlateValue", 1))
        ' Clicking a slot the body does not allow shows nothing.
        Assert.Equal(0, Messages(Sub() ClickPopup("cLine_TowerOwnNamePlateValue", 1)))
        Assert.Equal(1, Messages(Sub() ClickPopup("cLine_TowerOwnNamePlateValue", 3)))
        Dim okBeforePick As Boolean = True
        OnScreen(Of ItemEquipDialog)(Sub(d)
                                         okBeforePick = OkEnabled(d)
                                         ClickRow(CType(GameFixture.Member(d, "cList"), GridControl), helm)
                                         PressOk(d)
                                     End Sub)
        ClickPopup("cLine_TowerOwnNamePlateValue", 0)
        Assert.False(okBeforePick)
        ' Aptitude1 now holds the helm's ID.
        Assert.Equal(helm, Globals.Items.GetPetNumeric(id, CharacterStats2.AptitudeKind.Aptitude1))
        Assert.Equal("炎の兜", PopupText("cLine_TowerOwnNamePlateValue", 0))
        ' Right-clicking the same label takes the helm off.
        ClickPopup("cLine_TowerOwnNamePlateValue", 0, MouseButtons.Right)
        Assert.Equal(0, Globals.Items.GetPetNumeric(id, CharacterStats2.AptitudeKind.Aptitude1))
        Assert.Equal("なし", PopupText("cLine_TowerOwnNamePlateValue", 0))
    End Sub

    <Fact>
    Public Sub BuildsAFloorOnlyWithTheMoney()
        game.NewGame(element:=1, bonus:=0)
        ' Without the money, the job shows one box and the floor count stays 2.
        Assert.Equal(1, Messages(Sub() GameFixture.Run(game.Tower, "ExecManageJob", "フロア建設")))
        Assert.Equal(2, Globals.Trophies.GetFloorCount())
        Globals.Trophies.SetMoney(1000)
        ' A refused confirmation builds nothing. Answer is set back before the next call.
        game.Answer = False
        GameFixture.Run(game.Tower, "ExecManageJob", "フロア建設")
        game.Answer = True
        Assert.Equal(2, Globals.Trophies.GetFloorCount())
        GameFixture.Run(game.Tower, "ExecManageJob", "フロア建設")
        Assert.Equal(3, Globals.Trophies.GetFloorCount())
        ' 1000 - 500: the floor cost 500.
        Assert.Equal(500, Globals.Trophies.Money)
        ' The new third floor's slot 5 is empty.
        Assert.Equal(0, Kind(3, 5))
        Assert.Equal(4000, Globals.Trophies.GetBuildCost())
    End Sub

    <Fact>
    Public Sub InstallsAFacilityOnlyWithItsElementsMaterial()
        ' A bonus-4 start has 25 of each 素材.
        game.NewGame(element:=1, bonus:=4)
        Dim okShort As Boolean = True
        OnScreen(Of FacilityWindow)(Sub(w)
                                        Dim grid As GridControl = CType(GameFixture.Member(w, "cList"), GridControl)
                                        ClickRow(grid, 7)
                                        ' Facility 7 cannot be afforded, so OK is off.
                                        okShort = OkEnabled(w)
                                        ClickRow(grid, 2)
                                        PressOk(w)
                                    End Sub)
        ClickSlot(2, 1, MouseButtons.Left)
        Assert.False(okShort)
        Assert.Equal(2, Kind(2, 1))
        ' Facility 2 took 20 fire 素材 and left the water 素材 untouched.
        Assert.Equal(5, Globals.Monsters.GetGaugeValue(GameDataStore.Element.Fire))
        Assert.Equal(25, Globals.Monsters.GetGaugeValue(GameDataStore.Element.Water))
    End Sub

    <Fact>
    Public Sub DemolishesAFacilityUnlessInUseOrOnTheFirstFloor()
        game.NewGame(element:=1, bonus:=4)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        Install(2, 1, 2)
        Install(2, 2, 1)
        ' The monster is dropped on the second facility, which its Support stat then records.
        DropOnSlot(2, 2, id)
        Assert.Equal(id, Globals.Trophies.GetFacilityStat(Globals.Trophies.FindFacilityId(2, 2), SessionData.ActionType.Support))
        ' Both refusals show one box: a facility in use and one on the first floor.
        Assert.Equal(1, Messages(Sub() ClickSlot(2, 2, MouseButtons.Right)))
        Assert.Equal(1, Messages(Sub() ClickSlot(1, 2, MouseButtons.Right)))
        ' Both facilities stayed, including type 43 at floor 1, slot 2.
        Assert.Equal({1, 43}, {Kind(2, 2), Kind(1, 2)})
        ' A free upper-floor facility is demolished.
        ClickSlot(2, 1, MouseButtons.Right)
        Assert.Equal(0, Kind(2, 1))
    End Sub

    <Fact>
    Public Sub KeepsAShelfOrStoreThatStillHoldsWhatItKeeps()
        game.NewGame(element:=1, bonus:=4)
        ' Extra neutral 素材 so that both installations below can be paid for.
        Globals.Monsters.AddGauge(GameDataStore.Element.None, 35)
        Install(2, 1, 41)
        Install(2, 2, 42)
        ' Fills the shelf with helms.
        For i As Integer = 1 To 11
            Globals.Monsters.AddEquipment(1)
        Next
        Globals.Monsters.ApplyCompanionGain(1, 101)
        ' The shelf and the store each refuse demolition with one box.
        Assert.Equal(1, Messages(Sub() ClickSlot(2, 1, MouseButtons.Right)))
        Assert.Equal(1, Messages(Sub() ClickSlot(2, 2, MouseButtons.Right)))
        Assert.Equal({41, 42}, {Kind(2, 1), Kind(2, 2)})
        ' After AddCompanionExp(1, 1) the store no longer refuses.
        Globals.Monsters.AddCompanionExp(1, 1)
        ClickSlot(2, 2, MouseButtons.Right)
        Assert.Equal(0, Kind(2, 2))
    End Sub

    <Fact>
    Public Sub ReservesAndCancelsProductionThatAdvancesEachWeek()
        game.NewGame(element:=1, bonus:=3)
        Globals.Monsters.AddGauge(GameDataStore.Element.None, 80)
        Install(2, 1, 31)
        Dim facility As Integer = Globals.Trophies.FindFacilityId(2, 1)
        Dim cost As Integer = Globals.Monsters.GetCompanionCompletionCost(1)
        Dim noneToMake As Integer
        Dim texts As New List(Of String)
        ' Arms the material selection, clicks the first slot label with button b, and records OK's
        ' state inside the selection and the label text afterwards. A click that opens no
        ' selection adds only the label text.
        Dim pickMaterial As Action(Of MaterialResearchDialog, MouseButtons) =
            Sub(d, b)
                OnScreen(Of MaterialSelectForm)(Sub(m)
                                                    ClickRow(CType(GameFixture.Member(m, "cList"), GridControl), 1)
                                                    texts.Add("OK " & OkEnabled(m))
                                                    PressOk(m)
                                                End Sub)
                GameFixture.Run(d, "Event_SelectItemMouseClick", CType(GameFixture.Member(d, "mlblMonsterInfo"), Label())(0), New MouseEventArgs(b, 1, 1, 1, 0))
                texts.Add(CType(GameFixture.Member(d, "mlblMonsterInfo"), Label())(0).Text)
            End Sub
        OnScreen(Of MaterialResearchDialog)(Sub(d)
                                                ' Nothing researched to 100% yet: nothing to make.
                                                noneToMake = Messages(Sub() pickMaterial(d, MouseButtons.Left))
                                                d.DialogResult = DialogResult.Cancel
                                            End Sub)
        ' The facility's left click opens the research dialog armed above.
        ClickSlot(2, 1, MouseButtons.Left)
        ' Material 1 is set as researched so that it can be made.
        Globals.Monsters.SetResearchProgress(1, 5)
        Globals.Monsters.AddResearchPoints(100)
        OnScreen(Of MaterialResearchDialog)(Sub(d)
                                                pickMaterial(d, MouseButtons.Left)
                                                ' Adds exactly the completion cost, so the next pick
                                                ' can be confirmed.
                                                Globals.Monsters.AddGauge(GameDataStore.Element.None, cost)
                                                pickMaterial(d, MouseButtons.Left)
                                                ' A right click clears the slot without opening the
                                                ' selection.
                                                pickMaterial(d, MouseButtons.Right)
                                                pickMaterial(d, MouseButtons.Left)
                                                PressOk(d)
                                            End Sub)
        ClickSlot(2, 1, MouseButtons.Left)
        Assert.Equal(1, noneToMake)
        ' In order: the first dialog's single label; a selection with OK off for lack of 素材; a
        ' selection confirmed; a right click that clears; and a second confirmation.
        Assert.Equal({"なし", "OK False", "なし", "OK True", "古びた木片(0%)", "なし", "OK True", "古びた木片(0%)"}, texts.ToArray())
        ' The reservation spent all the neutral 素材.
        Assert.Equal(0, Globals.Monsters.GetGaugeValue(GameDataStore.Element.None))
        Assert.Contains("マテリアル</color>を作成しています", AdvanceWeek())
        ' A week's progress on the reservation falls between 7 and 10.
        Assert.InRange(Globals.Monsters.GetProductionProgress(facility, 0), 7, 10)
    End Sub

    <Fact>
    Public Sub ResearchesAMaterialChosenInAMonthsFirstWeek()
        game.NewGame(element:=1, bonus:=0)
        ' A bonus-0 start cannot research, and one box says so.
        Assert.Equal(1, Messages(Sub() GameFixture.Run(game.Tower, "ExecManageJob", "研究")))
        game.NewGame(element:=1, bonus:=3)
        Dim enabled As Boolean() = Nothing
        OnScreen(Of UsagePanel)(Sub(p)
                                    ClickRow(CType(GameFixture.Member(p, "cList"), GridControl), 1)
                                    Dim counts As GraphicalButton() = CType(GameFixture.Member(p, "aList"), GraphicalButton())
                                    enabled = counts.Select(Function(c) c.Enabled).ToArray()
                                    ' The fifth count button is clicked only when it is enabled.
                                    If counts(4).Enabled Then GameFixture.Run(counts(4), "Display_Click", GameFixture.Member(counts(4), "Display"), EventArgs.Empty)
                                    PressOk(p)
                                End Sub)
        GameFixture.Run(game.Tower, "ExecManageJob", "研究")
        ' Only the first five count buttons are enabled.
        Assert.Equal({True, True, True, True, True, False, False, False, False, False}, enabled)
        Assert.Equal(1, Globals.Monsters.GetResearchTargetId())
        ' The five materials chosen were all used.
        Assert.Equal(0, Globals.Monsters.GetCompanionValue(1, ItemState.StatKind.Count))
        ' A second research is refused while one is running.
        Assert.Equal(1, Messages(Sub() GameFixture.Run(game.Tower, "ExecManageJob", "研究")))
        Assert.Contains("の研究が進んでいます", AdvanceWeek())
        ' Health holds the research progress, partway after one week.
        Assert.InRange(Globals.Monsters.GetCompanionValue(1, ItemState.StatKind.Health), 1, 99)
        Assert.Equal(1, Messages(Sub() GameFixture.Run(game.Tower, "ExecManageJob", "研究")))
        AdvanceWeek()
        AdvanceWeek()
        ' The month's last week ends the research: done by now, and a new one may be chosen.
        Assert.Contains("マテリアル</color>の研究ができます", AdvanceWeek())
        Assert.Equal(100, Globals.Monsters.GetCompanionValue(1, ItemState.StatKind.Health))
        Assert.Equal(0, Globals.Monsters.GetResearchTargetId())
    End Sub

    <Fact>
    Public Sub FinishedProductionCarriesItsSurplusIntoTheNextReservation()
        game.NewGame(element:=1, bonus:=3)
        ' The facility at floor 2, slot 1 on this start gets two reservations, the second one
        ' (101) starting at progress 5.
        Dim facility As Integer = Globals.Trophies.FindFacilityId(2, 1)
        Globals.Monsters.AddProduction(facility, 1, 0, False)
        Globals.Monsters.AddProduction(facility, 101, 5, False)
        Dim started As Boolean
        ' Progress of 100 completes nothing yet, and no text is returned.
        Assert.Equal("", Globals.Monsters.AdvanceProduction(facility, 100, started))
        Assert.Equal({1, 100}, {Globals.Monsters.GetProductionSlot(facility, 0), Globals.Monsters.GetProductionProgress(facility, 0)})
        ' The next 6 points complete material 1.
        Assert.Contains("古びた木片</color>が完成しました", Globals.Monsters.AdvanceProduction(facility, 6, started))
        Assert.Equal(6, Globals.Monsters.GetCompanionValue(1, ItemState.StatKind.Count))
        ' The finished reservation's slot is taken by 101, with progress 6, and slot 1 is now
        ' empty.
        Assert.Equal({101, 6, 0}, {Globals.Monsters.GetProductionSlot(facility, 0), Globals.Monsters.GetProductionProgress(facility, 0), Globals.Monsters.GetProductionSlot(facility, 1)})
    End Sub
End Class
