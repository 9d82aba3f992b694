' Drives the game's shop, crafting, ability and record screens through their private event
' handlers, the way a player's clicks would, and checks the game data after each screen closes.
' Menu clicks a tower menu icon found by its tag. Before that click, Arm hooks the fixture's
' OnDialog so that the work for the expected screen is posted into that screen's own modal loop;
' nested Arm calls inside that work answer screens opened from it. Watch runs on the fixture's
' answering timer, recording each message box once in messages and typing queued names into boxes
' that have a text field. Exceptions from a screen's work are held in failure and rethrown by Menu
' once the icon click has returned.
Imports System.Reflection

''' <summary>
''' The tower menu's shops and records: each screen is opened from its menu icon and
''' worked through its own handlers while it is shown, as a player clicks it.
''' </summary>
<Collection("game")>
Public Class ShopTests
    Implements IDisposable
    Private ReadOnly game As GameFixture
    ''' <summary>
    ''' The first exception raised inside a screen's work. Menu resets it before a click and
    ''' rethrows it afterwards, so an assertion that fails inside a modal screen still fails the
    ''' test.
    ''' </summary>
    Private failure As Exception
    ''' <summary>
    ''' Every message box Watch has seen visible, compared by reference. Add returns False for a box
    ''' already held, so a box that stays open across several ticks is counted once. Callers compare
    ''' Count before and after a step.
    ''' </summary>
    Private ReadOnly messages As New HashSet(Of Form)
    ''' <summary>
    ''' Names for boxes that ask for one, consumed in order: one name per newly seen box that has a
    ''' cText member.
    ''' </summary>
    Private ReadOnly names As New Queue(Of String)

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
        ' Watch goes before the fixture's own answer, which closes the box.
        Dim timer As Timer = CType(GameFixture.Member(game, "answerer"), Timer)
        ' Reads the timer's private Tick delegate field directly, so Watch can be placed in front
        ' of the handler already attached rather than after it, which AddHandler would do.
        Dim tick As FieldInfo = GetType(Timer).GetField("Tick", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Combine puts Watch first in the invocation list, so on each tick it sees a box before
        ' the existing handler answers it.
        tick.SetValue(timer, [Delegate].Combine(New EventHandler(AddressOf Watch), CType(tick.GetValue(timer), [Delegate])))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' RemoveHandler takes Watch out of the same combined delegate, so a later test class's
        ' timer ticks no longer count into this instance's set.
        RemoveHandler CType(GameFixture.Member(game, "answerer"), Timer).Tick, AddressOf Watch
    End Sub

    ''' <summary>Counts the message boxes shown and types a name into any that asks for one.</summary>
    Private Sub Watch(ByVal sender As Object, ByVal e As EventArgs)
        ' ToList takes a snapshot of the open message boxes before any of them is changed.
        For Each f As MessageForm In Application.OpenForms.OfType(Of MessageForm)().ToList()
            ' AndAlso stops at the first false test. A box is therefore recorded even when no name
            ' is queued or it has no cText, and a name is typed only on the first tick the box is
            ' seen.
            If f.Visible AndAlso messages.Add(f) AndAlso names.Count > 0 AndAlso GameFixture.Member(f, "cText") IsNot Nothing Then
                CType(GameFixture.Member(f, "cText"), TextBox).Text = names.Dequeue()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks from the target's own type up through its base types until one declares a non-public
    ''' instance method with that name, then invokes the first such method with args. The method
    ''' must exist somewhere in that chain.
    ''' </summary>
    Private Shared Sub Handler(ByVal target As Object, ByVal name As String, ParamArray args() As Object)
        Dim t As Type = target.GetType()
        Do Until t.GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Any(Function(m) m.Name = name)
            t = t.BaseType
        Loop
        t.GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).First(Function(m) m.Name = name).Invoke(target, args)
    End Sub

    ''' <summary>A click on a button, label, check box or icon, as the pointer makes it.</summary>
    Private Shared Sub Click(ByVal control As Object)
        ' A graphical label acts on a left-button mouse-up over its picture. Any other control
        ' first gets a pointer move over its Display face and then a click, the same order as a
        ' real pointer.
        If TypeOf control Is GraphicalLabelControl Then
            Handler(control, "DisplayPicture_MouseUp", Nothing, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Else
            Dim face As Object = GameFixture.Member(control, "Display")
            Handler(control, "Display_MouseMove", face, New MouseEventArgs(MouseButtons.None, 0, 25, 12, 0))
            Handler(control, "Display_Click", face, EventArgs.Empty)
        End If
    End Sub

    Private Shared Sub Ok(ByVal dialog As Form)
        Click(GameFixture.Member(dialog, "cmdOK"))
    End Sub

    Private Shared Function OkEnabled(ByVal dialog As Form) As Boolean
        ' Interactive on the dialog's OK label tells whether the current choice would be accepted.
        ' The tests assert on it instead of pressing OK.
        Return CType(GameFixture.Member(dialog, "cmdOK"), GraphicalLabelControl).Interactive
    End Function

    ''' <summary>Checks the list row whose ID is id: the pointer moves onto it (scrolling if needed) and clicks.</summary>
    Private Shared Sub Pick(ByVal dialog As Object, ByVal id As Integer, Optional ByVal click As Boolean = True)
        ' First throws when no row has that ID, so a test fails here if the list does not offer
        ' the row.
        Dim grid As GridControl = CType(GameFixture.Member(dialog, "cList"), GridControl)
        Dim row As Integer = Enumerable.Range(0, grid.LastRowIndex + 1).First(Function(r) grid.GetCellText(r, "ID") = CStr(id))
        Dim shown As Integer = grid.VisibleRows - 1, top As Integer = 0
        Dim h As Integer = CInt(GameFixture.Member(GameFixture.Member(grid, "vGrid"), "RowHeight"))
        ' The pointer first enters over the header and then over the first data line, the way a
        ' pointer arrives from above.
        Handler(grid, "DispBox_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, 5, h \ 2, 0))
        Handler(grid, "DispBox_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, 5, h + h \ 2, 0))
        ' Rows beyond the visible lines are reached by wheeling down once per row, enough to reach
        ' the bottom. The top row then becomes LastRowIndex + 1 - shown. Example: 12 rows and
        ' VisibleRows 6 give shown 5; row 9 then has top 7 and y = 3h + h \ 2, the third data
        ' line.
        If row >= shown Then
            For i As Integer = 1 To grid.LastRowIndex
                Handler(grid, "DispBox_MouseWheel", Nothing, New MouseEventArgs(MouseButtons.None, 0, 5, h + h \ 2, -120))
            Next
            top = grid.LastRowIndex + 1 - shown
        End If
        Handler(grid, "DispBox_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, 5, (row - top + 1) * h + h \ 2, 0))
        ' With click False the row is only hovered, which is used to show its details.
        If click Then Handler(grid, "DispBox_Click", Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Works the next modal screen of type T (skipping the ones under it); it is closed after.</summary>
    Private Sub Arm(Of T As Form)(ByVal work As Action(Of T))
        ' OnDialog receives each screen the fixture sees. A screen of another type re-arms the
        ' same work and is left alone, so the hook waits for the first T.
        game.OnDialog = Sub(f As Form)
            If Not TypeOf f Is T Then
                Arm(work)
                Return
            End If
            ' Run outside the timer's tick, which does not tick again while busy.
            f.BeginInvoke(New MethodInvoker(Sub()
                Try
                    ' When this work presses OK on a nested screen, the nested modal loop runs
                    ' inside this call and the hooks armed here answer it.
                    work(CType(f, T))
                Catch ex As Exception
                    ' Only the first failure is kept, so an inner screen's error is not replaced
                    ' by one that follows from it in an outer screen.
                    If failure Is Nothing Then failure = ex
                Finally
                    ' A screen the work left open, for example after an assertion failed or when
                    ' OK stayed disabled, is cancelled. Its ShowDialog then returns and the icon
                    ' click does not hang.
                    If f.DialogResult = DialogResult.None Then f.DialogResult = DialogResult.Cancel
                End Try
            End Sub))
        End Sub
    End Sub

    ''' <summary>Clicks the tower's menu icon; work (if any) runs on the screen it opens. Returns the message boxes shown.</summary>
    Private Function Menu(Of T As Form)(ByVal name As String, Optional ByVal work As Action(Of T) = Nothing) As Integer
        ' Counts only the message boxes that this menu step shows.
        Dim before As Integer = messages.Count
        failure = Nothing
        If work IsNot Nothing Then Arm(work)
        Dim icons() As GraphicalButton = CType(GameFixture.Member(game.Screen("m_cMain"), "cOrgManagement1"), GraphicalButton())
        ' The click returns only after the screens it opened have closed, because they run modally
        ' inside it. First throws if no icon has that tag.
        Click(icons.First(Function(b) CStr(b.Tag) = name))
        ' Clearing the hook stops work that was never used, such as the Assert.Fail bodies, from
        ' running on a later screen.
        game.OnDialog = Nothing
        ' Processes pending window messages so that posted work and timer ticks have run before
        ' failure and the count are read.
        Application.DoEvents()
        ' ExceptionDispatchInfo rethrows with the original stack trace, so the failing assertion
        ' inside the screen is the one reported.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Return messages.Count - before
    End Function

    ''' <summary>Exchanges the ticket-shop rows given, in turn.</summary>
    Private Sub Exchange(ParamArray ids() As Integer)
        ' All ids are exchanged in one visit. After OK the shop stays open for the next row, and
        ' Arm cancels it after the last one.
        Menu(Of TicketShopDialog)("チケット交換", Sub(f)
            For Each id As Integer In ids
                Pick(f, id)
                Assert.True(OkEnabled(f))
                Ok(f)
            Next
        End Sub)
    End Sub

    ''' <summary>Buys equipment id with its element's 素材.</summary>
    Private Sub Buy(ByVal id As Integer)
        ' cCheck1 is the element check box; the tests below use cCheck2 for neutral 素材.
        Menu(Of PurchaseDialog)("装備購入", Sub(f)
            Pick(f, id)
            Click(GameFixture.Member(f, "cCheck1"))
            Ok(f)
        End Sub)
    End Sub

    <Fact>
    Public Sub BuysEquipmentWithTheElementsOrNeutral素材()
        ' Per this test, two yellow exchanges give 40 fire 素材 and the helm needs 30 of them, so
        ' the first purchase leaves 40 - 30 = 10 and a second is refused.
        game.NewGame(element:=1, bonus:=2)
        Exchange(5, 5)                                       ' 2 yellow tickets -> 40 fire 素材
        Dim fire As Integer = Globals.Monsters.GetGaugeValue(GameDataStore.Element.Fire)
        Assert.Equal(40, fire)
        Menu(Of PurchaseDialog)("装備購入", Sub(f)
            Pick(f, 1)                    ' 炎の兜, price 150
            Click(GameFixture.Member(f, "cCheck2"))    ' neutral: 60 needed, none held
            Assert.False(OkEnabled(f))
            Click(GameFixture.Member(f, "cCheck1"))    ' fire: 30 needed
            Assert.True(OkEnabled(f))
            Ok(f)
            ' A successful purchase leaves the dialog open for another one.
            Assert.True(f.Visible)
            Pick(f, 1)
            Click(GameFixture.Member(f, "cCheck1"))    ' 10 left
            Assert.False(OkEnabled(f))
        End Sub)
        Assert.Equal(10, Globals.Monsters.GetGaugeValue(GameDataStore.Element.Fire))
        ' Only the first purchase went through.
        Assert.Equal(1, Globals.Monsters.GetEquipmentCount())
        Assert.Equal("炎の兜", CType(Globals.Monsters.GetDeployedEquipmentRows()(0), SortableRow).GetText(1))
    End Sub

    <Fact>
    Public Sub SellsEquipmentForItsPriceAndClosesWhenNoneIsLeft()
        ' The first call, with no work, shows only that nothing can be sold.
        game.NewGame(element:=1, bonus:=2)
        Assert.Equal(1, Menu(Of SellPanel)("装備売却"))         ' nothing to sell: its (blank) message
        Exchange(5, 5)
        Buy(1)
        ' Column 12 of the deployed row is read as the item's ID, which Pick then looks up in the
        ' sell list's ID column.
        Dim item As Integer = CInt(CType(Globals.Monsters.GetDeployedEquipmentRows()(0), SortableRow).GetText(12))
        Dim money As Integer = Globals.Trophies.Money
        Menu(Of SellPanel)("装備売却", Sub(f)
            ' OK stays off until a row is picked.
            Assert.False(OkEnabled(f))
            Pick(f, item)
            Ok(f)
        End Sub)
        Assert.Equal(money + 150, Globals.Trophies.Money)     ' price 150 at 100%
        ' The only item was sold, which matches the test's name that the panel closes when none is
        ' left.
        Assert.Equal(0, Globals.Monsters.GetEquipmentCount())
    End Sub

    <Fact>
    Public Sub ExchangesTicketsToOpenAnArea()
        ' A bonus-2 start has exactly 2 yellow tickets: the area opening costs 2 and leaves 0.
        game.NewGame(element:=1, bonus:=2)
        ' The area is not yet offered for research.
        Assert.DoesNotContain(Globals.Monsters.GetAvailableResearchList().Cast(Of SortableRow)(), Function(r) r.GetText(0) = "さざなみの湖")
        Menu(Of TicketShopDialog)("チケット交換", Sub(f)
            Pick(f, 1)              ' a blue ticket costs 3 yellow
            Assert.False(OkEnabled(f))
            Pick(f, 102)            ' さざなみの湖の開放: 2 yellow
            Assert.True(OkEnabled(f))
            Ok(f)
            Pick(f, 5)
            Assert.False(OkEnabled(f))
        End Sub)
        Assert.Equal(0, Globals.Trophies.GetTicketCount(GameSession.TicketColor.Yellow))
        Assert.Contains(Globals.Monsters.GetAvailableResearchList().Cast(Of SortableRow)(), Function(r) r.GetText(0) = "さざなみの湖")
        ' Row 102 is no longer offered once the area has been opened.
        Assert.DoesNotContain(Globals.Trophies.GetTicketRows().Cast(Of SortableRow)(), Function(r) r.GetText(3) = "102")
    End Sub

    <Fact>
    Public Sub EnhancesEquipmentWithMaterialsByAlchemy()
        game.NewGame(element:=1, bonus:=3)                     ' 5 古びた木片 (neutral), 5 火の粉石 (fire)
        Assert.Equal(1, Menu(Of AlchemyDialog)("錬金"))         ' no equipment: its (blank) message
        Globals.Monsters.AddGauge(GameDataStore.Element.Fire, 30)   ' as found on the weeks' walks
        Buy(1)
        ' Column 12 of the equipped row is the item ID used both by Pick and by Stats.
        Dim item As Integer = CInt(CType(Globals.Monsters.GetEquippedRows()(0), SortableRow).GetText(12))
        ' A snapshot of all seven stats and flags, compared after the alchemy.
        Dim before As String = Stats(item)
        Dim shown As Integer = messages.Count
        Menu(Of AlchemyDialog)("錬金", Sub(f)
            Pick(f, item)
            ' The only click after this in the outer work is Ok(f), so the panel handled here is
            ' one that OK opens.
            Arm(Of ItemUsePanel)(Sub(p)
                Dim counts() As GraphicalButton = CType(GameFixture.Member(p, "btGroupCk1"), GraphicalButton())
                ' Each pick toggles the row's check: picked, unpicked, picked again.
                Pick(p, 101)
                Pick(p, 101)
                Assert.False(counts(0).Enabled)    ' unchecked: no count to give
                Pick(p, 101)
                Assert.True(counts(4).Enabled)
                Assert.False(counts(5).Enabled)    ' only 5 held
                ' After this, 2 of material 101 remain, as asserted below: 5 held minus the 3
                ' chosen with counts(2).
                Click(counts(2))
                Ok(p)
            End Sub)
            Ok(f)
        End Sub)
        Assert.Equal(2, Globals.Monsters.GetCompanionValue(101, ItemState.StatKind.Count))
        Assert.Equal("2", CType(Globals.Monsters.GetEquippedRows()(0), SortableRow).GetText(10))   ' alchemies left
        ' At least one stat or flag changed.
        Assert.NotEqual(before, Stats(item))
        Assert.Equal(shown + 1, messages.Count)                ' the result: old => new values
    End Sub

    Private Shared Function Stats(ByVal item As Integer) As String
        ' Joins stat i and flag i for i = 1 to 7 into one comma-separated string, so any single
        ' change makes the two snapshots differ.
        Return String.Join(",", Enumerable.Range(1, 7).Select(Function(i) Globals.Monsters.GetEquipmentStat(item, CType(i, SaveData.ItemStat)) & Globals.Monsters.GetEquipmentFlag(item, CType(i, SaveData.ItemFlag))))
    End Function

    <Fact>
    Public Sub CreatesAndNamesAMonsterFromACoreAndMaterials()
        game.NewGame(element:=1, bonus:=3)                     ' 5 古びた木片 (neutral), 5 火の粉石 (fire)
        Assert.Equal(1, Menu(Of AppraisalForm)("モンスター作成"))  ' the only core is in use: its (blank) message
        Globals.Trophies.SetTicket(GameSession.TicketColor.Blue, 2)   ' as a D-rank tournament pays
        Exchange(12)                                           ' 火のコア
        ' Column 5 of the first facility-effect row is taken as the new core's ID in the appraisal
        ' list.
        Dim core As Integer = CInt(CType(Globals.Monsters.GetFacilityEffectRows()(0), SortableRow).GetText(5))
        names.Enqueue("ヒノコ")                                 ' the first monster's name: refused
        ' Watch gives the first box with a text field the refused name and the next box this one.
        names.Enqueue("ホムラ")
        Menu(Of AppraisalForm)("モンスター作成", Sub(f)
            Pick(f, core)
            ' Pressing OK on the appraisal form opens the crafting form.
            Arm(Of CraftingForm)(Sub(c)
                For slot As Integer = 0 To 1
                    ' Re-armed before each slot click, because each Slot_MouseClick opens its own
                    ' material selection and a hook is used once.
                    Arm(Of MaterialSelectForm)(Sub(m)
                        Pick(m, 101)
                        Ok(m)
                    End Sub)
                    ' Slots are clicked through the form's own handler with the slot's picture box
                    ' as sender.
                    Handler(c, "Slot_MouseClick", CType(GameFixture.Member(c, "slotBoxes"), PictureBox())(slot), New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                Next
                ' Both slots were filled with material 101.
                Assert.Equal({101, 101}, CType(GameFixture.Member(c, "slotMaterials"), Integer()).Take(2))
                Ok(c)
            End Sub)
            Ok(f)
        End Sub)
        ' The starting monster plus the new one.
        Assert.Equal(2, Globals.Items.GetPlayerCount())
        ' Key 1 is the second monster, the one just made.
        Dim born As Integer = Globals.Items.GetPlayerIdByKey(1)
        Assert.Equal("ホムラ", Globals.Items.GetPlayerName(born))
        Assert.Equal("サラマンダー", Globals.Items.GetCreatureName(Globals.Items.GetPlayerCategoryValue(born, CharacterStats2.StatusField.Rarity)))
        ' The two materials used leave 5 - 2 = 3.
        Assert.Equal(3, Globals.Monsters.GetCompanionValue(101, ItemState.StatKind.Count))
    End Sub

    <Fact>
    Public Sub TakesAnAbilityWithThePointsEarned()
        game.NewGame()
        Menu(Of AbilityListForm)("アビリティ", Sub(f)
            ' The first visit only shows that the ability cannot yet be taken.
            Pick(f, 1)                  ' 敵技看破・壱 needs 2 pt; none held
            Assert.False(OkEnabled(f))
        End Sub)
        Globals.Trophies.AddFame(3)                            ' as a tournament win pays
        ' Its follow-up, ID 2, is not offered before the first is taken.
        Assert.DoesNotContain(Globals.Trophies.GetAvailablePerkRows().Cast(Of SortableRow)(), Function(r) r.GetText(4) = "2")
        Menu(Of AbilityListForm)("アビリティ", Sub(f)
            Pick(f, 1)
            Ok(f)
        End Sub)
        Assert.True(Globals.Trophies.IsPerkActive(1))
        ' Exactly one ability is taken.
        Assert.Equal(1, Globals.Trophies.GetAbility())
        Assert.Contains(Globals.Trophies.GetAvailablePerkRows().Cast(Of SortableRow)(), Function(r) r.GetText(4) = "2")  ' 敵技看破・弐 follows
    End Sub

    <Fact>
    Public Sub BrowsesTheTenInformationTabsAndAHallOfFameMonstersBattles()
        game.NewGame(element:=1, bonus:=3)
        Dim first As Integer = Globals.Items.GetPlayerIdByKey(0)      ' enters the hall of fame as ProcessHarvest records it
        For Each id As Integer In {1, 2}
            ' Two hall-of-fame entries, IDs 1 and 2, copying three of the first monster's category
            ' values.
            Globals.Trophies.AddMonster(New ConfigRecord With {.Id = id, .Label = "ヒノコ", .Value11 = 6,
                .Value12 = Globals.Items.GetPlayerCategoryValue(first, CharacterStats2.StatusField.Rarity),
                .Value15 = Globals.Items.GetPlayerCategoryValue(first, CharacterStats2.StatusField.Karma),
                .Value18 = Globals.Items.GetPlayerCategoryValue(first, CharacterStats2.StatusField.Focus)})
        Next
        Globals.Trophies.AddTraining(1, 1, 10, 0)                     ' only the first has fought
        Dim lists As New List(Of String)
        Dim battles, shown As Integer
        Menu(Of TrophyScreen)("情報", Sub(f)
            Dim grid As GridControl = CType(GameFixture.Member(f, "cList"), GridControl)
            ' Each tab is clicked in turn. The list's row count is recorded, or "-" when the tab
            ' hides the list.
            For Each tab As GraphicalButton In CType(GameFixture.Member(f, "cSButton"), GraphicalButton())
                Click(tab)
                lists.Add(If(grid.Visible, CStr(grid.LastRowIndex + 1), "-"))
                ' Hovers, without clicking, the first row so its details are shown.
                If grid.Visible Then Pick(f, CInt(grid.GetCellText(0, "ID")), False)   ' its details
            Next
            ' Picking entry 1, the one with a battle, opens its history, and the row count is read
            ' there.
            Arm(Of BattleHistoryDialog)(Sub(b) battles = CType(GameFixture.Member(b, "cList"), GridControl).LastRowIndex + 1)
            Pick(f, 1)
            ' Counts only the boxes from picking entry 2.
            shown = messages.Count
            Pick(f, 2)                                                ' no battles: its (blank) message
            shown = messages.Count - shown
        End Sub)
        ' One expected count per tab. A count of 0 is expected as "-", so each tab with nothing to
        ' show must hide its list rather than show an empty one. The last tab holds the two added
        ' entries.
        Dim expected() As Integer = {Globals.Trophies.GetTrophyRows().Count, Globals.Monsters.GetFacilityDetailRows().Count, Globals.Monsters.GetRecruitedRows().Count,
            Globals.Items.BuildActiveReport().Count, Globals.Items.BuildSummaryRows().Count, 0, 0, Globals.Monsters.GetAvailableResearchList().Count,
            Globals.Trophies.GetTournamentList().Count, 2}
        Assert.Equal(expected.Select(Function(n) If(n > 0, CStr(n), "-")), lists)
        Assert.Equal(1, battles)
        Assert.Equal(1, shown)
    End Sub

    <Fact>
    Public Sub PurchasePaysTwiceTheNeutral素材AndStopsAtAFullShelf()
        game.NewGame(element:=1, bonus:=4)                     ' 25 of each 素材
        ' 25 + 35 = 60 neutral, exactly the neutral price, so the purchase below leaves 0.
        Globals.Monsters.AddGauge(GameDataStore.Element.None, 35)
        Menu(Of PurchaseDialog)("装備購入", Sub(f)
            Pick(f, 1)
            Click(GameFixture.Member(f, "cCheck1"))    ' 30 fire needed, 25 held
            Assert.False(OkEnabled(f))
            Click(GameFixture.Member(f, "cCheck2"))    ' 60 neutral: the other box is released
            ' Checking the neutral box released the fire box.
            Assert.False(CType(GameFixture.Member(f, "cCheck1"), GraphicalButton).ShowPressedImage)
            Ok(f)
        End Sub)
        Assert.Equal(0, Globals.Monsters.GetGaugeValue(GameDataStore.Element.None))
        ' The fire 素材 was not touched.
        Assert.Equal(25, Globals.Monsters.GetGaugeValue(GameDataStore.Element.Fire))
        ' Nine more helms make ten.
        For i As Integer = 2 To 10
            Globals.Monsters.AddEquipment(1)
        Next
        ' The purchase screen never opens, so its work never runs and only one box is shown. If it
        ' did open, Assert.Fail would be rethrown by Menu.
        Assert.Equal(1, Menu(Of PurchaseDialog)("装備購入", Sub(f) Assert.Fail("opened on a full shelf")))
    End Sub

    <Fact>
    Public Sub TicketsBuyTicketsRecipesAndSkillBooks()
        game.NewGame(element:=1, bonus:=2)
        Globals.Trophies.SetTicket(GameSession.TicketColor.Yellow, 5)      ' 7 yellow
        Dim recipes As Integer = Globals.Items.CountActive(), skills As Integer = Globals.Items.CountUnlockedSkills()
        Dim shown As Integer = messages.Count
        ' The costs 3 + 2 + 1 + 1 add up to the 7 yellow tickets held, so 0 remain.
        Exchange(1, 9, 16, 16)                                 ' blue ticket (3), 初級 recipe (2), 基本技 book (1) twice
        Assert.Equal(1, Globals.Trophies.GetTicketCount(GameSession.TicketColor.Blue))
        Assert.Equal(0, Globals.Trophies.GetTicketCount(GameSession.TicketColor.Yellow))
        Assert.Equal(recipes + 1, Globals.Items.CountActive())
        ' The assertion accepts either one or two new skills from the two books.
        Assert.InRange(Globals.Items.CountUnlockedSkills(), skills + 1, skills + 2)
        Assert.Equal(shown + 3, messages.Count)                ' the recipe and each book are announced
    End Sub

    <Fact>
    Public Sub CraftingAlchemyAndAbilitiesRefuseWhatTheyCannotDo()
        game.NewGame(element:=1, bonus:=2)                     ' no materials
        Globals.Monsters.AddEquipment(1)
        Menu(Of AlchemyDialog)("錬金", Sub(f)
            ' The equipped item's ID, as in the alchemy test.
            Pick(f, CInt(CType(Globals.Monsters.GetEquippedRows()(0), SortableRow).GetText(12)))
            Assert.False(OkEnabled(f))     ' 錬金に使うマテリアルがありません
        End Sub)
        Globals.Monsters.AddFacility(1)                                ' a second fire core
        Dim guided() As Integer = Nothing, shown As Integer = messages.Count
        Menu(Of AppraisalForm)("モンスター作成", Sub(f)
            ' Row 2 is the core just added.
            Pick(f, 2)
            Arm(Of CraftingForm)(Sub(c)
                ' The slot click comes before MonsterSelectForm is armed, and it shows the message
                ' counted below.
                Handler(c, "Slot_MouseClick", CType(GameFixture.Member(c, "slotBoxes"), PictureBox())(0), New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                Arm(Of MonsterSelectForm)(Sub(m)
                    Pick(m, 1)     ' the recipe of 鬼火, known from the first monster
                    Ok(m)
                End Sub)
                ' The guide button opens the monster selection armed just above. The chosen recipe
                ' fills slotRecipes.
                Click(GameFixture.Member(c, "cGuide"))
                guided = CType(GameFixture.Member(c, "slotRecipes"), Integer()).Take(2).ToArray()
            End Sub)
            Ok(f)
        End Sub)
        Assert.Equal(shown + 1, messages.Count)                ' 使用できるマテリアルがありません
        Assert.Equal({1, 5}, guided)                           ' a fire material, then any
        ' Each round adds a core and makes a monster from the first facility-effect row's ID. With
        ' the starting monster this makes four.
        For Each name As String In {"二", "三", "四"}
            Globals.Monsters.AddFacility(1)
            Globals.Items.CreateCompanion(CInt(CType(Globals.Monsters.GetFacilityEffectRows()(0), SortableRow).GetText(5)), 1, name)
        Next
        ' A core is added so that only the monster count is left to refuse the screen.
        Globals.Monsters.AddFacility(1)
        Assert.Equal(1, Menu(Of AppraisalForm)("モンスター作成", Sub(f) Assert.Fail("opened with four monsters")))
        ' Activates whatever perk is offered first until none is left.
        Do While Globals.Trophies.GetAvailablePerkRows().Count > 0
            Globals.Trophies.ActivatePerk(CInt(CType(Globals.Trophies.GetAvailablePerkRows()(0), SortableRow).GetText(4)))
        Loop
        Assert.Equal(1, Menu(Of AbilityListForm)("アビリティ", Sub(f) Assert.Fail("opened with no ability left")))
        Assert.Equal(1, Menu(Of Form)("コア分析"))              ' kept out of the trial: only their (blank) message
        Assert.Equal(1, Menu(Of Form)("古文書解読"))
    End Sub
End Class
