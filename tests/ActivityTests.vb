' Runs a monster's activities (part-time job, exploration, training, special training, dojo, rooms
' and nursery, call-back) through the tower screen's own private handlers. GameFixture.Member and
' GameFixture.Run reach those handlers and fields by reflection. A test first registers the work
' for the modal screen it expects with OnNext, then fires the drag, click or week advance that
' opens that screen, because the modal call does not return until the screen is closed. A 10 ms
' timer records every MessageForm that appears, so a test can count the messages a step produced.
' WithRolls swaps the program's random source so that outcomes are fixed.
Imports System.Reflection

''' <summary>
''' A monster's activities, each started as a player does: drag the monster onto
''' the tower's icon or facility, work the pop-up, and advance weeks with 進行.
''' </summary>
<Collection("game")>
Public Class ActivityTests
    Implements IDisposable
    ''' <summary>
    ''' The shared fixture that holds the tower screen. Its OnDialog and Answer settings stay in
    ''' effect for later tests, so tests that change Answer restore it in a Finally.
    ''' </summary>
    Private ReadOnly game As GameFixture
    ''' <summary>Every MessageForm seen open (the fixture answers them); Pick, when set, answers them instead.</summary>
    Private ReadOnly messages As New List(Of Form)
    ''' <summary>
    ''' When set, Pick answers every newly seen MessageForm itself, and the fixture's AnswerDialog
    ''' is not run on that tick.
    ''' </summary>
    Private Pick As Action(Of MessageForm)
    ''' <summary>
    ''' Ticks on the UI thread, so it also fires while a modal dialog's message loop is running, and
    ''' that is when new messages get seen.
    ''' </summary>
    Private WithEvents watcher As New Timer With {.Interval = 10}

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
        ' The watcher looks at each message first and then lets the fixture answer, so no message
        ' is answered before it is seen.
        CType(GameFixture.Member(game, "answerer"), Timer).Stop()
        watcher.Start()
    End Sub

    Private Sub Watch() Handles watcher.Tick
        ' The list is copied with ToList before the loop because answering a form can close it and
        ' change OpenForms.
        For Each f As MessageForm In Application.OpenForms.OfType(Of MessageForm)().ToList()
            ' A form is recorded only once, on the first tick it is visible. messages.Count
            ' therefore counts distinct messages, not ticks.
            If f.Visible AndAlso Not messages.Contains(f) Then
                messages.Add(f)
                If Pick IsNot Nothing Then Pick(f)
            End If
        Next
        ' Runs on every tick, including ticks with nothing new to answer.
        If Pick Is Nothing Then GameFixture.Run(game, "AnswerDialog")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The watcher is disposed before the fixture's timer is restarted, so the two never answer
        ' at the same time.
        watcher.Dispose()
        CType(GameFixture.Member(game, "answerer"), Timer).Start()
    End Sub

    ''' <summary>Moves the pointer onto a grid's data row (scrolling with the wheel) and clicks it.</summary>
    Private Shared Sub ClickRow(ByVal grid As GridControl, ByVal row As Integer)
        ' Reads TopRow, the first data row in view, from the grid's inner vGrid by reflection. It
        ' is read again after each scroll.
        Dim top As Func(Of Integer) = Function() CInt(GameFixture.Member(grid, "vGrid").GetType().GetField("TopRow").GetValue(GameFixture.Member(grid, "vGrid")))
        Dim move As Action(Of Integer) = Sub(r) GameFixture.Run(grid, "DispBox_MouseMove", grid, New MouseEventArgs(MouseButtons.None, 0, 5, r * grid.RowHeight + 2, 0))
        ' Puts the pointer over the grid first, so the wheel events below are sent with the
        ' pointer on the first data line.
        move(1)
        ' Scrolls down (delta -120) until the target row's line, row - TopRow + 1, is less than
        ' VisibleRows. For example, with VisibleRows 5, TopRow 0 and row 6, the line is 7, so it
        ' scrolls. Once TopRow is 3, the line is 4 and the loop stops.
        Do While row - top() + 1 >= grid.VisibleRows
            GameFixture.Run(grid, "DispBox_MouseWheel", grid, New MouseEventArgs(MouseButtons.None, 0, 5, grid.RowHeight + 2, -120))
        Loop
        ' Hovers the target's line before clicking, so the grid's click applies to the row under
        ' the pointer.
        move(row - top() + 1)
        GameFixture.Run(grid, "DispBox_Click", grid, EventArgs.Empty)
    End Sub

    ''' <summary>The data row whose ID column holds id, or -1.</summary>
    Private Shared Function RowOf(ByVal grid As GridControl, ByVal id As Integer) As Integer
        ' Searches only data rows 0 to 99. An id that is not found gives -1.
        For r As Integer = 0 To 99
            If grid.GetCellText(r, "ID") = CStr(id) Then Return r
        Next
        Return -1
    End Function

    Private Shared Sub Toggle(ByVal button As GraphicalButton)
        ' Sends a left click at (1,1) to the button's inner Display picture, which is how a player
        ' presses it.
        GameFixture.Run(button, "Display_Click", GameFixture.Member(button, "Display"), New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
    End Sub

    ''' <summary>Clicks the dialog's OK button; a dialog that stays open (OK off) is then closed with ×.</summary>
    Private Shared Sub PressOk(ByVal dialog As Form)
        Dim ok As Object = GameFixture.Member(dialog, "cmdOK")
        ' Presses OK through the button picture's MouseUp handler, as a real click does, instead
        ' of setting DialogResult.
        GameFixture.Run(ok, "DisplayPicture_MouseUp", ok, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
        ' Setting DialogResult on a modal form closes it, so a dialog whose OK did nothing does
        ' not leave the test blocked inside ShowDialog.
        If dialog.Visible Then dialog.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>Drags a monster onto one of the バイト/大会/探索 icons as the drag-and-drop does.</summary>
    Private Function DropOnIcon(ByVal icon As String, ByVal monsterId As Integer) As DragDropEffects
        ' The icons are the panConstruction pictures, and the one chosen is the picture whose Tag
        ' equals icon.
        Dim target As PictureBox = CType(GameFixture.Member(game.Tower, "panConstruction"), PictureBox()).First(Function(p) CStr(p.Tag) = icon)
        ' The dragged data is the text 魔術師の塔: followed by the monster id. The allowed effects are
        ' All, and the effect starts at None, so a handler that leaves it at None refuses the
        ' drop.
        Dim e As New DragEventArgs(New DataObject("魔術師の塔:" & monsterId), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
        GameFixture.Run(game.Tower, "id_ConstructionMonsterMinute_DragOver", target, e)
        ' Drop runs only after a drag-over that accepted, as Windows Forms does. The returned
        ' effect tells a test whether the target took the monster.
        If e.Effect <> DragDropEffects.None Then GameFixture.Run(game.Tower, "id_ConstructionMonsterMinute_DragDrop", target, e)
        Return e.Effect
    End Function

    ''' <summary>A point on the tower picture over slot (floor, slot), in the game.Tower control's client space.</summary>
    Private Function SlotPoint(ByVal floor As Integer, ByVal slot As Integer) As Point
        ' y is measured from the picture's bottom: floors are 90 pixels apart and slots 70.
        ' SelectF is subtracted as the current scroll of the tower view.
        Dim height As Integer = CType(GameFixture.Member(game.Tower, "PictureInfoTower"), Bitmap).Height
        ' For example, floor 2, slot 1 on a 600-pixel-high picture with SelectF 0 gives x = 25 + 0
        ' + 35 = 60 and y = 600 - 180 + 45 = 465.
        Return New Point(25 + (slot - 1) * 70 + 35, height - floor * 90 + 45 - CInt(GameFixture.Member(game.Tower, "SelectF")))
    End Function

    ''' <summary>Drags a monster over a tower slot and, when the slot accepts it, drops it there.</summary>
    Private Function DropOnSlot(ByVal floor As Integer, ByVal slot As Integer, ByVal monsterId As Integer) As DragDropEffects
        Dim towerBox As PictureBox = CType(GameFixture.Member(game.Tower, "Tower"), PictureBox)
        ' DragEventArgs takes screen coordinates, so the client-space slot point is converted with
        ' the tower picture's PointToScreen.
        Dim p As Point = towerBox.PointToScreen(SlotPoint(floor, slot))
        Dim e As New DragEventArgs(New DataObject("魔術師の塔:" & monsterId), 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.None)
        GameFixture.Run(game.Tower, "Id_Tower_DragOver", towerBox, e)
        ' MoveTimer is turned off once the drag-over has run and before any drop, so no tick from
        ' this drag is left pending.
        CType(GameFixture.Member(game.Tower, "MoveTimer"), Timer).Enabled = False
        If e.Effect <> DragDropEffects.None Then GameFixture.Run(game.Tower, "Id_Tower_DragDrop", towerBox, e)
        Return e.Effect
    End Function

    ''' <summary>Clicks a tower slot (pointer moved there first, as the hover pop-up needs).</summary>
    Private Sub ClickSlot(ByVal floor As Integer, ByVal slot As Integer, ByVal button As MouseButtons)
        Dim p As Point = SlotPoint(floor, slot)
        Dim towerBox As PictureBox = CType(GameFixture.Member(game.Tower, "Tower"), PictureBox)
        ' The move comes before the click so that the handler has the hovered slot when the click
        ' arrives. The click reuses the same point.
        GameFixture.Run(game.Tower, "Id_Tower_MouseMove", towerBox, New MouseEventArgs(MouseButtons.None, 0, p.X, p.Y, 0))
        GameFixture.Run(game.Tower, "Id_Tower_MouseClick", towerBox, New MouseEventArgs(button, 1, p.X, p.Y, 0))
    End Sub

    ''' <summary>Installs facility type kind in an empty slot through the 施設設置 window.</summary>
    Private Sub Build(ByVal floor As Integer, ByVal slot As Integer, ByVal kind As Integer)
        ' Registered before the click, because the click opens the facility window modally and
        ' returns only after it closes.
        OnNext(Of FacilityWindow)(Sub(f) PickAndOk(f, kind))
        ClickSlot(floor, slot, MouseButtons.Left)
        ' The facility's Combat stat is read as its installed kind. This confirms the window
        ' really built kind at (floor, slot).
        Assert.Equal(kind, Globals.Trophies.GetFacilityStat(Globals.Trophies.FindFacilityId(floor, slot), SessionData.ActionType.Combat))
    End Sub

    ''' <summary>Presses 進行 and returns the week's log.</summary>
    Private Function AdvanceWeek() As String
        ' Runs the 進行 button's handler once, which processes one week. WorkingMsg then holds that
        ' week's log text.
        GameFixture.Run(game.Tower, "cTurn_Pressed")
        Return CStr(GameFixture.Member(game.Tower, "WorkingMsg"))
    End Function

    ''' <summary>Checks the row of id in the screen's list (cList) and presses OK.</summary>
    Private Shared Sub PickAndOk(ByVal dialog As Form, ByVal id As Integer)
        Dim grid As GridControl = CType(GameFixture.Member(dialog, "cList"), GridControl)
        ' If id is not among the rows, RowOf gives -1 and that is what is clicked.
        ClickRow(grid, RowOf(grid, id))
        PressOk(dialog)
    End Sub

    ''' <summary>Works the next modal screen of type T (other modal screens open meanwhile are passed over).</summary>
    Private Sub OnNext(Of T As Form)(ByVal work As Action(Of T))
        ' Replaces any earlier handler. A dialog of another type re-registers the same work, so
        ' the next dialog can still reach it.
        game.OnDialog = Sub(f)
                            If TypeOf f Is T Then work(DirectCast(f, T)) Else OnNext(work)
                        End Sub
    End Sub

    ''' <summary>A new game whose two Yellow tickets (the starting bonus) are exchanged for 素材 (row 4: 30 neutral
    ''' each, row 6: 20 water each) at the チケット交換; returns the first monster.</summary>
    Private Function NewGameWithStock(ByVal element As Integer, Optional ByVal exchangeRow As Integer = 4) As Integer
        ' bonus 2 gives the two Yellow tickets that the exchange below uses up.
        game.NewGame(element:=element, bonus:=2)
        OnNext(Of TicketShopDialog)(Sub(f)
                                        Dim grid As GridControl = CType(GameFixture.Member(f, "cList"), GridControl)
                                        ' Two exchanges are made, one per ticket. The rows are
                                        ' clicked again each time, and OK is pressed directly
                                        ' rather than through PressOk, because the shop stays open
                                        ' between exchanges.
                                        For i As Integer = 1 To 2
                                            ClickRow(grid, RowOf(grid, exchangeRow))
                                            Dim ok As Object = GameFixture.Member(f, "cmdOK")
                                            GameFixture.Run(ok, "DisplayPicture_MouseUp", ok, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                                        Next
                                        ' The shop is closed with Cancel only after both exchanges
                                        ' are done.
                                        f.DialogResult = DialogResult.Cancel
                                    End Sub)
        ' Opens the ticket shop the way the management menu does. The OnNext above handles it.
        GameFixture.Run(game.Tower, "ExecManageJob", "チケット交換")
        ' No Yellow ticket left shows that both exchanges went through.
        Assert.Equal(0, Globals.Trophies.GetTicketCount(GameSession.TicketColor.Yellow))
        ' Key 0 is the starting monster's id.
        Return Globals.Items.GetPlayerIdByKey(0)
    End Function

    ''' <summary>Every roll of the program's Helpers.NextRandom gives its lowest (or highest) value, save the
    ''' rolls from 0 (BoundedCounter scatters its bytes with those and needs them to differ).</summary>
    Private Class FixedRolls : Inherits Random
        ''' <summary>
        ''' Chooses the end of the range for every roll whose lower bound is not 0.
        ''' </summary>
        Public Low As Boolean
        Public Overrides Function [Next](ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
            ' maxValue is exclusive in Random.Next, so "high" is maxValue - 1. For example,
            ' Next(1, 101) gives 1 when Low and 100 otherwise. Rolls from 0 stay truly random.
            Return If(minValue = 0, MyBase.Next(minValue, maxValue), If(Low, minValue, maxValue - 1))
        End Function
    End Class

    ''' <summary>Runs work with the program's rolls fixed: low, success rolls succeed and an explorer strands;
    ''' high, an explorer keeps to its orders.</summary>
    Private Shared Sub WithRolls(ByVal low As Boolean, ByVal work As Action)
        ' Randomization is Helpers' private shared Random, reached by reflection.
        Dim rolls As FieldInfo = GetType(Helpers).GetField("Randomization", BindingFlags.NonPublic Or BindingFlags.Static)
        rolls.SetValue(Nothing, New FixedRolls With {.Low = low})
        Try
            work()
        Finally
            ' Runs in Finally, so a failing assertion inside work still leaves later tests with an
            ' unfixed Random.
            rolls.SetValue(Nothing, New Random)
        End Try
    End Sub

    ''' <summary>The uses a monster has of a skill it knows (0 when it does not know it).</summary>
    Private Shared Function Uses(ByVal monsterId As Integer, ByVal skillId As Integer) As Integer
        ' TryGetPlayerStat fills known with a skill id and count with its uses for each of the
        ' slots 0 to 5.
        Dim known, count As Integer
        For slot As Integer = 0 To 5
            ' The first slot holding skillId decides the result. A slot that TryGetPlayerStat
            ' rejects is skipped.
            If Globals.Items.TryGetPlayerStat(monsterId, slot, known, count) AndAlso known = skillId Then Return count
        Next
        Return 0
    End Function

    Private Shared Function Status(ByVal monsterId As Integer) As CharacterStats.Phase2
        Return Globals.Items.GetSlotStatus(monsterId)
    End Function

    Private Shared Function Slot(ByVal monsterId As Integer, ByVal kind As CharacterStats.StatKind) As Integer
        Return Globals.Items.GetSlotValue(monsterId, kind)
    End Function

    Private Shared Function Occupant(ByVal floor As Integer, ByVal slot As Integer) As Integer
        ' The Support stat of the facility at (floor, slot) is read as the monster living there.
        ' The tests treat 0 as empty.
        Return Globals.Trophies.GetFacilityStat(Globals.Trophies.FindFacilityId(floor, slot), SessionData.ActionType.Support)
    End Function

    ' ---- アルバイト ----
    <Fact>
    Public Sub PartTimeJobPaysItsWageEachWeek()
        ' Advance weeks one at a time with the job running. The monster starts in room (1,1).
        game.NewGame(element:=1)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        OnNext(Of TournamentSchedule)(Sub(f)
                                          ' OK is disabled until a job row is checked.
                                          Assert.False(CBool(GameFixture.Run(f, "get_OkButtonEnabled")))   ' no job picked yet
                                          Toggle(CType(GameFixture.Member(f, "cButton"), GraphicalButton())(1))           ' 2週間
                                          PickAndOk(f, 1)                                                      ' 荷物運び
                                      End Sub)
        ' Dropping on the バイト icon opens TournamentSchedule, and the OnNext above chooses 2 weeks
        ' and job row 1.
        Assert.Equal(DragDropEffects.Move, DropOnIcon("バイト", id))
        Assert.Equal(CharacterStats.Phase2.Stage1, Status(id))
        ' The assignment is kept in the monster's slots: Attack holds the job row (1) and Defense
        ' the weeks chosen (2).
        Assert.Equal(1, Slot(id, CharacterStats.StatKind.Attack))
        Assert.Equal(2, Slot(id, CharacterStats.StatKind.Defense))
        ' No facility is listed as in use by the monster while its job is pending.
        Assert.Equal(0, Globals.Trophies.GetFacilityIdByUse(id))
        For week As Integer = 1 To 2
            ' Taken just before the week, so the expected money after the week differs from this
            ' only by the wage.
            Dim money As Integer = Globals.Trophies.Money - Globals.Items.CalcTotalCost() - Globals.Trophies.GetCraftCost()
            Dim log As String = AdvanceWeek()
            Assert.Matches("荷物運び</color>に<color=#\w+>(大成功|成功|失敗)</color>しました", log)
            ' Passes if the money rose by exactly one of 20, 40 or 60.
            Assert.Contains({20, 40, 60}, Function(wage) Globals.Trophies.Money = money + wage)
        Next
        ' After the two weeks the monster is idle again and back in room (1,1).
        Assert.Equal(CharacterStats.Phase2.Stage0, Status(id))
        Assert.Equal(id, Occupant(1, 1))
    End Sub

    ' ---- 探索 ----
    <Fact>
    Public Sub ExplorationBringsTheChosenMaterialHome()
        ' bonus 3 gives the starting material 古びた木片. Its count before the trip is kept in owned.
        game.NewGame(element:=1, bonus:=3)                          ' マテリアル: 古びた木片 (found in はじまりの森)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        Dim owned As Integer = Globals.Monsters.GetCompanionValue(1, ItemState.StatKind.Count)
        Dim dropped As Boolean
        OnNext(Of ExplorationPanel)(Sub(f)
                                        Dim list As GridControl = CType(GameFixture.Member(f, "cList"), GridControl)
                                        Dim chk() As GraphicalButton = CType(GameFixture.Member(f, "chk"), GraphicalButton())
                                        ' Clicking the first area row checks it. This click opens
                                        ' no window, so the material handler is registered only
                                        ' afterwards.
                                        ClickRow(list, 0)
                                        OnNext(Of MaterialSelectForm)(Sub(m) PickAndOk(m, 1))
                                        ' BeginInvoke queues the rest onto the panel's own modal
                                        ' message loop, so it runs after the panel has opened and
                                        ' this handler has returned.
                                        f.BeginInvoke(Sub()
                                                          ' Choosing 指定マテリアル opens MaterialSelectForm, which
                                                          ' the OnNext above answers with material 1.
                                                          Toggle(chk(3))                                    ' 指定マテリアル
                                                          ClickRow(list, 0)                                 ' the area unchecked drops its material
                                                          ' dropped records that unchecking the area switched
                                                          ' the policy from chk(3) back to chk(0).
                                                          dropped = chk(0).ShowPressedImage AndAlso Not chk(3).ShowPressedImage
                                                          ClickRow(list, 0)
                                                          ' A fresh handler for the second MaterialSelectForm,
                                                          ' because OnNext's registration is replaced each
                                                          ' time.
                                                          OnNext(Of MaterialSelectForm)(Sub(m) PickAndOk(m, 1))
                                                          Toggle(chk(3))
                                                          PressOk(f)
                                                      End Sub)
                                    End Sub)
        ' With high rolls, no chance event overrides the order.
        WithRolls(False, Sub()                                       ' no chance event overrides the order
                              Assert.Equal(DragDropEffects.Move, DropOnIcon("探索", id))
                              Assert.Equal(CharacterStats.Phase2.Stage2, Status(id))
                              ' Attack holds the area (1) and Speed the length of the trip (1
                              ' week).
                              Assert.Equal(1, Slot(id, CharacterStats.StatKind.Attack))
                              Assert.Equal(1, Slot(id, CharacterStats.StatKind.Speed))
                              Assert.Contains("はじまりの森</color>を探索中", AdvanceWeek())
                              ' The second week brings the monster home with 2 pieces of the
                              ' chosen material.
                              Assert.Contains("はじまりの森</color>から帰還" & vbCrLf & "<color=#ff69b4>古びた木片</color>を2個入手しました", AdvanceWeek())
                          End Sub)
        Assert.True(dropped)
        ' The material count grew by exactly the 2 pieces named in the log.
        Assert.Equal(owned + 2, Globals.Monsters.GetCompanionValue(1, ItemState.StatKind.Count))
        Assert.Equal(CharacterStats.Phase2.Stage0, Status(id))
        Assert.Equal(id, Occupant(1, 1))
    End Sub

    <Fact>
    Public Sub ExplorationPolicyNeedsAnAreaAndAFindForAChosenMaterial()
        game.NewGame(element:=1)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        Dim chosen As Boolean = True
        ' Messages are counted from here, so only the two refusals below add to the count.
        Dim shown As Integer = messages.Count
        OnNext(Of ExplorationPanel)(Sub(f)
                                        Dim chk() As GraphicalButton = CType(GameFixture.Member(f, "chk"), GraphicalButton())
                                        f.BeginInvoke(Sub()
                                                          Toggle(chk(3))                                    ' 探索エリアを指定してください
                                                          ClickRow(CType(GameFixture.Member(f, "cList"), GridControl), 0)
                                                          Toggle(chk(3))                                    ' この探索エリアではマテリアルを見つけていません
                                                          ' Read right after the second refusal, so chosen is
                                                          ' False when 指定マテリアル did not stay pressed.
                                                          chosen = chk(3).ShowPressedImage
                                                          Toggle(chk(2))                                    ' 無属性素材
                                                          PressOk(f)
                                                      End Sub)
                                    End Sub)
        Assert.Equal(DragDropEffects.Move, DropOnIcon("探索", id))
        ' Two messages, one for each refused 指定マテリアル press.
        Assert.Equal(shown + 2, messages.Count)
        Assert.False(chosen)
        Assert.Equal(502, Slot(id, CharacterStats.StatKind.Speed))
        ' A monster already sent out accepts no other drop, so the drag-over leaves the effect at
        ' None.
        Assert.Equal(DragDropEffects.None, DropOnIcon("バイト", id))  ' away exploring
    End Sub

    <Fact>
    Public Sub ALostExplorerIsSearchedForByThePartiesHired()
        game.NewGame(element:=1)                                      ' 金+1000: 1500
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        Dim log As String = ""
        ' With low rolls, the explorer strands.
        WithRolls(True, Sub()
                            ' a one-week trip to ほのお山 (area 4, too hard for it), as the 探索 window's OK sends it
                            Globals.Items.SetSlotAssignment(id, CharacterStats.Phase2.Stage2, 4, 1, 0, 0)
                            ' Releases the monster's room use, as sending it out does.
                            Globals.Trophies.TakeFacilityUse(id, False)
                            Pick = Sub(m)
                                       ' Every message in this week is answered by Pick. A message
                                       ' with a party list gets row 1 checked, and all of them are
                                       ' closed with OK.
                                       Dim parties As GridControl = CType(GameFixture.Member(m, "cList"), GridControl)
                                       If parties IsNot Nothing Then ClickRow(parties, RowOf(parties, 1))   ' 1隊編成
                                       m.DialogResult = DialogResult.OK
                                   End Sub
                            Try
                                ' Pick is cleared in Finally, so the watcher returns to the
                                ' fixture's answers even if the assertion fails.
                                Assert.Contains("ほのお山</color>から帰還しません", AdvanceWeek())
                            Finally
                                Pick = Nothing
                            End Try
                            Assert.Equal(CharacterStats.Phase2.Stage8, Status(id))
                            ' 450 is taken from the 1500 on top of the week's running cost when
                            ' the search parties are hired.
                            Assert.Equal(1500 - 450 - Globals.Items.CalcTotalCost(), Globals.Trophies.Money)
                            ' 28 weeks at 3 a week need 10 weeks: 9 weeks give 27, which is short,
                            ' and 10 give 30.
                            For week As Integer = 1 To 10                  ' 28 weeks of search, 3 a week with one party
                                log = AdvanceWeek()
                            Next
                        End Sub)
        ' Only the last week's log is checked for the find.
        Assert.Contains("ヒノコ</color>が見つかりました", log)
        Assert.Equal(CharacterStats.Phase2.Stage0, Status(id))
        Assert.Equal(id, Occupant(1, 1))
    End Sub

    ' ---- 訓練 ----
    <Fact>
    Public Sub TrainingInAFacilityLastsThePeriodChosen()
        Dim id As Integer = NewGameWithStock(1)
        ' Build leaves a facility of kind 11 at (2,1). NewGameWithStock has already supplied the
        ' 素材.
        Build(2, 1, 11)                                               ' 無の訓練所
        OnNext(Of TrainingDialog)(Sub(f)
                                      ' mlblTerm button 0 chooses 4 weeks, which the Defense slot
                                      ' then shows.
                                      Toggle(CType(GameFixture.Member(f, "mlblTerm"), GraphicalButton())(0))   ' 4週間
                                      PressOk(f)
                                  End Sub)
        ' The drop on the facility opens TrainingDialog modally, and the OnNext above answers it.
        Assert.Equal(DragDropEffects.Move, DropOnSlot(2, 1, id))
        Assert.Equal(CharacterStats.Phase2.Stage4, Status(id))
        Assert.Equal(4, Slot(id, CharacterStats.StatKind.Defense))
        Assert.Equal(id, Occupant(2, 1))
        ' Training moves the monster out of room (1,1) and into the facility.
        Assert.Equal(0, Occupant(1, 1))
        WithRolls(True, Sub()
                            For week As Integer = 1 To 3
                                ' The first 3 of the 4 weeks report training in progress, and the
                                ' fourth reports the end.
                                Assert.Contains("ヒノコ</color>は訓練しています", AdvanceWeek())
                            Next
                            Assert.Contains("ヒノコ</color>の訓練が終わりました", AdvanceWeek())
                        End Sub)
        ' HpPercent above 0 is taken as the experience gained.
        Assert.True(Globals.Items.GetPlayerCategoryValue(id, CharacterStats2.StatusField.HpPercent) > 0)   ' experience gained
        Assert.Equal(CharacterStats.Phase2.Stage0, Status(id))
        Assert.Equal(0, Occupant(2, 1))
        ' When training ends, the facility is freed and the monster goes back to room (1,1).
        Assert.Equal(id, Occupant(1, 1))
    End Sub

    <Fact>
    Public Sub OpenEndedTrainingIsResetByClickingItsFacility()
        Dim id As Integer = NewGameWithStock(1)
        Build(2, 1, 11)
        ' PressOk keeps the dialog's defaults. With no period chosen, the Defense slot reads 99.
        OnNext(Of TrainingDialog)(AddressOf PressOk)                  ' 指定しない, 通常訓練, 40%
        Assert.Equal(DragDropEffects.Move, DropOnSlot(2, 1, id))
        ' 99 in Defense marks the open-ended training.
        Assert.Equal(99, Slot(id, CharacterStats.StatKind.Defense))
        OnNext(Of TrainingDialog)(Sub(f)
                                      Toggle(CType(GameFixture.Member(f, "mlblTerm"), GraphicalButton())(2))   ' 6週間
                                      Toggle(CType(GameFixture.Member(f, "mlblKind"), GraphicalButton())(2))   ' 攻撃限界突破
                                      Toggle(CType(GameFixture.Member(f, "mlblRest"), GraphicalButton())(0))   ' 休みなし
                                      PressOk(f)
                                  End Sub)
        ' Clicking the facility of open-ended training opens TrainingDialog again, and the new
        ' choices replace the old ones.
        ClickSlot(2, 1, MouseButtons.Left)
        ' The slots now hold the new choices: Defense 6 weeks, Speed kind 2, Stamina rest 0.
        Assert.Equal(6, Slot(id, CharacterStats.StatKind.Defense))
        Assert.Equal(2, Slot(id, CharacterStats.StatKind.Speed))
        Assert.Equal(0, Slot(id, CharacterStats.StatKind.Stamina))
        Dim shown As Integer = messages.Count
        ' A fixed period is running now, so clicking only shows a message.
        ClickSlot(2, 1, MouseButtons.Left)                            ' 訓練中です(あと6週)
        ' Pending window messages are processed before counting, so the watcher has had its chance
        ' to record the message.
        Application.DoEvents()
        Assert.Equal(shown + 1, messages.Count)
        ' The 6-week period is unchanged by the second click.
        Assert.Equal(6, Slot(id, CharacterStats.StatKind.Defense))
    End Sub

    ' ---- 特訓 ----
    <Fact>
    Public Sub SpecialTrainingTeachesASkillTheTowerKnows()
        Dim id As Integer = NewGameWithStock(1)
        Build(2, 1, 16)                                               ' 無の特訓部屋
        Dim shown As Integer = messages.Count
        ' The drop is accepted, but with no skill to teach it shows only a message and the monster
        ' stays idle.
        Assert.Equal(DragDropEffects.Move, DropOnSlot(2, 1, id))      ' nothing to learn yet: a message, no window
        Assert.Equal(shown + 1, messages.Count)
        Assert.Equal(CharacterStats.Phase2.Stage0, Status(id))
        ' Marking skill 6 as used makes it teachable. The TournamentWindow handler below picks it.
        Globals.Items.MarkSkillUsed(6)                                ' 魔力弾, as a 技本 from the チケット交換 leaves it
        OnNext(Of TournamentWindow)(Sub(f) PickAndOk(f, 6))
        WithRolls(True, Sub()
                         Assert.Equal(DragDropEffects.Move, DropOnSlot(2, 1, id))
                         Assert.Equal(CharacterStats.Phase2.Stage6, Status(id))
                         ' Attack holds the skill (6) and Defense the 2 weeks of learning.
                         Assert.Equal(6, Slot(id, CharacterStats.StatKind.Attack))
                         Assert.Equal(2, Slot(id, CharacterStats.StatKind.Defense))
                         Assert.Contains("魔力弾</color>を習得中", AdvanceWeek())
                         Assert.Contains("魔力弾</color>の習得に<color=#00ffff>成功", AdvanceWeek())
                     End Sub)
        ' A freshly learnt 魔力弾 starts with 12 uses.
        Assert.Equal(12, Uses(id, 6))
        Assert.Equal(CharacterStats.Phase2.Stage0, Status(id))
        Assert.Equal(id, Occupant(1, 1))
    End Sub

    <Fact>
    Public Sub ASeventhSkillLearntMakesTheMonsterForgetOne()
        Dim id As Integer = NewGameWithStock(1)
        Build(2, 1, 16)
        Globals.Items.MarkSkillUsed(6)
        ' Five skills given with rate 10 plus the 火の粉 it starts with make six, the slots that Uses
        ' scans.
        For Each known As Integer In {1, 2, 3, 4, 5}                  ' six skills with 火の粉
            Globals.Items.SetPetRate(id, known, 10)
        Next
        OnNext(Of TournamentWindow)(Sub(f) PickAndOk(f, 6))
        WithRolls(True, Sub()
                         Assert.Equal(DragDropEffects.Move, DropOnSlot(2, 1, id))
                         ' The first week only learns. The forget dialog is registered after it,
                         ' because it opens during the second week.
                         AdvanceWeek()
                         OnNext(Of SkillForgetDialog)(Sub(f)
                                                          ' The forget dialog cannot be closed without
                                                          ' choosing, so the test does not try to.
                                                          Assert.False(CBool(GameFixture.Run(f, "get_CloseButtonEnabled")))
                                                          ' Row 11 is 火の粉, the skill dropped to make room.
                                                          PickAndOk(f, 11)            ' 火の粉
                                                      End Sub)
                         Assert.Contains("魔力弾</color>の習得に<color=#00ffff>成功", AdvanceWeek())
                     End Sub)
        Assert.Equal(12, Uses(id, 6))
        Assert.Equal(0, Uses(id, 11))
        ' GetPlayerCikValue reads 6 after a seventh skill was learnt and one was forgotten.
        Assert.Equal(6, Globals.Items.GetPlayerCikValue(id))
    End Sub

    ' ---- 道場 ----
    <Fact>
    Public Sub DojoRaisesASkillsUses()
        Dim id As Integer = NewGameWithStock(1)
        Build(2, 1, 21)                                               ' 無の道場
        Dim shown As Integer = messages.Count
        ' The drop is accepted, but with no neutral skill it shows only a message and opens no
        ' window.
        Assert.Equal(DragDropEffects.Move, DropOnSlot(2, 1, id))      ' no neutral skill yet: a message, no window
        Assert.Equal(shown + 1, messages.Count)
        ' Rate 12 and pair 10 stand in for the skill's learning and its battle use.
        Globals.Items.SetPetRate(id, 3, 12)                           ' かみつき learnt, as the level-up learning does,
        Globals.Items.SetPetPair(id, 3, 10)                           ' and used ten times, as the tournament battles count it
        OnNext(Of DojoWindow)(Sub(f) PickAndOk(f, 3))
        WithRolls(True, Sub()
                         Assert.Equal(DragDropEffects.Move, DropOnSlot(2, 1, id))
                         Assert.Equal(CharacterStats.Phase2.Stage7, Status(id))
                         ' Attack holds the skill being trained (3).
                         Assert.Equal(3, Slot(id, CharacterStats.StatKind.Attack))
                         Assert.Contains("かみつき</color>の技回数を増やしています", AdvanceWeek())
                         Assert.Contains("かみつき</color>の回数増加に<color=#00ffff>成功</color>(+2)", AdvanceWeek())
                     End Sub)
        ' 12 starting uses plus the +2 that the log reports.
        Assert.Equal(12 + 2, Uses(id, 3))
        Assert.Equal(CharacterStats.Phase2.Stage0, Status(id))
    End Sub

    ' ---- 個室・育成 ----
    <Fact>
    Public Sub AMonsterMovesToAnotherRoomAndANewbornRestsInTheNursery()
        Dim id As Integer = NewGameWithStock(1)
        ' (1,2) is a free room, so the monster moves there and (1,1) empties.
        Assert.Equal(DragDropEffects.Move, DropOnSlot(1, 2, id))
        Assert.Equal(id, Occupant(1, 2))
        ' A room also records its occupant in the Special stat.
        Assert.Equal(id, Globals.Trophies.GetFacilityStat(Globals.Trophies.FindFacilityId(1, 2), SessionData.ActionType.Special))
        Assert.Equal(0, Occupant(1, 1))

        ' The last argument creates the companion as a newborn, which gets status Stage5.
        Dim baby As Integer = Globals.Items.CreateCompanion(1, 2, "コドモ", True)   ' as モンスター作成 makes it
        Assert.Equal(CharacterStats.Phase2.Stage5, Status(baby))
        Build(2, 1, 6)                                                ' 無の育成部屋
        WithRolls(True, Sub()
                         ' The nursery takes a newborn of its element. The earlier test shows it
                         ' refuses idle monsters.
                         Assert.Equal(DragDropEffects.Move, DropOnSlot(2, 1, baby))
                         Assert.Equal(baby, Occupant(2, 1))
                         ' CurrentHp is read before the week, so the assertion below sees only
                         ' that week's change.
                         Dim left As Integer = Globals.Items.GetPlayerCategoryValue(baby, CharacterStats2.StatusField.CurrentHp)
                         Assert.Contains("コドモ</color>の育成をしています", AdvanceWeek())
                         ' a nursery of level 1 gives 8 + (3..5), a plain room only 6 + (3..5)
                         Assert.Equal(left - (8 + 3), Globals.Items.GetPlayerCategoryValue(baby, CharacterStats2.StatusField.CurrentHp))
                     End Sub)
    End Sub

    <Fact>
    Public Sub TheTowerTakesAMonsterOnlyWhereItsStateAndElementFit()
        ' exchangeRow 6 turns both tickets into water 素材 (2 × 20 = 40) so that a water nursery can
        ' be built.
        Dim id As Integer = NewGameWithStock(1, exchangeRow:=6)      ' 40 water 素材
        Build(2, 1, 8)                                                ' 水の育成部屋
        Dim baby As Integer = Globals.Items.CreateCompanion(1, 2, "コドモ", True)
        ' The newborn's starting room, used below to check that it empties.
        Dim babyRoom As Integer = Globals.Trophies.GetFacilityIdByUse(baby)
        ' Each None below means the drag-over refused and DropOnSlot skipped the drop.
        Assert.Equal(DragDropEffects.None, DropOnSlot(2, 1, id))        ' a nursery takes no idle monster
        Assert.Equal(DragDropEffects.None, DropOnSlot(2, 2, id))        ' no facility
        Assert.Equal(DragDropEffects.None, DropOnSlot(1, 1, id))        ' a room taken
        Assert.Equal(DragDropEffects.None, DropOnSlot(2, 1, baby))      ' a fire newborn in a water nursery
        ' A free room does take the newborn.
        Assert.Equal(DragDropEffects.Move, DropOnSlot(1, 3, baby))      ' a free room
        ' Moving the newborn empties the room it was in before.
        Assert.Equal(0, Globals.Trophies.GetFacilityStat(babyRoom, SessionData.ActionType.Support))
        ' A newborn keeps its Stage5 status through the move.
        Assert.Equal(CharacterStats.Phase2.Stage5, Status(baby))
    End Sub

    ' ---- 取り消し ----
    <Fact>
    Public Sub AnAssignmentNotYetStartedCanBeCalledBack()
        Dim id As Integer = NewGameWithStock(1)
        Build(2, 1, 11)
        OnNext(Of TrainingDialog)(Sub(f)
                                      Toggle(CType(GameFixture.Member(f, "mlblTerm"), GraphicalButton())(0))
                                      PressOk(f)
                                  End Sub)
        ' The training is accepted but no week has passed yet, so it has not started.
        Assert.Equal(DragDropEffects.Move, DropOnSlot(2, 1, id))
        Dim shown As Integer = messages.Count
        ' The right-click asks first (+1 message). The fixture answers yes, which cancels the
        ' assignment.
        RightClickPanel(0)
        Assert.Equal(shown + 1, messages.Count)
        Assert.Equal(CharacterStats.Phase2.Stage0, Status(id))
        ' The call-back puts the monster back in room (1,1) and frees the facility.
        Assert.Equal(id, Occupant(1, 1))
        Assert.Equal(0, Occupant(2, 1))
    End Sub

    <Fact>
    Public Sub ACallBackIsAskedAndOnlyBeforeTheAssignmentStarts()
        game.NewGame(element:=1)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        OnNext(Of TournamentSchedule)(Sub(f)
                                          ' cButton(2) chooses a period longer than one week, so
                                          ' the job is still running after the single AdvanceWeek
                                          ' below.
                                          Toggle(CType(GameFixture.Member(f, "cButton"), GraphicalButton())(2))
                                          PickAndOk(f, 1)
                                      End Sub)
        Assert.Equal(DragDropEffects.Move, DropOnIcon("バイト", id))
        Assert.Equal(DragDropEffects.None, DropOnIcon("探索", id))      ' busy
        Dim shown As Integer = messages.Count
        ' Answer False makes the fixture reply いいえ to the confirmation. It is set back to True in
        ' Finally, because the fixture is shared.
        game.Answer = False
        Try
            RightClickPanel(0)                                        ' いいえ
        Finally
            game.Answer = True
        End Try
        Assert.Equal(shown + 1, messages.Count)
        ' A いいえ leaves the job assigned.
        Assert.Equal(CharacterStats.Phase2.Stage1, Status(id))
        AdvanceWeek()
        ' Once the job has started, a right-click asks nothing, so the message count does not
        ' change.
        RightClickPanel(0)                                            ' started: nothing is asked
        Assert.Equal(shown + 1, messages.Count)
        Assert.Equal(CharacterStats.Phase2.Stage1, Status(id))
        ' After one week, the Defense slot reads 2.
        Assert.Equal(2, Slot(id, CharacterStats.StatKind.Defense))
    End Sub

    Private Sub RightClickPanel(ByVal index As Integer)
        Dim panel As PictureBox = CType(GameFixture.Member(game.Tower, "panDisp_Monsters"), PictureBox())(index)
        ' Right-clicks the monster's panel in panDisp_Monsters at (5,5) through its MouseUp
        ' handler.
        GameFixture.Run(game.Tower, "Stopping_Monster_MouseUp", panel, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        ' Pending messages are processed so the watcher has ticked before the caller reads
        ' messages.Count.
        Application.DoEvents()
    End Sub
End Class
