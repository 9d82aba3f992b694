' Builds and runs the main tower screen: a scrolling view of a tall off-screen tower bitmap with a
' minimap, four monster slot panels, a summary area, fourteen menu buttons, three job drop
' targets, a log and a turn button. InitializeNewPanorama paints PictureInfoTower whole, and
' dispStopping repaints single cells; AdjustViewScreen_Bottom then copies the window at SelectF
' into the view and the minimap. Monsters are dragged from slot panels as a "魔術師の塔:" plus id
' string. DragOver handlers pick the allowed effect, and DragDrop handlers open dialogs and
' reassign facilities. Menu buttons reach ExecManageJob, and cTurn_Pressed plays out a week, then
' raises TurnEnded or GameOver.
Partial Public Class TowerScreen
    ''' <summary>
    ''' Raised by ExecManageJob with "save" or "load" right after it disables Disp. Disp stays
    ''' disabled until ShowMainScreen or a completed turn enables it again.
    ''' </summary>
    Public Event PersistRequested As PersistRequestHandler
    Public Event ScreenChanged As NotifyHandler
    ''' <summary>
    ''' TurnEnded is raised at each exit of a full turn in cTurn_Pressed, and before GameOver on the
    ''' two losing paths.
    ''' </summary>
    Public Event TurnEnded As TurnEndedHandler
    ''' <summary>
    ''' Raised near the end of a normal turn when Globals.Effects("autosave") converts to True, just
    ''' before the log line reporting the save.
    ''' </summary>
    Public Event AutoSaveRequested As AutoSaveHandler
    Public Event GameOver As GameOverHandler
    ''' <summary>
    ''' Raised with 1 from cTurn_Pressed, which then waits in a DoEvents loop until ResumeFromTrophy
    ''' clears flagWaitTrohyState.
    ''' </summary>
    Public Event ModalRequested As ModalRequestHandler

#Region "Dialog_parts"
    ''' <summary>
    ''' Root surface of the screen, 1056x594, added to the owner form. Every other control here is
    ''' its child, and its Image is the shared backdrop handed to the buttons and report controls
    ''' through SetImages and SetImage.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' 400x480 window into PictureInfoTower. Its Image is overwritten from the big bitmap at offset
    ''' SelectF and then decorated with the red hover box.
    ''' </summary>
    Private WithEvents Tower As PictureBox
    ''' <summary>
    ''' 100x594 minimap: the whole tower bitmap scaled down, with a red frame marking the part the
    ''' view shows.
    ''' </summary>
    Private WithEvents Panorama As PictureBox
    ''' <summary>
    ''' cLog (paged) and cReport (scrolling) share one rectangle. cReport is visible only while a
    ''' turn runs, and cLog shows the collected turn text afterwards.
    ''' </summary>
    Private WithEvents cLog As GraphicalReportControl
    Private WithEvents cReport As GraphicalReportControl
    ''' <summary>
    ''' 310x260 detail panel for a hovered slot. Its labels are built once in the constructor and
    ''' refilled by id_Disp_Monster_Enter.
    ''' </summary>
    Private WithEvents infoMonster As PictureBox
    ''' <summary>
    ''' 150x150 floor or cell detail panel, drawn by DrawInfoTower and placed just left of the tower
    ''' view.
    ''' </summary>
    Private WithEvents infoTower As PictureBox
    Private WithEvents cTurn As GraphicalButton
    ''' <summary>
    ''' Polls while the mouse is inside infoMonster, so the panel can close once the pointer leaves
    ''' it.
    ''' </summary>
    Private WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' TrophyTimer hides the trophy popup. MoveTimer drives edge scrolling while something is
    ''' dragged over the tower.
    ''' </summary>
    Private WithEvents TrophyTimer As System.Windows.Forms.Timer
    Private WithEvents MoveTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Full tower image, 400x2376. Floor f occupies rows 2376-90f to 2376-90(f-1), so floor 1 is
    ''' the bottom band. Cell c (1 to 5) is the 70x70 square at x 25+70(c-1) and y floor top plus
    ''' 10.
    ''' </summary>
    Dim PictureInfoTower As Drawing.Bitmap
    ''' <summary>
    ''' Per-slot background for the four monster panels: the backdrop under each panel with the
    ''' panel frame drawn over it. Construction_disp copies it in to wipe a panel before redrawing.
    ''' </summary>
    Dim Disp_SelectComments(3) As Drawing.Bitmap
    ''' <summary>
    ''' Scroll offset: the y in PictureInfoTower that appears at the top of Tower.
    ''' AdjustViewScreen_Bottom keeps it within 0 to 2376-480=1896, and every hit test adds it to
    ''' the mouse y.
    ''' </summary>
    Dim SelectF As Integer
    Dim panDisp_Monsters(3) As PictureBox  'リスト表示用のbox
    Dim panConstruction(2) As PictureBox
    Dim cOrgManagement1(13) As GraphicalButton
    ''' <summary>
    ''' Press point of a possible drag on a slot panel. Point.Empty means no drag is pending, and
    ''' Stopping_Monster_MouseMove starts DoDragDrop only when it is set.
    ''' </summary>
    Dim InitialMousePoint As Drawing.Point = Point.Empty
    Dim InfoTowerImage_base As Bitmap
    ''' <summary>
    ''' Slot index (0 to 3) of the panel last hovered or pressed. GiveFeedback and the detail label
    ''' handlers read it to find the monster they act on.
    ''' </summary>
    Dim MoveData_MonsterSelect As Integer
    ''' <summary>
    ''' Floor and cell under the mouse from the last MouseMove or wheel event, 0 when there is none.
    ''' Id_Tower_MouseClick acts on them, and MouseMove skips redrawing while they stay the same.
    ''' </summary>
    Dim px_selectTower0 As Integer
    Dim py_selectTower As Integer
    ''' <summary>
    ''' Floor and cell last accepted as a candidate by Id_Tower_DragOver. Id_Tower_DragDrop reads
    ''' them instead of hit-testing the drop point again.
    ''' </summary>
    Dim px_dropTower As Integer
    Dim py_dropTower As Integer
    ''' <summary>
    ''' Shows the hover text of a menu button. ShowInfomationText and ClearInfomationText are its
    ''' only writers.
    ''' </summary>
    Dim TextInfomationWin As Label

    Dim cLine_TowerOwnNamePlateName(5) As System.Windows.Forms.Label
    Dim cLine_TowerOwnNamePlateValue(5) As System.Windows.Forms.Label
    Dim cLine_TowerAbilityOrder(5) As System.Windows.Forms.Label
    Dim cLine_TowerAbilityName(5) As System.Windows.Forms.Label
    Dim cLine_TowerParameterName(7) As System.Windows.Forms.Label
    Dim cLine_TowerParameterValue(7) As System.Windows.Forms.Label
    Dim cLine_TowerOwnDataType(7) As System.Windows.Forms.Label
    Dim cLine_TowerOwnDataValue(7) As System.Windows.Forms.Label

    ''' <summary>
    ''' Collects every line passed to HelpMessage_AutoSave during a turn, and becomes cLog's text
    ''' when the turn ends normally.
    ''' </summary>
    Dim WorkingMsg As String
    ''' <summary>
    ''' 150x50 trophy popup, drawn by TextDitailShow and hidden by TrophyTimer_Tick.
    ''' </summary>
    Dim ShadowBox As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' Time at which the current popup appeared. TrophyTimer_Tick measures the display time from
    ''' it.
    ''' </summary>
    Dim BaseTime_Trophy As Date = Nothing
    ''' <summary>
    ''' Queue of pending popup lines. TextDitailShow fills and drains it, and RefreshAll empties it.
    ''' </summary>
    Dim MsgRingBuff_Trophy As New Queue
    ''' <summary>
    ''' True while cTurn_Pressed waits for the modal requested through ModalRequested.
    ''' ResumeFromTrophy sets it back to False.
    ''' </summary>
    Dim flagWaitTrohyState As Boolean = False
    ''' <summary>
    ''' Ticks counted by MoveTimer_Tick, and the scroll direction chosen by Id_Tower_DragOver: 1
    ''' scrolls up toward higher floors, 2 down toward floor 1.
    ''' </summary>
    Dim MoveCounter As Integer
    Dim MoveDirection As Integer

    ''' <summary>
    ''' Top-left of the 2x2 block of 200x50 monster panels. Slot n sits at (551+200(n Mod 2),
    ''' 490+50(n\2)), so slot 3 is at (751, 540).
    ''' </summary>
    Private Const MonsterPanel_Left As Integer = 551
    Private Const MonsterPanel_Top As Integer = 490
    ''' <summary>
    ''' Key of the backdrop image. Summary redraws copy their region back from it before writing new
    ''' text.
    ''' </summary>
    Private Const MainImageName As String = "メイン画面"
#End Region

    ''' <summary>
    ''' Win32 DestroyIcon. Stopping_Monster_GiveFeedback calls it on the icon handle once the drag
    ''' cursor has been built from it.
    ''' </summary>
    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal p0 As IntPtr) As Boolean

    ''' <summary>
    ''' Repaints one cell of PictureInfoTower for facility Index: its floor comes from the Physical
    ''' stat and its cell from the Mental stat. The cell is first restored from the background
    ''' image. Upper floors then get the material picture, or the base picture when the material id
    ''' is 0; floor 1 gets a slice of the ground-floor picture. Last comes the small icon of any
    ''' stationed monster. Only the off-screen bitmap changes, so callers follow with
    ''' AdjustViewScreen_Bottom or InitializeNewDisp and a refresh.
    ''' </summary>
    Sub dispStopping(ByVal Index As Integer)
        Dim ID As Integer
        Dim MID As Integer
        Dim Text As String = ""
        Dim py As Integer
        Dim FloarIndex As Integer = Globals.Trophies.GetFacilityStat(Index, SessionData.ActionType.Physical)
        Dim SpaceNumb As Integer = Globals.Trophies.GetFacilityStat(Index, SessionData.ActionType.Mental)

        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(PictureInfoTower)
            ' py is the top of the 70x70 cell. For floor 3 it is 2376-270+10=2116.
            py = PictureInfoTower.Height - FloarIndex * 90 + 10
            ' Draws the same rectangle of the background image in place, which erases the old
            ' picture and icon before the redraw.
            g.DrawImage(Globals.Images.GetImage("塔背景"), 25 + (SpaceNumb - 1) * 70, py, New Rectangle(25 + (SpaceNumb - 1) * 70, py, 70, 70), GraphicsUnit.Pixel)
            '基礎
            MID = Globals.Trophies.GetFacilityStat(Index, SessionData.ActionType.Combat)
            ' Floors above 1 show a material or base picture. Floor 1 instead takes the slice of
            ' the ground-floor image at the cell's own x and at y 10.
            If Globals.Trophies.GetFacilityStat(Index, SessionData.ActionType.Physical) > 1 Then
                If MID > 0 Then
                    Text = Globals.Trophies.GetMaterialName(MID)
                Else
                    Text = "塔基礎"
                End If
                ' A thumbnail is preferred whenever one exists under the same key; the panorama
                ' follows the same rule.
                If Globals.Thumbnails.ContainsKey(Text) Then
                    g.DrawImage(Globals.Thumbnails.GetImage(Text), 25 + (SpaceNumb - 1) * 70, py, New Rectangle(0, 0, 70, 70), GraphicsUnit.Pixel)
                Else
                    g.DrawImage(Globals.Images.GetImage(Text), 25 + (SpaceNumb - 1) * 70, py, New Rectangle(0, 0, 70, 70), GraphicsUnit.Pixel)
                End If
            ElseIf Globals.Thumbnails.ContainsKey("地上階") Then
                '地上階
                g.DrawImage(Globals.Thumbnails.GetImage("地上階"), 25 + (SpaceNumb - 1) * 70, py, New Rectangle(25 + (SpaceNumb - 1) * 70, 10, 70, 70), GraphicsUnit.Pixel)
            Else
                g.DrawImage(Globals.Images.GetImage("地上階"), 25 + (SpaceNumb - 1) * 70, py, New Rectangle(25 + (SpaceNumb - 1) * 70, 10, 70, 70), GraphicsUnit.Pixel)
            End If
            '駐屯(縮小)
            ID = Globals.Trophies.GetFacilityStat(Globals.Trophies.FindFacilityId(FloarIndex, SpaceNumb), SessionData.ActionType.Support)
            ' The occupant is found through FindFacilityId from floor and cell. Its Support stat
            ' holds the occupant's monster id, and 0 means the cell is empty.
            If ID > 0 Then
                ' The 48x48 icon keyed by "縮小" plus the creature name is inset 11 px from the left
                ' and 17 px from the top of the 70x70 cell.
                g.DrawImage(Globals.Images.GetImage("縮小" & Globals.Items.GetCreatureName(Globals.Items.GetPlayerCategoryValue(ID, CharacterStats2.StatusField.Rarity))), 25 + (SpaceNumb - 1) * 70 + 11, py + 17, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Paints the whole tower bitmap. The background covers the full 400x2376 first, then floors 1
    ''' to GetFloorCount are drawn upward from the bottom. Floor 1 gets the ground-floor picture and
    ''' any occupant icons. Every higher floor gets the frame image, a material or base picture per
    ''' cell, and occupant icons. Rows above the last floor keep the bare background. Only
    ''' PictureInfoTower changes, so callers follow with AdjustViewScreen_Bottom(0, True).
    ''' </summary>
    Sub InitializeNewPanorama()
        Dim ID As Integer
        Dim MID As Integer
        Dim Text As String = ""
        Dim FloarTop As Integer

        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(PictureInfoTower)
            g.DrawImage(Globals.Images.GetImage("塔背景"), 0, 0, New Rectangle(0, 0, 400, 2376), GraphicsUnit.Pixel)
            For f As Integer = 1 To Globals.Trophies.GetFloorCount()
                ' FloarTop is the floor's top edge: 2286 for floor 1 and 2196 for floor 2.
                FloarTop = PictureInfoTower.Height - f * 90
                If f = 1 Then
                    '地上階
                    If Globals.Thumbnails.ContainsKey("地上階") Then
                        g.DrawImage(Globals.Thumbnails.GetImage("地上階"), 25, FloarTop + 10, New Rectangle(0, 0, 350, 70), GraphicsUnit.Pixel)
                    Else
                        ' Without a thumbnail, the full 400x90 ground image covers the whole band.
                        ' With one, a 350x70 thumbnail fills just the five cells.
                        g.DrawImage(Globals.Images.GetImage("地上階"), 0, FloarTop, New Rectangle(0, 0, 400, 90), GraphicsUnit.Pixel)
                    End If
                    ' There are five cells per floor, numbered 1 to 5, each 70 px wide from x 25,
                    ' so the last ends at 375.
                    For c As Integer = 1 To 5
                        ID = Globals.Trophies.GetFacilityStat(Globals.Trophies.FindFacilityId(f, c), SessionData.ActionType.Support)
                        If ID > 0 Then
                            '駐屯(縮小)
                            g.DrawImage(Globals.Images.GetImage("縮小" & Globals.Items.GetCreatureName(Globals.Items.GetPlayerCategoryValue(ID, CharacterStats2.StatusField.Rarity))), 25 + (c - 1) * 70 + 11, FloarTop + 10 + 17, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                        End If
                    Next
                Else
                    '背骨
                    g.DrawImage(Globals.Images.GetImage("塔枠"), 0, FloarTop, New Rectangle(0, 0, 400, 90), GraphicsUnit.Pixel)
                    'material
                    For c As Integer = 1 To 5
                        MID = Globals.Trophies.GetFacilityStat(Globals.Trophies.FindFacilityId(f, c), SessionData.ActionType.Combat)
                        ' Material id 0 means an empty cell, drawn with the base picture. Any
                        ' positive id is drawn from its material name.
                        If MID > 0 Then
                            Text = Globals.Trophies.GetMaterialName(MID)
                        Else
                            Text = "塔基礎"
                        End If

                        If Globals.Thumbnails.ContainsKey(Text) Then
                            g.DrawImage(Globals.Thumbnails.GetImage(Text), 25 + (c - 1) * 70, FloarTop + 10, New Rectangle(0, 0, 70, 70), GraphicsUnit.Pixel)
                        Else
                            g.DrawImage(Globals.Images.GetImage(Text), 25 + (c - 1) * 70, FloarTop + 10, New Rectangle(0, 0, 70, 70), GraphicsUnit.Pixel)
                        End If

                        ID = Globals.Trophies.GetFacilityStat(Globals.Trophies.FindFacilityId(f, c), SessionData.ActionType.Support)
                        If ID > 0 Then
                            '駐屯(縮小)
                            g.DrawImage(Globals.Images.GetImage("縮小" & Globals.Items.GetCreatureName(Globals.Items.GetPlayerCategoryValue(ID, CharacterStats2.StatusField.Rarity))), 25 + (c - 1) * 70 + 11, FloarTop + 10 + 17, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                        End If
                    Next
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Recopies the visible window of PictureInfoTower into Tower.Image at the current SelectF.
    ''' This wipes the hover box without touching the minimap. It does not refresh Tower; callers do
    ''' that.
    ''' </summary>
    Sub InitializeNewDisp()
        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(Tower.Image)
            g.DrawImage(PictureInfoTower, 0, 0, New Rectangle(0, SelectF, Me.Tower.Width, Me.Tower.Height), GraphicsUnit.Pixel)
        End Using
    End Sub

    ''' <summary>
    ''' Scrolls the view by y pixels (positive toward floor 1), clamps the offset to 0..1896, then
    ''' redraws Tower and the minimap. Nothing is drawn when the clamped value equals SelectF unless
    ''' forceRefresh is set. Callers set it after changing the bitmap or SelectF itself. Example:
    ''' SelectF 1890 with y 10 gives 1900, which is clamped to 1896.
    ''' </summary>
    Sub AdjustViewScreen_Bottom(ByVal y As Integer, Optional ByVal forceRefresh As Boolean = False)
        Dim f As Integer
        f = SelectF + y
        If f < 0 Then
            f = 0
        ElseIf f > PictureInfoTower.Height - Tower.Height Then
            f = PictureInfoTower.Height - Tower.Height
        End If
        ' SelectF is assigned only after both redraws, so the drawing uses the local f.
        If SelectF <> f OrElse forceRefresh Then
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(Tower.Image)
                g.DrawImage(PictureInfoTower, 0, 0, New Rectangle(0, f, Me.Tower.Width, Me.Tower.Height), GraphicsUnit.Pixel)
            End Using
            Tower.Refresh()
            Using g As Graphics = Graphics.FromImage(Panorama.Image)
                ' rate is the share of the tower the view shows, 480/2376, about 0.2. The frame's
                ' top is f scaled by 594/2376 = 0.25, so offset 1896 puts it at 474, with a height
                ' of about 119.
                Dim rate As Double = Tower.Height / PictureInfoTower.Height
                Dim p As Pen

                g.DrawImage(PictureInfoTower, 0, 0, Me.Panorama.Width, Me.Panorama.Height)
                p = New Pen(Color.Red, 1.0F)
                g.DrawRectangle(p, New Rectangle(0, CInt(f * (Panorama.Height / PictureInfoTower.Height)), Me.Panorama.Width - 1, CInt(Me.Panorama.Height * rate - 1)))
                p.Dispose()
            End Using
            Panorama.Refresh()
            SelectF = f
        End If
    End Sub

    ''' <summary>
    ''' Redraws slot panel Index (0 to 3), starting with the stored background. An occupied slot
    ''' then gets the monster's small icon, rank image, level, name, two 2 px bars and the slot
    ''' description. An empty slot (id 0) shows only the background. The panel is refreshed at the
    ''' end, so callers do not need to refresh it.
    ''' </summary>
    Sub Construction_disp(ByVal Index As Integer)
        Using g As Graphics = Graphics.FromImage(panDisp_Monsters(Index).Image)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.DrawImage(Disp_SelectComments(Index), 0, 0, New Rectangle(0, 0, 200, 50), GraphicsUnit.Pixel)
            Dim ID As Integer
            Dim FontBtn As Font
            Dim FontF As Font
            Dim Width_Bar As Integer
            ' GetPlayerIdByKey maps a slot index to a monster id; 0 means the slot is empty.
            ID = Globals.Items.GetPlayerIdByKey(Index)
            If ID > 0 Then
                '*** ボタン　上段左　モンスター画像
                FontBtn = New Font("MS UI Gothic", 10.0F)
                FontF = New Font("MS UI Gothic", 14.0F)
                g.DrawImage(Globals.Images.GetImage("縮小" & Globals.Items.GetCreatureName(Globals.Items.GetPlayerCategoryValue(ID, CharacterStats2.StatusField.Rarity))), 1, 1, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                '*** ボタン　上段右　ランク
                g.DrawImage(Globals.Images.GetImage("ランク" & Globals.Items.GetPlayerCategoryValue(ID, CharacterStats2.StatusField.Rank)), 50, 3, New Rectangle(0, 0, 20, 24), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, CStr(Globals.Items.GetPlayerCategoryValue(ID, CharacterStats2.StatusField.Level)), FontBtn, New RectangleF(50, 26, 20, 23), Color.White, StringAlignment.Far, StringAlignment.Center, False)

                '*** ボタン　下段
                Helpers.DrawAlignedText(g, Globals.Items.GetPlayerName(ID), FontF, New RectangleF(72, 1, 128, 21), Color.White, StringAlignment.Center, StringAlignment.Center, False)

                'fatigue
                Width_Bar = Fix(128.0 * Globals.Items.GetPlayerCategoryValue(ID, CharacterStats2.StatusField.Stamina) / 100)
                ' The Stamina bar is 128 px at 100 and Fix truncates, so a value of 33 gives 42
                ' px.
                g.DrawImage(Globals.Images.GetImage("疲労"), 71, 23, New Rectangle(0, 0, Width_Bar, 2), GraphicsUnit.Pixel)
                'experience
                Width_Bar = Fix(128 * (Globals.Items.GetPlayerCategoryValue(ID, CharacterStats2.StatusField.HpPercent) / 100))
                g.DrawImage(Globals.Images.GetImage("経験値"), 71, 47, New Rectangle(0, 0, Width_Bar, 2), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, Globals.Items.DescribeSlot(Index), FontBtn, New RectangleF(72, 26, 128, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            End If
        End Using
        Me.panDisp_Monsters(Index).Refresh()
    End Sub

    ''' <summary>
    ''' Redraws the left summary block. It first copies the main image's 305x167 region at (5,10)
    ''' over the old numbers, then writes the date, save name, ability, money and weekly cost,
    ''' followed by two count-and-limit rows. The cost shown, CalcTotalCost plus GetCraftCost, is
    ''' the sum cTurn_Pressed checks against Money and charges at the end of a turn. Only Disp.Image
    ''' changes, so callers refresh Disp.
    ''' </summary>
    Sub InitializeNewSelectFunction()
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Dim FontL As Font
            Dim FontS As Font
            g.DrawImage(Globals.Images.GetImage(MainImageName), 5, 10, New Rectangle(5, 10, 305, 167), GraphicsUnit.Pixel)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            FontL = New Font("MS UI Gothic", 20.0F)
            FontS = New Font("MS UI Gothic", 18.0F)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.Year), FontL, New Rectangle(10, 15, 100, 24), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.Month), FontL, New Rectangle(130, 15, 40, 24), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.Week), FontL, New Rectangle(200, 15, 25, 24), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, Globals.Trophies.SaveName, FontL, New Rectangle(10, 45, 180, 30), Color.White, StringAlignment.Center, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.GetAbility()), FontS, New Rectangle(205, 45, 80, 30), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.Money), FontS, New Rectangle(40, 82, 110, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Items.CalcTotalCost() + Globals.Trophies.GetCraftCost()), FontS, New Rectangle(165, 82, 140, 25), Color.White, StringAlignment.Near, StringAlignment.Far, False)
            ' Each row pairs a count on the left with a limit on the right: companions against
            ' GetRoomLimitLarge, and equipment against GetRoomLimit. These are the same pairs the
            ' demolition checks in Id_Tower_MouseClick compare.
            Helpers.DrawAlignedText(g, CStr(Globals.Monsters.GetTotalCompanionCount()), FontS, New Rectangle(40, 117, 110, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.GetRoomLimitLarge()), FontS, New Rectangle(165, 117, 140, 25), Color.White, StringAlignment.Near, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Monsters.GetEquipmentCount()), FontS, New Rectangle(40, 151, 110, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.GetRoomLimit()), FontS, New Rectangle(165, 151, 140, 25), Color.White, StringAlignment.Near, StringAlignment.Far, False)
            FontL.Dispose()
            FontS.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Redraws the stock block from the backdrop region at (322,10). It then writes five element
    ''' gauge values in two rows and six ticket counts in a 3x2 grid, all right-aligned in 80 or 35
    ''' px boxes. Callers that change gauges or tickets call it and then refresh Disp.
    ''' </summary>
    Sub InitializeNewStockDisp()
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Dim FontS As Font
            Dim TicketWidth As Integer
            g.DrawImage(Globals.Images.GetImage(MainImageName), 322, 10, New Rectangle(322, 10, 220, 167), GraphicsUnit.Pixel)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            FontS = New Font("MS UI Gothic", 18.0F)
            TicketWidth = 35
            Helpers.DrawAlignedText(g, CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.Fire)), FontS, New Rectangle(315, 31, 80, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.Water)), FontS, New Rectangle(386, 31, 80, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.Wind)), FontS, New Rectangle(459, 31, 80, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.Earth)), FontS, New Rectangle(315, 73, 80, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.None)), FontS, New Rectangle(386, 73, 80, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.GetTicketCount(GameSession.TicketColor.Gold)), FontS, New Rectangle(350, 114, TicketWidth, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.GetTicketCount(GameSession.TicketColor.Silver)), FontS, New Rectangle(420, 114, TicketWidth, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.GetTicketCount(GameSession.TicketColor.Pink)), FontS, New Rectangle(495, 114, TicketWidth, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.GetTicketCount(GameSession.TicketColor.Blue)), FontS, New Rectangle(350, 154, TicketWidth, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.GetTicketCount(GameSession.TicketColor.Yellow)), FontS, New Rectangle(420, 154, TicketWidth, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Helpers.DrawAlignedText(g, CStr(Globals.Trophies.GetTicketCount(GameSession.TicketColor.Black)), FontS, New Rectangle(495, 154, TicketWidth, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            FontS.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds every part of the screen from the game state. This covers the tower bitmap, the
    ''' view scrolled to the ground floor, all four panels, both summaries, an empty log and popup
    ''' queue, and the music for the computed season. Setting SelectF to 1896 before the forced
    ''' redraw is what places the view at the bottom of the tower.
    ''' </summary>
    Public Sub RefreshAll()
        InitializeNewPanorama()
        SelectF = PictureInfoTower.Height - Tower.Height
        AdjustViewScreen_Bottom(0, True)
        For n As Integer = 0 To 3
            Construction_disp(n)
        Next
        InitializeNewSelectFunction()
        InitializeNewStockDisp()
        cLog.Clear()
        MsgRingBuff_Trophy.Clear()
        Globals.Sounds.Play(Globals.Trophies.ComputeSeason())
        Globals.Trophies.UpdateSeason()
    End Sub

    ''' <summary>
    ''' Makes a 48x48 drag-cursor icon from a monster image. The image is drawn at the origin from
    ''' its full size, and modes 1 and 2 add a blue ring or a red cross. GetHicon then turns the
    ''' bitmap into an icon. If that throws, the bitmap is rebuilt and converted once more, and a
    ''' second failure propagates to the caller. The bitmap is disposed before returning;
    ''' Stopping_Monster_GiveFeedback destroys the handle of the icons it requests.
    ''' </summary>
    Function ImageIcon(ByRef Image_MonsterStatusIcon As System.Drawing.Bitmap, ByVal Mode As Integer) As System.Drawing.Icon
        Dim newIcon As Icon
        Dim newBMP As Bitmap
        Dim p As Pen
        newBMP = New Bitmap(48, 48)
        Using g2 As Graphics = Graphics.FromImage(newBMP)
            g2.DrawImage(Image_MonsterStatusIcon, 0, 0, New Rectangle(0, 0, Image_MonsterStatusIcon.Width, Image_MonsterStatusIcon.Height), GraphicsUnit.Pixel)
            '標準=0　クリックできる＝1 クリックできない=2
            If Mode = 0 Then
            ElseIf Mode = 1 Then
                '円で囲む
                p = New Pen(Color.Blue, 3.0F)
                ' The ring spans 7 to 46 px inside the 48 px square, drawn with a 3 px pen.
                g2.DrawEllipse(p, 7, 7, 39, 39)
                p.Dispose()
            ElseIf Mode = 2 Then
                '×
                p = New Pen(Color.Red, 3.0F)
                g2.DrawLine(p, 5, 5, 42, 42)
                g2.DrawLine(p, 42, 5, 5, 42)
                p.Dispose()
            End If
        End Using
        Try
            newIcon = Icon.FromHandle(newBMP.GetHicon)
        Catch ex As Exception
            newBMP.Dispose()
            newBMP = New Bitmap(48, 48)
            Using g2 As Graphics = Graphics.FromImage(newBMP)
                g2.DrawImage(Image_MonsterStatusIcon, 0, 0, New Rectangle(0, 0, Image_MonsterStatusIcon.Width, Image_MonsterStatusIcon.Height), GraphicsUnit.Pixel)
                If Mode = 0 Then
                ElseIf Mode = 1 Then
                    '円で囲む
                    p = New Pen(Color.Blue, 3.0F)
                    g2.DrawEllipse(p, 7, 7, 39, 39)
                    p.Dispose()
                ElseIf Mode = 2 Then
                    '×
                    p = New Pen(Color.Red, 3.0F)
                    g2.DrawLine(p, 5, 5, 42, 42)
                    g2.DrawLine(p, 42, 5, 5, 42)
                    p.Dispose()
                End If
            End Using
            newIcon = Icon.FromHandle(newBMP.GetHicon)
        End Try
        ImageIcon = newIcon
        newBMP.Dispose()
    End Function

    ''' <summary>
    ''' Shows and enables Disp and brings it above its sibling controls. Passing "init" also resets
    ''' the log to the weekly tournament text. Any other value, including the default empty string,
    ''' leaves the log as it is.
    ''' </summary>
    Public Sub ShowMainScreen(Optional ByVal sitch As String = "")
        With Disp
            .Enabled = True
            .Visible = True
            .BringToFront()
        End With
        If sitch = "init" Then
            cLog.Clear()
            cLog.SetText(Globals.Trophies.BuildWeeklyTournamentText())
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole control tree. The backdrop is drawn into Disp's own bitmap with a white
    ''' frame around the tower view. Disp is added to ownerForm hidden and disabled until
    ''' ShowMainScreen runs. Child controls are created and added to Disp in this order: tower view,
    ''' minimap, slot panels, menu buttons, info label, turn button, job targets, log and report,
    ''' detail panels, popup. No game data is painted here, so the tower and panels stay blank until
    ''' RefreshAll or the single draw methods run.
    ''' </summary>
    Sub New(ByVal ownerForm As MainForm)
        Dim PictureDisp As Drawing.Bitmap
        PictureDisp = New Bitmap(1056, 594)
        ' The bitmaps created here share one resolution, which GDI+ uses when sizing images drawn
        ' at a point from a source rectangle.
        PictureDisp.SetResolution(96.012!, 96.012!)
        Using myGraphics As Graphics = Graphics.FromImage(PictureDisp)
            Dim Pen0 As Pen
            myGraphics.DrawImage(Globals.Images.GetImage(MainImageName), 0, 0, New Rectangle(0, 0, 1056, 594), GraphicsUnit.Pixel)
            Pen0 = New Pen(Brushes.White, 3.0F)
            ' The frame (549,3,403,483) lies two pixels outside the 400x480 tower view placed at
            ' (551,5).
            myGraphics.DrawRectangle(Pen0, New Rectangle(549, 3, 403, 483))
            Pen0.Dispose()
        End Using
        Me.Disp = New PictureBox
        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Drawing.Size(1056, 594)
            .Image = PictureDisp
            .AllowDrop = True
            .Visible = False
            .Enabled = False
        End With
        ownerForm.Controls.Add(Me.Disp)

        Dim PictureImgTower As Drawing.Bitmap
        PictureImgTower = New Bitmap(400, 480)
        PictureImgTower.SetResolution(96.012!, 96.012!)
        Me.Tower = New PictureBox
        With Me.Tower
            .Location = New Point(551, 5)
            .Size = New Drawing.Size(400, 480)
            .AllowDrop = True
            .Image = PictureImgTower
            .Visible = True
            .Enabled = True
        End With
        Me.Disp.Controls.Add(Me.Tower)

        Dim Picture_PanoramaTower As Drawing.Bitmap
        Picture_PanoramaTower = New Bitmap(100, 594)
        Picture_PanoramaTower.SetResolution(96.012!, 96.012!)
        Me.Panorama = New PictureBox
        With Me.Panorama
            .Location = New Point(956, 0)
            .Size = New Drawing.Size(100, 594)
            .Image = Picture_PanoramaTower
            .Visible = True
            .Enabled = True
        End With
        Me.Disp.Controls.Add(Me.Panorama)

        ' The 2376 px height holds 26 full floors of 90 px, with 36 px left over at the top.
        PictureInfoTower = New Bitmap(400, 2376)
        PictureInfoTower.SetResolution(96.012!, 96.012!)
        Dim PictureBase() As Drawing.Bitmap
        Dim ctr As Integer

        ReDim PictureBase(3)
        For ctr = 0 To 3
            Disp_SelectComments(ctr) = New Bitmap(200, 50)
            Using g2 As Graphics = Graphics.FromImage(Disp_SelectComments(ctr))
                ' Each slot background is the backdrop region under that panel; for slot 1 the
                ' source starts at (751,490). The panel frame image is drawn over it.
                g2.DrawImage(Globals.Images.GetImage(MainImageName), 0, 0, New Rectangle(MonsterPanel_Left + (ctr Mod 2) * 200, MonsterPanel_Top + (ctr \ 2) * 50, 200, 50), GraphicsUnit.Pixel)
                g2.DrawImage(Globals.Images.GetImage("モンスター情報"), 0, 0, New Rectangle(0, 0, 200, 50), GraphicsUnit.Pixel)
            End Using
            PictureBase(ctr) = New Bitmap(200, 50)
            panDisp_Monsters(ctr) = New PictureBox
            With panDisp_Monsters(ctr)
                .Location = New Point(MonsterPanel_Left + (ctr Mod 2) * 200, MonsterPanel_Top + (ctr \ 2) * 50)
                .Size = New Drawing.Size(200, 50)
                .Visible = True
                .Enabled = True
                .AllowDrop = True
                .Image = PictureBase(ctr)
                ' Tag carries the slot index, which every panel handler reads back with CInt.
                .Tag = ctr
                ' Click, MouseDown and MouseUp together manage InitialMousePoint, and MouseEnter
                ' fills infoMonster.
                AddHandler panDisp_Monsters(ctr).Click, AddressOf Stopping_Monster_Click
                AddHandler panDisp_Monsters(ctr).MouseDown, AddressOf Stopping_Monster_MouseDown
                AddHandler panDisp_Monsters(ctr).GiveFeedback, AddressOf Stopping_Monster_GiveFeedback
                AddHandler panDisp_Monsters(ctr).MouseMove, AddressOf Stopping_Monster_MouseMove
                AddHandler panDisp_Monsters(ctr).MouseUp, AddressOf Stopping_Monster_MouseUp
                AddHandler panDisp_Monsters(ctr).MouseEnter, AddressOf id_Disp_Monster_Enter
                AddHandler panDisp_Monsters(ctr).MouseLeave, AddressOf id_Disp_Monster_Leave
            End With
            Me.Disp.Controls.Add(panDisp_Monsters(ctr))
        Next

        ' IconIndex, FliesIDArray and MessageFirst are handed unchanged to SetImages, one entry
        ' per button in the same order.
        Dim IconIndex() As Integer = {2, 2, 1, 1, 0, 2, 3, 0, 1, 0, 0, 2, 3, 3}
        Dim FliesIDArray() As Integer = {1, 2, 3, 2, 3, 0, 2, 0, 1, 2, 1, 3, 1, 0}
        Dim MessageFirst() As String = {"フロア建設", "研究", "装備購入", "錬金", "装備売却", "チケット交換", "コア分析", "モンスター作成", "古文書解読", "アビリティ", "情報", "システム", "セーブ", "ロード"}
        For ctr = 0 To 13
            ' The buttons form a 4-column grid of 50 px squares on a 55 px pitch from (325,184).
            ' Button 13 lands in column 1, row 3, at (380,349).
            cOrgManagement1(ctr) = New GraphicalButton(New Point(325 + (ctr Mod 4) * 55, 184 + (ctr \ 4) * 55), New Drawing.Size(50, 50), GraphicalButton.ButtonMode.PixelMask, 0)
            With cOrgManagement1(ctr)
                .SetImages(Me.Disp.Image, Globals.Images.GetImage("メニュbase"), Globals.Images.GetImage("メニュover"), 50, 50, IconIndex(ctr), FliesIDArray(ctr), MessageFirst(ctr))
                .Visible = True
                .Enabled = True
                .Tag = MessageFirst(ctr)
                ' ExecManageJob selects on these same label strings, so a label changed here must
                ' also change in its Select Case.
                AddHandler cOrgManagement1(ctr).Notified, AddressOf ExecManageJob
                AddHandler cOrgManagement1(ctr).Released, AddressOf ClearInfomationText
                AddHandler cOrgManagement1(ctr).MessageRaised, AddressOf ShowInfomationText
            End With
            Me.Disp.Controls.Add(cOrgManagement1(ctr))
        Next

        TextInfomationWin = New Label
        With TextInfomationWin
            .Location = New Point(425, 362)
            .Size = New Size(120, 25)
            .Font = New Drawing.Font("MS UI Gothic", 14.0F)
            .ForeColor = Color.Blue
            .TextAlign = ContentAlignment.MiddleRight
            .BackColor = Color.Transparent
        End With
        Me.Disp.Controls.Add(TextInfomationWin)

        Me.cTurn = New GraphicalButton(New Point(380, 520), New Size(100, 50), GraphicalButton.ButtonMode.Animated, 0)
        With cTurn
            .BuildAnimationFrames(Me.Disp.Image, Globals.Images.GetImage("進行"), 11, 75, False)
            .PlaybackMode = 1
            .Visible = True
            .Enabled = True
        End With
        Me.Disp.Controls.Add(cTurn)

        ' The three job icons sit at x 320, 400 and 480 and accept drops. Their Tag strings are
        ' the case labels both job drag handlers select on.
        Dim ImgBase_Tmp(2) As Bitmap
        Dim IconMessage_Minuets() As String = {"バイト", "大会", "探索"}
        For ctr = 0 To 2
            panConstruction(ctr) = New PictureBox
            ImgBase_Tmp(ctr) = New Bitmap(65, 65)
            Using g As Graphics = Graphics.FromImage(ImgBase_Tmp(ctr))
                g.DrawImage(Globals.Images.GetImage(IconMessage_Minuets(ctr)), 0, 0, New Rectangle(0, 0, 65, 65), GraphicsUnit.Pixel)
            End Using
            With panConstruction(ctr)
                .Location = New Point(320 + ctr * 80, 410)
                .Size = New Drawing.Size(65, 65)
                .Visible = True
                .Enabled = True
                .AllowDrop = True
                .Image = ImgBase_Tmp(ctr)
                .Tag = IconMessage_Minuets(ctr)
                AddHandler panConstruction(ctr).DragOver, AddressOf id_ConstructionMonsterMinute_DragOver
                AddHandler panConstruction(ctr).DragDrop, AddressOf id_ConstructionMonsterMinute_DragDrop
            End With
            Me.Disp.Controls.Add(panConstruction(ctr))
        Next

        ' cLog and cReport share one rectangle. Only one is visible at a time, and cTurn_Pressed
        ' swaps them.
        Me.cLog = New GraphicalReportControl(New Point(5, 184), New Size(305, 400), GraphicalReportControl.ReportMode.Paged)
        With Me.cLog
            .SetImage(Me.Disp.Image)
            .FontSize = 12
        End With
        Me.Disp.Controls.Add(Me.cLog)
        Me.cReport = New GraphicalReportControl(New Point(5, 184), New Size(305, 400), GraphicalReportControl.ReportMode.Scrolling)
        With Me.cReport
            .SetImage(Me.Disp.Image)
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cReport)

        Me.infoMonster = New PictureBox
        Dim b As New Bitmap(310, 260)
        Using g2 As Graphics = Graphics.FromImage(b)
            g2.DrawImage(Globals.Images.GetImage("モンスター詳細情報"), 0, 0, New Rectangle(0, 0, 310, 260), GraphicsUnit.Pixel)
        End Using
        With Me.infoMonster
            .Size = New Size(b.Width, b.Height)
            .Image = b
            .Visible = False
            .BringToFront()
        End With
        Me.Disp.Controls.Add(Me.infoMonster)

        ' Stat rows have names in a 30 px column and values in a 120 px column, two per row from y
        ' 60, so the fourth row ends at y 140.
        MessageFirst = {"体力", "攻撃", "防御", "命中", "回避", "魔攻", "魔防", "敏捷"}
        For ctr = 0 To 7
            cLine_TowerParameterName(ctr) = New Label
            With cLine_TowerParameterName(ctr)
                .Location = New Point((ctr Mod 2) * 150, (ctr \ 2) * 20 + 60)
                .Size = New Size(30, 20)
                .Font = New Drawing.Font("MS UI Gothic", 9)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleCenter
                .Text = MessageFirst(ctr)
                .Visible = True
            End With
            infoMonster.Controls.Add(cLine_TowerParameterName(ctr))
            cLine_TowerParameterValue(ctr) = New Label
            With cLine_TowerParameterValue(ctr)
                .Location = New Point((ctr Mod 2) * 150 + 30, (ctr \ 2) * 20 + 60)
                .Size = New Size(120, 20)
                .TextAlign = ContentAlignment.MiddleLeft
                .Font = New Drawing.Font("MS UI Gothic", 9)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .BackColor = Color.Transparent
                ' Tag gives the row. id_Disp_Monster_Enter fills these labels from GetStatDisplay
                ' indexes 1 to 8.
                .Tag = ctr
                .Visible = True
            End With
            infoMonster.Controls.Add(cLine_TowerParameterValue(ctr))
        Next

        MessageFirst = {"兜", "グラブ", "靴", "鎧", "ドリル", "牙"}
        For ctr = 0 To 5
            cLine_TowerOwnNamePlateName(ctr) = New Label
            Me.infoMonster.Controls.Add(cLine_TowerOwnNamePlateName(ctr))
            With cLine_TowerOwnNamePlateName(ctr)
                ' Equipment rows sit at the bottom: 260-(3-ctr\2)*20 gives y 200, 220 and 240 for
                ' rows 0 to 2.
                .Location = New Point((ctr Mod 2) * 150, Me.infoMonster.Height - (3 - ctr \ 2) * 20)
                .Size = New Size(50, 20)
                .Font = New Drawing.Font("MS UI Gothic", 9)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleCenter
                .Text = MessageFirst(ctr)
                .Visible = True
            End With
            cLine_TowerOwnNamePlateValue(ctr) = New Label
            Me.infoMonster.Controls.Add(cLine_TowerOwnNamePlateValue(ctr))
            With cLine_TowerOwnNamePlateValue(ctr)
                .Location = New Point(50 + (ctr Mod 2) * 150, Me.infoMonster.Height - (3 - ctr \ 2) * 20)
                .Size = New Size(100, 20)
                .Font = New Drawing.Font("MS UI Gothic", 9)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleLeft
                .Tag = ctr
                .Visible = True
                AddHandler cLine_TowerOwnNamePlateValue(ctr).MouseEnter, AddressOf id_Disp_InfoTower_3f_Detail_Enter
                AddHandler cLine_TowerOwnNamePlateValue(ctr).MouseLeave, AddressOf id_Disp_InfoTower_3f_Detail_leave
                AddHandler cLine_TowerOwnNamePlateValue(ctr).MouseClick, AddressOf id_Disp_InfoTower_3f_Detail_Click
            End With
            cLine_TowerAbilityOrder(ctr) = New Label
            With cLine_TowerAbilityOrder(ctr)
                ' Skill rows use the same formula with 6, giving y 140, 160 and 180, between the
                ' stat rows and the equipment rows.
                .Location = New Point((ctr Mod 2) * 150, Me.infoMonster.Height - (6 - ctr \ 2) * 20)
                .Size = New Size(30, 20)
                .Font = New Drawing.Font("MS UI Gothic", 9)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleCenter
                .Text = "技" & CStr(ctr + 1)
                .Visible = True
            End With
            Me.infoMonster.Controls.Add(cLine_TowerAbilityOrder(ctr))
            cLine_TowerAbilityName(ctr) = New Label
            With cLine_TowerAbilityName(ctr)
                .Location = New Point(30 + (ctr Mod 2) * 150, Me.infoMonster.Height - (6 - ctr \ 2) * 20)
                .Size = New Size(120, 20)
                .Font = New Drawing.Font("MS UI Gothic", 9)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleLeft
                .Tag = ctr
                .Visible = True
                AddHandler cLine_TowerAbilityName(ctr).MouseClick, AddressOf id_Disp_InfoTower_6f_Detail_Click
                AddHandler cLine_TowerAbilityName(ctr).MouseEnter, AddressOf id_Disp_InfoTower_6f_Detail_Enter
                AddHandler cLine_TowerAbilityName(ctr).MouseLeave, AddressOf id_Disp_InfoTower_6f_Detail_leave
            End With
            Me.infoMonster.Controls.Add(cLine_TowerAbilityName(ctr))
        Next

        MessageFirst = {"年齢", "誕生", "成長", "信頼", "愛情", "食事", "性格", "戦歴"}
        For ctr = 0 To 7
            cLine_TowerOwnDataType(ctr) = New Label
            With cLine_TowerOwnDataType(ctr)
                ' Profile fields run three per row on a 90 px pitch from the top: fields 0-2 at y
                ' 0, 3-5 at 20, and 6-7 at 40.
                .Location = New Point((ctr Mod 3) * 90, (ctr \ 3) * 20)
                .Size = New Size(30, 20)
                .Font = New Drawing.Font("MS UI Gothic", 9)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleCenter
                .Text = MessageFirst(ctr)
                .Visible = True
            End With
            infoMonster.Controls.Add(cLine_TowerOwnDataType(ctr))
            cLine_TowerOwnDataValue(ctr) = New Label
            With cLine_TowerOwnDataValue(ctr)
                .Location = New Point(30 + (ctr Mod 3) * 90, (ctr \ 3) * 20)
                ' Field 7 is 150 px wide and reaches x 270. Fields in the third column are 100 px
                ' wide, and the rest are 60 px and centered.
                If ctr = 7 Then
                    .Size = New Size(150, 20)
                    .TextAlign = ContentAlignment.MiddleLeft
                ElseIf ctr Mod 3 = 2 Then
                    .Size = New Size(100, 20)
                    .TextAlign = ContentAlignment.MiddleLeft
                Else
                    .Size = New Size(60, 20)
                    .TextAlign = ContentAlignment.MiddleCenter
                End If
                .Font = New Drawing.Font("MS UI Gothic", 9)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .BackColor = Color.Transparent
                .Tag = ctr
                .Visible = True
                AddHandler cLine_TowerOwnDataValue(ctr).MouseEnter, AddressOf id_Disp_InfoTower_8f_Detail_Enter
                AddHandler cLine_TowerOwnDataValue(ctr).MouseLeave, AddressOf id_Disp_InfoTower_8f_Detail_leave
                AddHandler cLine_TowerOwnDataValue(ctr).MouseClick, AddressOf id_Disp_InfoTower_8f_Detail_Click
            End With
            infoMonster.Controls.Add(cLine_TowerOwnDataValue(ctr))
        Next

        infoTower = New PictureBox
        Dim ImgIcon As Bitmap
        ImgIcon = New Bitmap(150, 150)
        Using g As Graphics = Graphics.FromImage(ImgIcon)
            g.FillRectangle(Brushes.Black, New Rectangle(0, 0, ImgIcon.Width, ImgIcon.Height))
        End Using
        With infoTower
            .Size = New Size(ImgIcon.Width, ImgIcon.Height)
            .Image = ImgIcon
            .Visible = False
            .BringToFront()
        End With
        Me.Disp.Controls.Add(infoTower)

        ' All three timers tick every 100 ms and start disabled. infoMonster's MouseEnter,
        ' TextDitailShow and Id_Tower_DragOver enable them respectively.
        Me.Timer1 = New System.Windows.Forms.Timer
        With Timer1
            .Enabled = False
            .Interval = 100
        End With

        ShadowBox = New PictureBox
        Dim b2 As New Bitmap(150, 50)
        With ShadowBox
            .Location = New Point(25, 25)
            .Size = New Size(150, 50)
            .Visible = False
            .Image = b2
            .BringToFront()
        End With
        Disp.Controls.Add(ShadowBox)

        Me.TrophyTimer = New System.Windows.Forms.Timer
        With TrophyTimer
            .Enabled = False
            .Interval = 100
        End With

        Me.MoveTimer = New System.Windows.Forms.Timer
        With MoveTimer
            .Enabled = False
            .Interval = 100
        End With
    End Sub

    ''' <summary>
    ''' Decides whether a dragged monster may be dropped on a job icon. Only strings starting with
    ''' "魔術師の塔:" count, and the part after the colon is the monster id. The monster must have status
    ''' Stage0. Then "探索" and "バイト" always allow Move, while "大会" allows it only when
    ''' TryGetTournamentResult finds a tournament for the monster. Every other case shows None,
    ''' which also keeps DragDrop from firing.
    ''' </summary>
    Private Sub id_ConstructionMonsterMinute_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim NewBtnID As String = CStr(CType(sender, PictureBox).Tag)
        Dim m1 As String
        Dim temp() As String
        Dim oriIndex As Integer
        Dim HitMember_InCaseOfCalledMinute As Integer
        If e.Data.GetDataPresent(GetType(System.String)) Then
            m1 = CStr(e.Data.GetData(GetType(System.String)))
            If m1.StartsWith("魔術師の塔:") Then
                temp = m1.Split(":"c)
                ' temp(1) is the monster id that Stopping_Monster_MouseMove appended after the
                ' colon.
                oriIndex = CInt(temp(1))
                If Globals.Items.GetSlotStatus(oriIndex) = CharacterStats.Phase2.Stage0 Then
                    Select Case NewBtnID
                        Case "探索", "バイト"
                            e.Effect = DragDropEffects.Move
                        Case "大会"
                            If Not Globals.Trophies.TryGetTournamentResult(oriIndex, HitMember_InCaseOfCalledMinute) Then
                                e.Effect = DragDropEffects.None
                            Else
                                e.Effect = DragDropEffects.Move
                            End If
                    End Select
                Else
                    e.Effect = DragDropEffects.None
                End If
            Else
                e.Effect = DragDropEffects.None
            End If
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Applies a drop on a job icon after the same string checks as DragOver; drops are ignored
    ''' while Disp is hidden or disabled. Each job opens a modal dialog centered over the client
    ''' area. On a confirmed choice it redraws the monster's panel and takes the monster out of its
    ''' facility with TakeFacilityUse(…, False). It then repaints the freed cell and the view and
    ''' updates the summary. The tournament job rechecks availability, asks for confirmation and
    ''' records the entry as Stage3, which cTurn_Pressed later fights out.
    ''' </summary>
    Private Sub id_ConstructionMonsterMinute_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim m1 As String
        Dim m2 As String
        Dim temp() As String
        Dim oriIndex As Integer
        Dim HitMember_InCaseOfCalledMinute As Integer
        If Disp.Visible Then
            If Disp.Enabled = False Then
                Exit Sub
            End If
            m1 = CStr(CType(sender, PictureBox).Tag)
            If e.Data.GetDataPresent(GetType(System.String)) Then
                m2 = CStr(e.Data.GetData(GetType(System.String)))
                If m2.StartsWith("魔術師の塔:") Then
                    Dim Ok As Boolean
                    Dim DialogPoint As Point
                    Dim WinLeftTop As Point
                    Dim SizeOfParentForm As Size
                    Dim FacilityID As Integer
                    temp = m2.Split(":"c)
                    oriIndex = CInt(temp(1))
                    Ok = False
                    WinLeftTop = Disp.PointToScreen(Disp.Bounds.Location)
                    SizeOfParentForm = New Size(800, 560)
                    ' Centers an 800x560 dialog over the client area. With a 1056x594 client, the
                    ' dialog starts 128 px right of and 17 px below Disp's screen origin.
                    DialogPoint = New Point(CInt(WinLeftTop.X + (Globals.Config.ClientSize.Width - SizeOfParentForm.Width) / 2), CInt(WinLeftTop.Y + (Globals.Config.ClientSize.Height - SizeOfParentForm.Height) / 2))
                    Select Case m1
                        Case "バイト"
                            Dim WorkDialog As TournamentSchedule
                            WorkDialog = New TournamentSchedule(DialogPoint, SizeOfParentForm, oriIndex, "決定")
                            If WorkDialog.ShowDialog() = DialogResult.OK Then
                                ' The monster's Potential value is what picks the slot panel to
                                ' redraw, here and in the other drop handlers.
                                Construction_disp(Globals.Items.GetPlayerCategoryValue(oriIndex, CharacterStats2.StatusField.Potential))
                                ' TakeFacilityUse returns the facility the monster left, and
                                ' dispStopping repaints it before the forced view update.
                                FacilityID = Globals.Trophies.TakeFacilityUse(oriIndex, False)
                                dispStopping(FacilityID)
                                AdjustViewScreen_Bottom(0, True)
                                InitializeNewSelectFunction()
                            End If
                            WorkDialog.Dispose()
                        Case "大会"
                            If Not Globals.Trophies.TryGetTournamentResult(oriIndex, HitMember_InCaseOfCalledMinute) Then
                                ConfirmDialog.ShowMessage(Disp, "", False)
                            Else
                                Ok = Globals.Items.IsPetAvailable(HitMember_InCaseOfCalledMinute)
                                If Ok Then
                                    If ConfirmDialog.ShowMessage(Disp, Globals.Items.GetPlayerName(oriIndex) & "を" & Globals.Trophies.GetTournamentName(HitMember_InCaseOfCalledMinute) & "に出場させます", True) Then
                                        Globals.Items.SetSlotAssignment(oriIndex, CharacterStats.Phase2.Stage3, HitMember_InCaseOfCalledMinute, 1, 0, 0)
                                        Construction_disp(Globals.Items.GetPlayerCategoryValue(oriIndex, CharacterStats2.StatusField.Potential))
                                        FacilityID = Globals.Trophies.TakeFacilityUse(oriIndex, False)
                                        dispStopping(FacilityID)
                                        AdjustViewScreen_Bottom(0, True)
                                        InitializeNewSelectFunction()
                                    End If
                                Else
                                    ConfirmDialog.ShowMessage(Disp, Globals.Trophies.GetTournamentName(HitMember_InCaseOfCalledMinute) & "には" & Globals.Items.GetSlotName(HitMember_InCaseOfCalledMinute) & "が登録しているので、出場できません", False)
                                End If
                            End If
                        Case "探索"
                            Dim ExploreDialog As ExplorationPanel
                            ExploreDialog = New ExplorationPanel(DialogPoint, SizeOfParentForm, oriIndex, "決定")
                            If ExploreDialog.ShowDialog() = DialogResult.OK Then
                                Construction_disp(Globals.Items.GetPlayerCategoryValue(oriIndex, CharacterStats2.StatusField.Potential))
                                FacilityID = Globals.Trophies.TakeFacilityUse(oriIndex, False)
                                dispStopping(FacilityID)
                                AdjustViewScreen_Bottom(0, True)
                                InitializeNewSelectFunction()
                            End If
                            ExploreDialog.Dispose()
                    End Select
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows trophy lines one at a time in ShadowBox. The text is split on CRLF and each part
    ''' queued. The loop then pumps events every 10 ms and takes the next line whenever the popup is
    ''' hidden. A line with a backslash after its first character shows as a title and a gold second
    ''' part, plays the trophy sound and starts TrophyTimer. Other lines, including the empty one
    ''' after a trailing CRLF, are dropped. The method returns once the queue is empty, while the
    ''' last popup is still showing.
    ''' </summary>
    Private Sub TextDitailShow(ByVal NewName As String)
        Dim temp_string As String
        Dim temp() As String
        Dim newIndex As Integer
        Dim Message As String
        '空なら終了
        If NewName = "" Then
            Exit Sub
        End If
        temp_string = NewName.Replace(vbCrLf, vbNullChar)
        temp = temp_string.Split(vbNullChar)
        For newIndex = 0 To temp.Length - 1
            MsgRingBuff_Trophy.Enqueue(temp(newIndex))
        Next
        Do
            If ShadowBox.Visible = False Then
                Message = CStr(MsgRingBuff_Trophy.Dequeue)
                ' IndexOf > 0 rules out a backslash at position 0 and guarantees at least two
                ' parts for tempMessage(0) and tempMessage(1).
                If Message.IndexOf("\") > 0 Then
                    Globals.Sounds.Play("トロフィ")
                    Dim tempMessage() As String = Message.Split("\"c)
                    BaseTime_Trophy = Now
                    Dim f As New Font("MS UI Gothic", 10.0F)
                    Using g As Graphics = Graphics.FromImage(ShadowBox.Image)
                        g.DrawImage(Globals.Images.GetImage("トロフィ"), 0, 0, New Rectangle(0, 0, 150, 50), GraphicsUnit.Pixel)
                        Helpers.DrawAlignedText(g, tempMessage(0), f, New RectangleF(30, 0, 120, 25), Color.Black, StringAlignment.Center, StringAlignment.Center, False)
                        Helpers.DrawAlignedText(g, tempMessage(1), f, New RectangleF(30, 25, 120, 25), Color.Gold, StringAlignment.Center, StringAlignment.Center, False)
                    End Using
                    With ShadowBox
                        .Refresh()
                        .BringToFront()
                        .Visible = True
                    End With
                    TrophyTimer.Enabled = True
                End If
            End If
            ' DoEvents lets TrophyTimer_Tick run and hide the popup. Without it, the loop would
            ' never see ShadowBox hidden again.
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop Until MsgRingBuff_Trophy.Count = 0
    End Sub

    ''' <summary>
    ''' Runs one menu command by its label, ignoring presses while Disp is hidden or disabled. Both
    ''' detail panels are hidden first, with DoEvents, so they vanish before any modal dialog opens.
    ''' Each case checks its own precondition and shows a message when that fails. Otherwise it
    ''' opens the matching dialog and redraws whatever it may change. Some successes also pass
    ''' trophy results to TextDitailShow.
    ''' </summary>
    Private Sub ExecManageJob(ByVal NewName As String)
        If Disp.Visible = False Then
            Exit Sub
        End If
        If Disp.Enabled = False Then
            Exit Sub
        End If
        Dim listMaterial As ArrayList
        Dim DialogPoint As Point
        Dim WinLeftTop As Point
        Dim SizeOfParentForm As Size
        Dim StringValue As String
        Dim newIndex As Integer
        Dim SlctID As Integer
        WinLeftTop = Disp.PointToScreen(Disp.Bounds.Location)
        SizeOfParentForm = New Size(800, 560)
        DialogPoint = New Point(CInt(WinLeftTop.X + (Globals.Config.ClientSize.Width - SizeOfParentForm.Width) / 2), CInt(WinLeftTop.Y + (Globals.Config.ClientSize.Height - SizeOfParentForm.Height) / 2))
        StringValue = ""
        If infoMonster.Visible Then
            infoMonster.Visible = False
            Application.DoEvents()
        End If
        If infoTower.Visible Then
            infoTower.Visible = False
            Application.DoEvents()
        End If

        Select Case NewName
            Case "フロア建設"
                ' Building needs GetBuildCost to be no more than Money; an equal amount is enough.
                If Globals.Trophies.GetBuildCost() > Globals.Trophies.Money Then
                    ConfirmDialog.ShowMessage(Disp, "建設資金が足りません" & vbCrLf &
                              "必要建設資金 " & Globals.Trophies.GetBuildCost() & vbCrLf &
                              "所持金 " & Globals.Trophies.Money, False)
                Else
                    If ConfirmDialog.ShowMessage(Disp, "建設には金" & Globals.Trophies.GetBuildCost() & "かかります" & vbCrLf &
                              "所持金 " & Globals.Trophies.Money & vbCrLf &
                              "建設しますか？", True) Then
                        ' The cost is passed to AdjustMoney, the same call the weekly charge uses,
                        ' before CreateFacilities. The panorama is then repainted whole rather
                        ' than cell by cell.
                        Globals.Trophies.AdjustMoney(Globals.Trophies.GetBuildCost())
                        Globals.Trophies.CreateFacilities()
                        Globals.Sounds.Play("お金")
                        InitializeNewPanorama()
                        AdjustViewScreen_Bottom(0, True)
                        InitializeNewSelectFunction()
                        Disp.Refresh()
                        TextDitailShow(Globals.Trophies.GetTrophyReward(GameSession.TrophyType.TowerFloor))
                    End If
                End If
            Case "研究"
                ' A research target can be chosen only in week 1, with no current target (id 0)
                ' and HasTrainingCompanion true. Otherwise the message names the current target
                ' when there is one.
                If Globals.Trophies.Week = 1 Then
                    If Globals.Monsters.GetResearchTargetId() = 0 Then
                        If Globals.Monsters.HasTrainingCompanion() Then
                            Dim ResearchDialog As UsagePanel
                            ResearchDialog = New UsagePanel(DialogPoint, SizeOfParentForm, "研究する")
                            ResearchDialog.ShowDialog()
                            ResearchDialog.Dispose()
                        Else
                            ConfirmDialog.ShowMessage(Disp, "", False)
                        End If
                    Else
                        StringValue = "現在、" & Globals.Monsters.GetCompanionName(Globals.Monsters.GetResearchTargetId()) & "を研究しています"
                        ConfirmDialog.ShowMessage(Disp, StringValue, False)
                    End If
                Else
                    StringValue = "研究するマテリアルを指定できるのは、" & vbCrLf & "毎月第一週平日のみです"
                    newIndex = Globals.Monsters.GetResearchTargetId()
                    If newIndex > 0 Then
                        StringValue = StringValue & vbCrLf & Globals.Monsters.GetCompanionName(newIndex) &
                            "を研究しています"
                    End If
                    ConfirmDialog.ShowMessage(Disp, StringValue, False)
                End If

            Case "装備購入"
                ' Buying is refused once the equipment count reaches GetRoomLimit; equality
                ' already blocks it.
                If Globals.Trophies.GetRoomLimit() <= Globals.Monsters.GetEquipmentCount() Then
                    ConfirmDialog.ShowMessage(Disp, "", False)
                Else
                    Dim StoreEquipDialog As PurchaseDialog
                    StoreEquipDialog = New PurchaseDialog(DialogPoint, SizeOfParentForm, "購入")
                    StoreEquipDialog.ShowDialog()
                    StoreEquipDialog.Dispose()
                    InitializeNewSelectFunction()
                    InitializeNewStockDisp()
                    Disp.Refresh()
                End If
            Case "錬金"
                listMaterial = Globals.Monsters.GetEquippedRows()
                If listMaterial.Count = 0 Then
                    ConfirmDialog.ShowMessage(Disp, "", False)
                Else
                    Dim AssembleDialog As AlchemyDialog
                    AssembleDialog = New AlchemyDialog(DialogPoint, SizeOfParentForm, listMaterial, "次へ")
                    If AssembleDialog.ShowDialog() = DialogResult.OK Then
                        InitializeNewSelectFunction()
                        Disp.Refresh()
                    End If
                    AssembleDialog.Dispose()
                End If

            Case "装備売却"
                listMaterial = Globals.Monsters.GetDeployedEquipmentRows()
                If listMaterial.Count = 0 Then
                    ConfirmDialog.ShowMessage(Disp, "", False)
                Else
                    Dim IndependentDialog_Sale As SellPanel
                    IndependentDialog_Sale = New SellPanel(DialogPoint, SizeOfParentForm, listMaterial, "売却")
                    If IndependentDialog_Sale.ShowDialog() = DialogResult.OK Then
                    End If
                    InitializeNewSelectFunction()
                    Disp.Refresh()
                    IndependentDialog_Sale.Dispose()
                End If

            Case "チケット交換"
                Dim IndependentDialog_ExchangeTicket As TicketShopDialog
                IndependentDialog_ExchangeTicket = New TicketShopDialog(DialogPoint, SizeOfParentForm, "交換")
                If IndependentDialog_ExchangeTicket.ShowDialog() = DialogResult.OK Then
                End If
                InitializeNewSelectFunction()
                InitializeNewStockDisp()
                Disp.Refresh()
                TextDitailShow(IndependentDialog_ExchangeTicket.GetResultText())
                IndependentDialog_ExchangeTicket.Dispose()
            Case "コア分析"
                ConfirmDialog.ShowMessage(Disp, "", False)
            Case "モンスター作成"
                listMaterial = Globals.Monsters.GetFacilityEffectRows()
                If listMaterial.Count = 0 Then
                    ConfirmDialog.ShowMessage(Disp, "", False)
                ElseIf Globals.Items.GetPlayerCount() >= 4 Then
                    ConfirmDialog.ShowMessage(Disp, "", False)
                Else
                    Dim cDialogBuff As AppraisalForm
                    cDialogBuff = New AppraisalForm(DialogPoint, SizeOfParentForm, listMaterial, "選択")
                    If cDialogBuff.ShowDialog() = DialogResult.OK Then
                        ' The dialog returns the new monster's id through GetSelectedQuantity. Its
                        ' Potential value selects the panel to redraw, and FindFacilityByUse
                        ' selects its cell.
                        SlctID = cDialogBuff.GetSelectedQuantity()
                        Construction_disp(Globals.Items.GetPlayerCategoryValue(SlctID, CharacterStats2.StatusField.Potential))
                        dispStopping(Globals.Trophies.FindFacilityByUse(SlctID))
                        InitializeNewSelectFunction()
                        InitializeNewStockDisp()
                        Disp.Refresh()
                        TextDitailShow(Globals.Trophies.GetTrophyReward(GameSession.TrophyType.MonstersCreated))
                        TextDitailShow(Globals.Trophies.ClaimTrophy(GameSession.TrophyType.MonstersCreated, Globals.Items.SumEssence()))
                        TextDitailShow(Globals.Trophies.ClaimTrophy(GameSession.TrophyType.TechniquesAcquired, Globals.Items.CountUnlockedSkills()))
                    End If
                    cDialogBuff.Dispose()
                End If
            Case "古文書解読"
                ConfirmDialog.ShowMessage(Disp, "", False)
            Case "アビリティ"
                listMaterial = Globals.Trophies.GetAvailablePerkRows()
                If listMaterial.Count = 0 Then
                    ConfirmDialog.ShowMessage(Disp, "", False)
                Else
                    Dim AbilityDialog As AbilityListForm
                    AbilityDialog = New AbilityListForm(DialogPoint, SizeOfParentForm, listMaterial, "獲得")
                    If AbilityDialog.ShowDialog() = DialogResult.OK Then
                        InitializeNewSelectFunction()
                        Disp.Refresh()
                        TextDitailShow(Globals.Trophies.GetTrophyReward(GameSession.TrophyType.AbilitiesAcquired))
                    End If
                    AbilityDialog.Dispose()
                End If
            Case "情報"
                Dim InfoDialog As TrophyScreen
                InfoDialog = New TrophyScreen(DialogPoint, SizeOfParentForm, "閉じる")
                InfoDialog.ShowDialog()
                InfoDialog.Dispose()
            Case "システム"
                Dim systemDialog As SettingsForm
                systemDialog = New SettingsForm(DialogPoint, SizeOfParentForm, "閉じる")
                If systemDialog.ShowDialog() = DialogResult.OK Then
                    InitializeNewSelectFunction()
                    InitializeNewStockDisp()
                    Disp.Refresh()
                End If
                systemDialog.Dispose()
            Case "セーブ"
                ' Disp is disabled before the event, so menu presses and drops are ignored during
                ' the save or load. ShowMainScreen enables it again.
                Disp.Enabled = False
                RaiseEvent PersistRequested("save")
            Case "ロード"
                Disp.Enabled = False
                RaiseEvent PersistRequested("load")
        End Select
    End Sub

    Private Sub ShowInfomationText(ByVal newMsg As String)
        TextInfomationWin.Text = newMsg
    End Sub

    Private Sub ClearInfomationText()
        TextInfomationWin.Text = ""
    End Sub

    ''' <summary>
    ''' A click ends a press without a drag, so a later MouseMove will not start one.
    ''' </summary>
    Private Sub Stopping_Monster_Click(ByVal sender As Object, ByVal e As EventArgs)
        InitialMousePoint = Point.Empty
    End Sub

    ''' <summary>
    ''' A left press on a slot that holds a monster records the slot and the press point, which
    ''' MouseMove needs to start dragging; Click and MouseUp clear the point again.
    ''' </summary>
    Private Sub Stopping_Monster_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Only the left button can begin a drag; right clicks are handled entirely in
        ' Stopping_Monster_MouseUp.
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim slotIndex As Integer = CInt(CType(sender, PictureBox).Tag)
        If Globals.Items.GetPlayerIdByKey(slotIndex) > 0 Then
            MoveData_MonsterSelect = slotIndex
            InitialMousePoint = e.Location
        End If
    End Sub

    ''' <summary>
    ''' Replaces the system drag cursor with the dragged monster's small icon, marked by the current
    ''' effect. Copy shows it plain, Move adds a ring, and None or anything else adds a cross. The
    ''' drop targets in this class set only Move or None, so the ring or the cross is what appears.
    ''' The monster comes from MoveData_MonsterSelect, set when the drag began.
    ''' </summary>
    Private Sub Stopping_Monster_GiveFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)
        e.UseDefaultCursors = False
        Dim myCursor As Cursor
        Dim myIcon As Icon
        Dim filename As String
        filename = "縮小" & Globals.Items.GetCreatureName(Globals.Items.GetPlayerCategoryValue(Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect), CharacterStats2.StatusField.Rarity))
        If e.Effect = DragDropEffects.Copy Then
            myIcon = ImageIcon(Globals.Images.GetImage(filename), 0)
        ElseIf e.Effect = DragDropEffects.Move Then
            myIcon = ImageIcon(Globals.Images.GetImage(filename), 1)
        ElseIf e.Effect = DragDropEffects.None Then
            myIcon = ImageIcon(Globals.Images.GetImage(filename), 2)
        Else
            myIcon = ImageIcon(Globals.Images.GetImage(filename), 2)
        End If

        myCursor = New Cursor(myIcon.Handle)
        Cursor.Current = myCursor
        DestroyIcon(myIcon.Handle)
    End Sub

    ''' <summary>
    ''' Starts a drag once the pointer moves more than 10 px from the press point on either axis.
    ''' The data is "魔術師の塔:" plus the monster id. DoDragDrop blocks until the drop or cancel, and
    ''' the target handlers run meanwhile. InitialMousePoint is cleared before and after, so one
    ''' press yields at most one drag. Example: after a press at (40,20), moving to (51,20) starts
    ''' the drag, but (50,30) does not.
    ''' </summary>
    Private Sub Stopping_Monster_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim Range As Rectangle
        Dim drag As Integer
        panDisp_Monsters(MoveData_MonsterSelect).Focus()
        If InitialMousePoint.IsEmpty Then
        Else
            drag = 10
            Range = New Rectangle(InitialMousePoint.X - drag, InitialMousePoint.Y - drag, InitialMousePoint.X + drag, InitialMousePoint.Y + drag)
            If e.X < InitialMousePoint.X - drag OrElse e.X > InitialMousePoint.X + drag OrElse e.Y < InitialMousePoint.Y - drag OrElse e.Y > InitialMousePoint.Y + drag Then
                If Me.infoMonster.Visible Then
                    Me.infoMonster.Visible = False
                End If
                MoveData_MonsterSelect = CInt(CType(sender, PictureBox).Tag)
                Dim cur As Cursor
                InitialMousePoint = Point.Empty
                ' All four effects are offered, but the targets in this class choose only Move or
                ' None.
                Dim result As DragDropEffects = panDisp_Monsters(MoveData_MonsterSelect).DoDragDrop("魔術師の塔:" & Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect), DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
                InitialMousePoint = Point.Empty
                MoveData_MonsterSelect = CInt(CType(sender, PictureBox).Tag)
                Dim custom_In_Icon As Icon
                Dim filename As String
                filename = "縮小" & Globals.Items.GetCreatureName(Globals.Items.GetPlayerCategoryValue(Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect), CharacterStats2.StatusField.Rarity))
                custom_In_Icon = ImageIcon(Globals.Images.GetImage(filename), 2)
                cur = New Cursor(custom_In_Icon.Handle)
                Cursor.Current = cur
            End If
        End If
    End Sub

    ''' <summary>
    ''' A right click offers to send the slot's monster back if its status allows it. Stage3 always
    ''' qualifies. Stage1, Stage2, Stage6 and Stage7 qualify when Defense equals Losses, and Stage4
    ''' qualifies when Defense is 99 or equals Losses. Stage0 and Stage5 never do. For Stage4,
    ''' Stage6 and Stage7, the monster is first taken out of its facility and that cell repainted.
    ''' FindFacilityForUse then picks a facility and SetFacilityUses places it there. Its status is
    ''' reset, and its panel, cell and summary are redrawn.
    ''' </summary>
    Private Sub Stopping_Monster_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Any release ends a pending drag.
        InitialMousePoint = Point.Empty
        If e.Button = MouseButtons.Right Then
            Dim baseID As Integer
            Dim SendionbackFlag As Boolean = False
            Dim OrderbackFlag As Boolean = False
            Dim slotIndex As Integer = CInt(CType(sender, PictureBox).Tag)
            baseID = Globals.Items.GetPlayerIdByKey(slotIndex)
            If baseID > 0 Then
                With Globals.Items
                    Select Case .GetSlotStatus(baseID)
                        Case CharacterStats.Phase2.Stage0
                        Case CharacterStats.Phase2.Stage2
                            ' Defense and Losses both come from GetSlotValue; equal values are the
                            ' condition most stages share.
                            If .GetSlotValue(baseID, CharacterStats.StatKind.Defense) = .GetSlotValue(baseID, CharacterStats.StatKind.Losses) Then
                                SendionbackFlag = True
                            End If
                        Case CharacterStats.Phase2.Stage1
                            If .GetSlotValue(baseID, CharacterStats.StatKind.Defense) = .GetSlotValue(baseID, CharacterStats.StatKind.Losses) Then
                                SendionbackFlag = True
                            End If
                        Case CharacterStats.Phase2.Stage3
                            SendionbackFlag = True
                        Case CharacterStats.Phase2.Stage7
                            If .GetSlotValue(baseID, CharacterStats.StatKind.Defense) = .GetSlotValue(baseID, CharacterStats.StatKind.Losses) Then
                                SendionbackFlag = True
                                OrderbackFlag = True
                            End If
                        Case CharacterStats.Phase2.Stage5
                        Case CharacterStats.Phase2.Stage6
                            If .GetSlotValue(baseID, CharacterStats.StatKind.Defense) = .GetSlotValue(baseID, CharacterStats.StatKind.Losses) Then
                                SendionbackFlag = True
                                OrderbackFlag = True
                            End If
                        Case CharacterStats.Phase2.Stage4
                            If .GetSlotValue(baseID, CharacterStats.StatKind.Defense) = 99 Then
                                SendionbackFlag = True
                                OrderbackFlag = True
                            ElseIf .GetSlotValue(baseID, CharacterStats.StatKind.Defense) = .GetSlotValue(baseID, CharacterStats.StatKind.Losses) Then
                                SendionbackFlag = True
                                OrderbackFlag = True
                            End If
                    End Select
                End With
                If SendionbackFlag Then
                    If infoMonster.Visible Then
                        infoMonster.Visible = False
                        Application.DoEvents()
                    End If
                    If infoTower.Visible Then
                        infoTower.Visible = False
                        Application.DoEvents()
                    End If
                    If ConfirmDialog.ShowMessage(Disp, "", True) Then
                        Dim facilityIndex As Integer
                        If OrderbackFlag Then
                            Dim tempFloarID As Integer = Globals.Trophies.TakeFacilityUse(baseID, True)
                            dispStopping(tempFloarID)
                        End If
                        facilityIndex = Globals.Trophies.FindFacilityForUse(baseID)
                        Globals.Trophies.SetFacilityUses(facilityIndex, baseID, True)
                        dispStopping(facilityIndex)
                        Globals.Items.ResetSlotStatus(baseID)
                        Construction_disp(slotIndex)
                        InitializeNewSelectFunction()
                        Disp.Refresh()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills and shows infoMonster for the hovered slot, or hides it when the slot is empty. The
    ''' panel sits left of the slot panel, with its bottom 20 px above the panel's bottom. Equipment
    ''' rows read "装備不可" when the kind is not allowed, "なし" when nothing is equipped, and the item's
    ''' name otherwise. The equipment label handlers test those two texts.
    ''' </summary>
    Private Sub id_Disp_Monster_Enter(ByVal sender As Object, ByVal e As EventArgs)
        MoveData_MonsterSelect = CInt(CType(sender, PictureBox).Tag)
        panDisp_Monsters(MoveData_MonsterSelect).Focus()
        Dim MonsterID As Integer
        MonsterID = Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect)
        If MonsterID > 0 Then
            Dim EquipID As Integer
            Dim ctr As Integer
            With infoMonster
                ' For slot 0 at (551,490), the panel lands at (551-310, 490-(260-50)-20) =
                ' (241,260).
                .Location = New Point(panDisp_Monsters(MoveData_MonsterSelect).Left - .Width, panDisp_Monsters(MoveData_MonsterSelect).Top - (.Height - panDisp_Monsters(MoveData_MonsterSelect).Height) - 20)
                For ctr = 1 To 6
                    ' Aptitude kinds 1 to 6 map to equipment rows 0 to 5, the same Index+1 mapping
                    ' the equipment click handler uses.
                    If Globals.Items.CheckPetFlag(MonsterID, CType(ctr, CharacterStats2.AptitudeKind)) Then
                        EquipID = Globals.Items.GetPetNumeric(MonsterID, CType(ctr, CharacterStats2.AptitudeKind))
                        If EquipID > 0 Then
                            cLine_TowerOwnNamePlateValue(ctr - 1).Text = Globals.Monsters.GetManuscriptName(Globals.Monsters.GetEquipmentStat(EquipID, SaveData.ItemStat.Value))
                        Else
                            cLine_TowerOwnNamePlateValue(ctr - 1).Text = "なし"
                        End If
                    Else
                        cLine_TowerOwnNamePlateValue(ctr - 1).Text = "装備不可"
                    End If
                Next
                For ctr = 0 To 5
                    cLine_TowerAbilityName(ctr).Text = Globals.Items.GetPlayerStatusText(MonsterID, ctr)
                Next
                For ctr = 0 To 7
                    cLine_TowerOwnDataValue(ctr).Text = Globals.Items.GetPetInfo(MonsterID, ctr)
                Next
                For ctr = 1 To 8
                    cLine_TowerParameterValue(ctr - 1).Text = Globals.Items.GetStatDisplay(MonsterID, ctr)
                Next
                .Visible = True
                .BringToFront()
            End With
        Else
            infoMonster.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Leaving a slot does not hide the panel; Timer1_Tick and Disp's MouseEnter do that.
    ''' </summary>
    Private Sub id_Disp_Monster_Leave(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Acts on profile fields 5 and 7 only, the same two that highlight on hover. Field 5 opens a
    ''' food choice unless the monster's status is Stage2, Stage5 or Stage8, and stores the choice
    ''' with SetPetStage. Field 7 shows the battle history when GetPlayerResults has rows. The
    ''' monster is the one in slot MoveData_MonsterSelect, set when the pointer entered that slot.
    ''' </summary>
    Private Sub id_Disp_InfoTower_8f_Detail_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim baseIdx As Integer
        Dim Dialog_LeftupPos As System.Drawing.Point
        Dim Index As Integer = CInt(CType(sender, Label).Tag)
        baseIdx = Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect)
        Dim WinLeftTop As System.Drawing.Point = Disp.PointToScreen(Disp.Bounds.Location)
        Dim Dialog_SizeWin As Size = New Size(800, 560)
        Dialog_LeftupPos = New Point(CInt(WinLeftTop.X + (Globals.Config.ClientSize.Width - Dialog_SizeWin.Width) / 2), CInt(WinLeftTop.Y + (Globals.Config.ClientSize.Height - Dialog_SizeWin.Height) / 2))
        Dim Ok As Integer
        Dim cSelect As ArrayList
        Dim HistoryDialog As BattleHistoryDialog
        Select Case Index
            Case 5
                infoMonster.Visible = False
                If Globals.Items.GetSlotStatus(baseIdx) = CharacterStats.Phase2.Stage2 Then
                    ConfirmDialog.ShowMessage(Disp, "", False)
                ElseIf Globals.Items.GetSlotStatus(baseIdx) = CharacterStats.Phase2.Stage5 Then
                    ConfirmDialog.ShowMessage(Disp, "", False)
                ElseIf Globals.Items.GetSlotStatus(baseIdx) = CharacterStats.Phase2.Stage8 Then
                    ConfirmDialog.ShowMessage(Disp, "", False)
                ElseIf ConfirmDialog.ShowMessage(Disp, Globals.Items.GetPlayerName(baseIdx) & "に与える食事を選択してください", Globals.Items.BuildFoodList(), "えさ", Ok, "ID") Then
                    Globals.Items.SetPetStage(baseIdx, Ok)
                    InitializeNewSelectFunction()
                    Disp.Refresh()
                End If
            Case 7
                infoMonster.Visible = False
                cSelect = Globals.Items.GetPlayerResults(baseIdx)
                If cSelect.Count > 0 Then
                    HistoryDialog = New BattleHistoryDialog(Dialog_LeftupPos, Dialog_SizeWin, cSelect, "閉じる")
                    HistoryDialog.ShowDialog()
                    HistoryDialog.Dispose()
                Else
                    ConfirmDialog.ShowMessage(Disp, "", False)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Only fields 5 and 7 react to hover, matching the fields the click handler acts on.
    ''' </summary>
    Private Sub id_Disp_InfoTower_8f_Detail_Enter(ByVal sender As Object, ByVal e As EventArgs)
        Dim Index As Integer = CInt(CType(sender, Label).Tag)
        Select Case Index
            Case 5, 7
                cLine_TowerOwnDataValue(Index).ForeColor = Color.Gold
        End Select
    End Sub

    Private Sub id_Disp_InfoTower_8f_Detail_leave(ByVal sender As Object, ByVal e As EventArgs)
        Dim Index As Integer = CInt(CType(sender, Label).Tag)
        Select Case Index
            Case 5, 7
                cLine_TowerOwnDataValue(Index).ForeColor = Color.White
        End Select
    End Sub

    ''' <summary>
    ''' Opens the skill list for the slot's monster. A row reading "未修得" does nothing. When
    ''' GetMemberStage(…, 4) is 0, the panel is hidden and a message shown instead.
    ''' </summary>
    Private Sub id_Disp_InfoTower_6f_Detail_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim WinPos As System.Drawing.Point
        Dim SkillInfo As SkillListDialog
        Dim newIndex As Integer = CInt(CType(sender, Label).Tag)
        Dim tempPoint As System.Drawing.Point
        Dim tempSize As System.Drawing.Size
        Dim newName As String = cLine_TowerAbilityName(newIndex).Text
        If newName = "未修得" Then
            Exit Sub
        End If
        If Globals.Items.GetMemberStage(Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect), 4) = 0 Then
            '習得済みのskillがない
            infoMonster.Visible = False
            Application.DoEvents()
            ConfirmDialog.ShowMessage(Disp, "", False)
            Exit Sub
        End If
        tempPoint = Disp.PointToScreen(Disp.Bounds.Location)
        tempSize = New Size(800, 560)
        WinPos = New Point(CInt(tempPoint.X + (Globals.Config.ClientSize.Width - tempSize.Width) / 2), CInt(tempPoint.Y + (Globals.Config.ClientSize.Height - tempSize.Height) / 2))
        SkillInfo = New SkillListDialog(WinPos, tempSize, Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect), "閉じる")
        SkillInfo.ShowDialog()
        SkillInfo.Dispose()
    End Sub

    ''' <summary>
    ''' Hover highlighting skips unlearned rows, so only clickable rows turn gold; the leave handler
    ''' applies the same test.
    ''' </summary>
    Private Sub id_Disp_InfoTower_6f_Detail_Enter(ByVal sender As Object, ByVal e As EventArgs)
        Dim Index As Integer = CInt(CType(sender, Label).Tag)
        Dim newName As String = cLine_TowerAbilityName(Index).Text
        If newName = "未修得" Then
            Exit Sub
        End If
        cLine_TowerAbilityName(Index).ForeColor = Color.Gold
    End Sub

    Private Sub id_Disp_InfoTower_6f_Detail_leave(ByVal sender As Object, ByVal e As EventArgs)
        Dim Index As Integer = CInt(CType(sender, Label).Tag)
        Dim newName As String = cLine_TowerAbilityName(Index).Text
        If newName = "未修得" Then
            Exit Sub
        End If
        cLine_TowerAbilityName(Index).ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' Changes one equipment row of the slot's monster; rows reading "装備不可" are ignored. Both
    ''' buttons are refused with a message when the status is Stage8 or Stage2. Left opens the equip
    ''' dialog with items filtered for kind Index+1, or shows a message when none fit. Right
    ''' unequips by setting the kind's value to 0 and the label to "なし". A left click hides the
    ''' panel before the dialog, so the next hover refills it with the result.
    ''' </summary>
    Private Sub id_Disp_InfoTower_3f_Detail_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim DurintTurn As Boolean
        Dim Index As Integer = CInt(CType(sender, Label).Tag)
        Dim StorageList As ArrayList
        Dim Win_LeftUp As System.Drawing.Point
        Dim tempPoint As System.Drawing.Point
        Dim tempSize As System.Drawing.Size
        Dim Win_selectEquip As ItemEquipDialog
        Dim oldItemName As String = cLine_TowerOwnNamePlateValue(Index).Text
        If oldItemName = "装備不可" Then
            Exit Sub
        End If
        ' DurintTurn starts True and is cleared by either blocking status; the dialog path runs
        ' only while it stays True.
        DurintTurn = True
        If e.Button = MouseButtons.Left Then
            infoMonster.Visible = False
            Application.DoEvents()
            If Globals.Items.GetSlotStatus(Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect)) = CharacterStats.Phase2.Stage8 Then
                DurintTurn = False
                ConfirmDialog.ShowMessage(Disp, "", False)
            ElseIf Globals.Items.GetSlotStatus(Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect)) = CharacterStats.Phase2.Stage2 Then
                DurintTurn = False
                ConfirmDialog.ShowMessage(Disp, "", False)
            End If
            If DurintTurn Then
                StorageList = Globals.Monsters.GetEquipmentRowsByFilter(Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect), CType(Index + 1, CharacterStats2.AptitudeKind))
                tempPoint = Disp.PointToScreen(Disp.Bounds.Location)
                tempSize = New Size(800, 560)
                Win_LeftUp = New Point(CInt(tempPoint.X + (Globals.Config.ClientSize.Width - tempSize.Width) / 2), CInt(tempPoint.Y + (Globals.Config.ClientSize.Height - tempSize.Height) / 2))
                If StorageList.Count > 0 Then
                    Win_selectEquip = New ItemEquipDialog(Win_LeftUp, tempSize, Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect), CType(Index + 1, CharacterStats2.AptitudeKind), StorageList, "装備")
                    If Win_selectEquip.ShowDialog() = DialogResult.OK Then
                    End If
                    Win_selectEquip.Dispose()
                Else
                    ConfirmDialog.ShowMessage(Disp, "", False)
                End If
            End If
        ElseIf e.Button = MouseButtons.Right Then
            If Globals.Items.GetSlotStatus(Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect)) = CharacterStats.Phase2.Stage8 Then
                infoMonster.Visible = False
                Application.DoEvents()
                ConfirmDialog.ShowMessage(Disp, "", False)
            ElseIf Globals.Items.GetSlotStatus(Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect)) = CharacterStats.Phase2.Stage2 Then
                infoMonster.Visible = False
                Application.DoEvents()
                ConfirmDialog.ShowMessage(Disp, "", False)
            Else
                Globals.Items.SetPetNumeric(Globals.Items.GetPlayerIdByKey(MoveData_MonsterSelect), CType(Index + 1, CharacterStats2.AptitudeKind), 0)
                cLine_TowerOwnNamePlateValue(Index).Text = "なし"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same "装備不可" test as the click handler, so disallowed rows never highlight.
    ''' </summary>
    Private Sub id_Disp_InfoTower_3f_Detail_Enter(ByVal sender As Object, ByVal e As EventArgs)
        Dim Index As Integer = CInt(CType(sender, Label).Tag)
        Dim oldItemName As String = cLine_TowerOwnNamePlateValue(Index).Text
        If oldItemName = "装備不可" Then
            Exit Sub
        End If
        cLine_TowerOwnNamePlateValue(Index).ForeColor = Color.Gold
    End Sub

    Private Sub id_Disp_InfoTower_3f_Detail_leave(ByVal sender As Object, ByVal e As EventArgs)
        Dim Index As Integer = CInt(CType(sender, Label).Tag)
        Dim oldItemName As String = cLine_TowerOwnNamePlateValue(Index).Text
        If oldItemName = "装備不可" Then
            Exit Sub
        End If
        cLine_TowerOwnNamePlateValue(Index).ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' Places a dragged monster in the cell last accepted by DragOver. What happens depends on that
    ''' cell's Water material stat. 1 and 16 accept at once with target True, and 2 accepts with
    ''' target False. 3 opens a training dialog, and 4 and 5 open entry dialogs when their row lists
    ''' are not empty. On acceptance the monster leaves its old facility and is set into the new one
    ''' with the same target flag. Both cells, the view, its panel and the summary are then redrawn.
    ''' </summary>
    Private Sub Id_Tower_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Tower.DragDrop
        If e.Data.GetDataPresent(GetType(System.String)) Then
            Dim NewBtnID As String = CStr(e.Data.GetData(GetType(System.String)))
            If NewBtnID.StartsWith("魔術師の塔:") Then
                Dim temp() As String
                Dim oriIndex As Integer
                Dim StorageList As ArrayList
                Dim target As Boolean
                Dim result As Boolean
                Dim DialogPoint As Point
                Dim WinLeftTop As Point
                Dim SizeOfParentForm As Size
                Dim FacilityID As Integer
                Dim TrainDialog As TrainingDialog
                Dim EntryDialog As TournamentWindow
                Dim LessonDialog As DojoWindow
                Dim oldFacilityID As Integer
                temp = NewBtnID.Split(":"c)
                oriIndex = CInt(temp(1))
                ' The drop point is not hit-tested again; the cell comes from the last DragOver
                ' call.
                FacilityID = Globals.Trophies.FindFacilityId(px_dropTower, py_dropTower)
                result = False
                target = False
                WinLeftTop = Disp.PointToScreen(Disp.Bounds.Location)
                SizeOfParentForm = New Size(800, 560)
                DialogPoint = New Point(CInt(WinLeftTop.X + (Globals.Config.ClientSize.Width - SizeOfParentForm.Width) / 2), CInt(WinLeftTop.Y + (Globals.Config.ClientSize.Height - SizeOfParentForm.Height) / 2))
                Select Case Globals.Trophies.GetMaterialStatForKind(px_dropTower, py_dropTower, MaterialInfo.Element.Water)
                    Case 1, 16
                        result = True
                        target = True
                    Case 2
                        result = True
                    Case 3
                        TrainDialog = New TrainingDialog(DialogPoint, SizeOfParentForm, FacilityID, oriIndex, "設定")
                        If TrainDialog.ShowDialog() = DialogResult.OK Then
                            result = True
                        End If
                        TrainDialog.Dispose()
                    Case 4
                        StorageList = Globals.Items.BuildItemRows(oriIndex, FacilityID)
                        If StorageList.Count > 0 Then
                            EntryDialog = New TournamentWindow(DialogPoint, SizeOfParentForm, oriIndex, FacilityID, StorageList, "決定")
                            If EntryDialog.ShowDialog() = DialogResult.OK Then
                                result = True
                            End If
                            EntryDialog.Dispose()
                        Else
                            ConfirmDialog.ShowMessage(Disp, "", False)
                        End If
                    Case 5
                        StorageList = Globals.Items.BuildExtendedItemRows(oriIndex, FacilityID)
                        If StorageList.Count > 0 Then
                            LessonDialog = New DojoWindow(DialogPoint, SizeOfParentForm, oriIndex, FacilityID, StorageList, "決定")
                            If LessonDialog.ShowDialog() = DialogResult.OK Then
                                result = True
                            End If
                            LessonDialog.Dispose()
                        Else
                            ConfirmDialog.ShowMessage(Disp, "", False)
                        End If
                End Select
                If result Then
                    ' The old facility is released before the new use is set, and both cells are
                    ' repainted afterwards, so the move shows in both places.
                    oldFacilityID = Globals.Trophies.TakeFacilityUse(oriIndex, target)
                    Globals.Trophies.SetFacilityUses(FacilityID, oriIndex, target)
                    dispStopping(oldFacilityID)
                    dispStopping(FacilityID)
                    AdjustViewScreen_Bottom(0, True)
                    Construction_disp(Globals.Items.GetPlayerCategoryValue(oriIndex, CharacterStats2.StatusField.Potential))
                    InitializeNewSelectFunction()
                    Disp.Refresh()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on each drag move over the tower view, handling edge scrolling first and then judging
    ''' the cell under the pointer. Drag coordinates are in screen space, so they go through
    ''' PointToClient, and SelectF is added before hit-testing. A cell qualifies only if nobody
    ''' occupies it and it has a material. A Stage0 monster may then enter cells whose Water stat is
    ''' 1, 3, 4 or 5, and a Stage5 monster cells with 2. Both also require the Fire stat to be 0 or
    ''' equal the creature's Strength stat. Cells with 16 accept either status.
    ''' </summary>
    Private Sub Id_Tower_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Tower.DragOver
        Dim SpaceNumb As Integer
        Dim FloarNumb As Integer
        Dim creitaPoint As Point
        Dim matAffinity As Integer
        Dim amount As Integer = 40
        If e.Data.GetDataPresent(GetType(System.String)) Then
            Dim m2 As String = CStr(e.Data.GetData(GetType(System.String)))
            If m2.StartsWith("魔術師の塔:") Then
                Dim temp() As String
                Dim oriIndex As Integer
                Dim CursorPositionClient As Point
                Dim idleFlag As Boolean
                Dim MaterialID As Integer
                Dim FacilityID As Integer
                Dim restFlag As Boolean
                temp = m2.Split(":"c)
                oriIndex = CInt(temp(1))
                creitaPoint.X = e.X
                creitaPoint.Y = e.Y
                CursorPositionClient = Tower.PointToClient(creitaPoint)
                ' Coming within 40 px of the top or bottom starts MoveTimer with direction 1 (up)
                ' or 2 (down). Once the timer is running, it stops and MoveCounter restarts from 0
                ' in three cases. For direction 1, the pointer moves back more than 60 px from the
                ' top. For direction 2, it moves above the bottom band. In either direction, it
                ' comes within 2 px of any edge.
                If MoveTimer.Enabled = False Then
                    If CursorPositionClient.Y < amount OrElse Tower.Height - amount < CursorPositionClient.Y Then
                        MoveTimer.Enabled = True
                        If CursorPositionClient.Y < amount Then
                            MoveDirection = 1
                        Else
                            MoveDirection = 2
                        End If
                    End If
                ElseIf CursorPositionClient.Y > amount + 20 AndAlso MoveDirection = 1 Then
                    MoveTimer.Enabled = False
                    MoveCounter = 0
                ElseIf Tower.Height - amount > CursorPositionClient.Y AndAlso MoveDirection = 2 Then
                    MoveTimer.Enabled = False
                    MoveCounter = 0
                ElseIf CursorPositionClient.X <= 2 OrElse CursorPositionClient.X >= Tower.Width - 2 Then
                    MoveTimer.Enabled = False
                    MoveCounter = 0
                ElseIf CursorPositionClient.Y <= 2 OrElse CursorPositionClient.Y >= Tower.Height - 2 Then
                    MoveTimer.Enabled = False
                    MoveCounter = 0
                End If
                getpositionTower(CursorPositionClient.X, CursorPositionClient.Y + SelectF, FloarNumb, SpaceNumb)
                If FloarNumb > 0 AndAlso SpaceNumb > 0 Then
                    FacilityID = Globals.Trophies.FindFacilityId(FloarNumb, SpaceNumb)
                    MaterialID = Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Combat)
                    idleFlag = False
                    restFlag = False
                    If Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Support) = 0 AndAlso MaterialID > 0 Then
                        Select Case Globals.Items.GetSlotStatus(oriIndex)
                            Case CharacterStats.Phase2.Stage0
                                idleFlag = True
                            Case CharacterStats.Phase2.Stage5
                                restFlag = True
                        End Select
                        matAffinity = Globals.Trophies.GetMaterialStat(MaterialID, MaterialInfo.Element.Fire)
                        If idleFlag Then
                            Select Case Globals.Trophies.GetMaterialStat(MaterialID, MaterialInfo.Element.Water)
                                Case 1, 3, 4, 5
                                    If matAffinity = 0 OrElse matAffinity = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(oriIndex, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength) Then
                                        e.Effect = DragDropEffects.Move
                                    Else
                                        e.Effect = DragDropEffects.None
                                    End If
                                Case 16
                                    e.Effect = DragDropEffects.Move
                                Case Else
                                    e.Effect = DragDropEffects.None
                            End Select
                        ElseIf restFlag Then
                            Select Case Globals.Trophies.GetMaterialStat(MaterialID, MaterialInfo.Element.Water)
                                Case 2
                                    If matAffinity = 0 OrElse matAffinity = Globals.Items.GetCreatureStat(Globals.Items.GetPlayerCategoryValue(oriIndex, CharacterStats2.StatusField.Rarity), CharacterStats3.StatKind.Strength) Then
                                        e.Effect = DragDropEffects.Move
                                    Else
                                        e.Effect = DragDropEffects.None
                                    End If
                                Case 16
                                    e.Effect = DragDropEffects.Move
                                Case Else
                                    e.Effect = DragDropEffects.None
                            End Select
                        End If
                        ' The candidate cell is remembered even when the effect is None. A drop
                        ' fires only after an accepting DragOver, which is then the call that
                        ' stored the cell.
                        px_dropTower = FloarNumb
                        py_dropTower = SpaceNumb
                    Else
                        e.Effect = DragDropEffects.None
                    End If
                Else
                    e.Effect = DragDropEffects.None
                End If
            Else
                e.Effect = DragDropEffects.None
            End If
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Acts on the cell from the last MouseMove, doing nothing off the tower or for a missing
    ''' facility. A right click demolishes a built cell unless it is occupied or on floor 1. Ids 41
    ''' and 42 also need the matching room limit minus current stock to reach their base limit. A
    ''' left click on an empty cell opens the build dialog, and ids 31 to 35 open a research dialog.
    ''' For ids 11 to 15 with an occupant, Defense 99 opens training; any other Defense value is
    ''' reported as weeks left.
    ''' </summary>
    Private Sub Id_Tower_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Tower.MouseClick
        Dim result As Boolean
        Dim DialogPoint As Point
        Dim WinLeftTop As Point
        Dim SizeOfParentForm As Size
        Dim FacilityID As Integer = Globals.Trophies.FindFacilityId(px_selectTower0, py_selectTower)
        WinLeftTop = Disp.PointToScreen(Disp.Bounds.Location)
        SizeOfParentForm = New Size(800, 560)
        DialogPoint = New Point(CInt(WinLeftTop.X + (Globals.Config.ClientSize.Width - SizeOfParentForm.Width) / 2), CInt(WinLeftTop.Y + (Globals.Config.ClientSize.Height - SizeOfParentForm.Height) / 2))
        result = False
        Dim MaterialID As Integer
        Dim SettingDialog As FacilityWindow
        Dim ResearchDialog As MaterialResearchDialog
        Dim TrainDialog As TrainingDialog
        If px_selectTower0 > 0 AndAlso py_selectTower > 0 AndAlso FacilityID > 0 Then
            MaterialID = Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Combat)
            If e.Button = MouseButtons.Right Then
                If MaterialID > 0 Then
                    If Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Support) > 0 Then
                        ConfirmDialog.ShowMessage(Disp, Globals.Items.GetPlayerName(Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Support)) & "が利用しているので解体できません", False)
                    ElseIf px_selectTower0 = 1 Then
                        ConfirmDialog.ShowMessage(Disp, "", False)
                    Else
                        Select Case MaterialID
                            Case 41
                                ' Example: a room limit of 30, 25 items and a base limit of 10
                                ' leave 5, which is below 10. Demolition is refused, and the
                                ' message asks to sell 25-(30-10)=5.
                                If Globals.Trophies.GetRoomLimit() - Globals.Monsters.GetEquipmentCount() >= Globals.Trophies.GetBaseLimitSmall() Then
                                    result = True
                                Else
                                    ConfirmDialog.ShowMessage(Disp, "保管できない装備アイテムがでるため、陳列棚を解体できません" & vbCrLf & (Globals.Monsters.GetEquipmentCount() - (Globals.Trophies.GetRoomLimit() - Globals.Trophies.GetBaseLimitSmall())) & "個、売却してください", False)
                                End If
                            Case 42
                                If Globals.Trophies.GetRoomLimitLarge() - Globals.Monsters.GetTotalCompanionCount() >= Globals.Trophies.GetBaseLimitLarge() Then
                                    result = True
                                Else
                                    ConfirmDialog.ShowMessage(Disp, "保管できないマテリアルがでるため、倉庫を解体できません" & vbCrLf & (Globals.Monsters.GetTotalCompanionCount() - (Globals.Trophies.GetRoomLimitLarge() - Globals.Trophies.GetBaseLimitLarge())) & "個、研究や錬金などで減らしてください", False)
                                End If
                            Case Else
                                result = True
                        End Select
                        ' AndAlso keeps the confirmation from showing when a capacity check has
                        ' already failed.
                        If result AndAlso ConfirmDialog.ShowMessage(Disp, Globals.Trophies.GetMaterialName(MaterialID) & "を解体しますか？", True) Then
                            ' The facility is reset and its production completed before the cell
                            ' is repainted.
                            Globals.Trophies.ResetFacility(FacilityID)
                            Globals.Monsters.CompleteProduction(FacilityID)
                            dispStopping(FacilityID)
                            AdjustViewScreen_Bottom(0, True)
                            InitializeNewStockDisp()
                            InitializeNewSelectFunction()
                            Disp.Refresh()
                        End If
                    End If
                End If
            ElseIf e.Button = MouseButtons.Left Then
                If MaterialID = 0 Then
                    SettingDialog = New FacilityWindow(DialogPoint, SizeOfParentForm, FacilityID, "設置")
                    If SettingDialog.ShowDialog() = DialogResult.OK Then
                        dispStopping(FacilityID)
                        AdjustViewScreen_Bottom(0, True)
                        InitializeNewStockDisp()
                        InitializeNewSelectFunction()
                        Disp.Refresh()
                    End If
                    SettingDialog.Dispose()
                Else
                    Select Case MaterialID
                        Case 31 To 35
                            ResearchDialog = New MaterialResearchDialog(DialogPoint, SizeOfParentForm, FacilityID, "閉じる")
                            ResearchDialog.ShowDialog()
                            InitializeNewStockDisp()
                            InitializeNewSelectFunction()
                            Disp.Refresh()
                            ResearchDialog.Dispose()
                        Case 11 To 15
                            If Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Support) > 0 Then
                                If Globals.Items.GetSlotValue(Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Support), CharacterStats.StatKind.Defense) = 99 Then
                                    TrainDialog = New TrainingDialog(DialogPoint, SizeOfParentForm, FacilityID, Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Support), "設定")
                                    If TrainDialog.ShowDialog() = DialogResult.OK Then
                                        Construction_disp(Globals.Items.GetPlayerCategoryValue(Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Support), CharacterStats2.StatusField.Potential))
                                    End If
                                    TrainDialog.Dispose()
                                    InitializeNewSelectFunction()
                                    Disp.Refresh()
                                Else
                                    ConfirmDialog.ShowMessage(Disp, "訓練中です(あと" & Globals.Items.GetSlotValue(Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Support), CharacterStats.StatKind.Defense) & "週)", False)
                                End If
                            End If
                    End Select
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entering the tower hides the monster panel and takes focus, so wheel events reach this view.
    ''' </summary>
    Private Sub Id_Tower_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tower.MouseEnter
        infoMonster.Visible = False
        Tower.Focus()
    End Sub

    ''' <summary>
    ''' Resetting the hover cell to 0,0 makes the next MouseMove redraw. The view is recopied to
    ''' remove the red box, and edge scrolling stops.
    ''' </summary>
    Private Sub Id_Tower_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tower.MouseLeave
        px_selectTower0 = 0
        py_selectTower = 0
        InitializeNewDisp()
        Tower.Refresh()
        infoTower.Visible = False
        MoveTimer.Enabled = False
        MoveCounter = 0
    End Sub

    ''' <summary>
    ''' Converts a point in bitmap coordinates to floor and cell numbers, with 0 meaning none. Floor
    ''' is (2376-y)\90+1, set to 0 above the last built floor. Cell is (x-25)\70+1 when x is within
    ''' 25..374 and the point lies 10 to 80 px below the floor's top. Example: (100,2326) gives
    ''' floor 1, cell 2 and offset 40, so it is a hit. y 2290 gives offset 4, so the cell is 0.
    ''' </summary>
    Private Sub getpositionTower(ByVal x As Integer, ByVal y As Integer, ByRef FloarIndex As Integer, ByRef SpaceNumb As Integer)
        FloarIndex = (PictureInfoTower.Height - y) \ 90 + 1
        If FloarIndex > Globals.Trophies.GetFloorCount() Then
            FloarIndex = 0
        End If
        If x < 25 OrElse x > 374 Then
            SpaceNumb = 0
        Else
            SpaceNumb = (x - 25) \ 70 + 1
            Dim offsetY As Integer = y - (PictureInfoTower.Height - FloarIndex * 90)
            If offsetY < 10 OrElse offsetY > 80 Then
                SpaceNumb = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints infoTower for a floor or a cell. A cell without material, or a floor with no cell
    ''' given, lists the five element levels from CountFacilitySlots. A built cell shows its name
    ''' with the level for its Fire stat and its upkeep. When its Water stat is 8, it also shows
    ''' production text and the reservation count. Nothing is drawn when both arguments are 0.
    ''' </summary>
    Private Sub DrawInfoTower(ByVal FloarIndex As Integer, ByVal SpaceNumb As Integer)
        Dim reserveCount As Integer
        Dim f As New Font("MS UI Gothic", 10.0F)
        Dim MaterialID As Integer
        Dim FacilityID As Integer
        Dim ctr As Integer
        Dim discount As Integer
        Dim upkeep As Integer
        Dim productText As String
        If SpaceNumb > 0 Then
            FacilityID = Globals.Trophies.FindFacilityId(FloarIndex, SpaceNumb)
            MaterialID = Globals.Trophies.GetFacilityStat(FacilityID, SessionData.ActionType.Combat)
            Using g As Graphics = Graphics.FromImage(infoTower.Image)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.DrawImage(Globals.Images.GetImage("塔詳細情報"), 0, 0, New Rectangle(0, 0, 150, 150), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, FloarIndex & "階", f, New RectangleF(0, 0, infoTower.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                If MaterialID = 0 Then
                    For ctr = 0 To 4
                        Helpers.DrawAlignedText(g, Globals.Monsters.GetElementName(ctr) & "Lv" & Globals.Trophies.CountFacilitySlots(FloarIndex, ctr), f, New RectangleF(0, 20 + ctr * 20, infoTower.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Next
                Else
                    upkeep = Globals.Trophies.GetMaterialStat(MaterialID, MaterialInfo.Element.Thunder)
                    discount = Globals.Trophies.SumPerkValues(ItemRecord.Grade.Grade6)
                    If discount > 0 Then
                        ' Upkeep comes from the Thunder stat, reduced by the Grade6 perk
                        ' percentage and truncated. Example: 33 with a 20 percent discount gives
                        ' Fix(26.4) = 26.
                        upkeep = Fix(upkeep * ((100 - discount) / 100))
                    End If
                    Helpers.DrawAlignedText(g, Globals.Trophies.GetMaterialName(MaterialID) & " Lv" & Globals.Trophies.CountFacilitySlots(FloarIndex, Globals.Trophies.GetMaterialStat(MaterialID, MaterialInfo.Element.Fire)), f, New RectangleF(0, 20, infoTower.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                    Helpers.DrawAlignedText(g, "維持費 " & upkeep, f, New RectangleF(0, 40, infoTower.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                    If Globals.Trophies.GetMaterialStat(MaterialID, MaterialInfo.Element.Water) = 8 Then
                        productText = ""
                        If Globals.Monsters.HasProduction(FacilityID) Then
                            Globals.Monsters.GetProductionStatus(FacilityID, productText, reserveCount)
                            Helpers.DrawAlignedText(g, productText, f, New RectangleF(0, 60, infoTower.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                            Helpers.DrawAlignedText(g, "予約数 " & reserveCount, f, New RectangleF(0, 80, infoTower.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                        Else
                            Helpers.DrawAlignedText(g, "作成していません", f, New RectangleF(0, 60, infoTower.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                        End If
                    End If
                End If
            End Using
        ElseIf FloarIndex > 0 Then
            Using g As Graphics = Graphics.FromImage(infoTower.Image)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.DrawImage(Globals.Images.GetImage("塔詳細情報"), 0, 0, New Rectangle(0, 0, 150, 150), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, FloarIndex & "階", f, New RectangleF(0, 0, infoTower.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                For ctr = 0 To 4
                    Helpers.DrawAlignedText(g, Globals.Monsters.GetElementName(ctr) & "Lv" & Globals.Trophies.CountFacilitySlots(FloarIndex, ctr), f, New RectangleF(0, 20 + ctr * 20, infoTower.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Next
            End Using
        End If
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Tracks the hovered cell. When floor or cell changes, the view is recopied and a red box
    ''' drawn on a valid cell. infoTower is then redrawn and placed just left of the view, or hidden
    ''' when the pointer is off the floors. Its y, (26-f)*90-SelectF+45, is the floor's top in the
    ''' view plus 9 px. That puts it 4 px below the floor's top on Disp, since Tower sits at y 5.
    ''' </summary>
    Private Sub Id_Tower_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Tower.MouseMove
        Dim SpaceNumb As Integer
        Dim FloarIndex As Integer
        getpositionTower(e.X, e.Y + SelectF, FloarIndex, SpaceNumb)
        If FloarIndex = px_selectTower0 AndAlso SpaceNumb = py_selectTower Then
            Exit Sub
        End If
        InitializeNewDisp()
        If FloarIndex > 0 AndAlso SpaceNumb > 0 Then
            Using emphasisDraw As Graphics = Graphics.FromImage(Tower.Image)
                Dim redPen As Pen = New Pen(Brushes.Red, 1.0F)
                ' y is the cell top in view coordinates: the bitmap top 2376-90f+10 minus the
                ' scroll offset.
                Dim y As Integer = Me.PictureInfoTower.Height - SelectF - FloarIndex * 90 + 10
                emphasisDraw.DrawRectangle(redPen, New Rectangle(25 + (SpaceNumb - 1) * 70, y, 70, 70))
            End Using
        End If
        DrawInfoTower(FloarIndex, SpaceNumb)
        If FloarIndex > 0 Then
            With infoTower
                .Location = New Point(Tower.Left - .Width, (26 - FloarIndex) * 90 - SelectF + 45)
                .Refresh()
                .Visible = True
                .BringToFront()
            End With
        Else
            infoTower.Visible = False
        End If
        Tower.Refresh()
        px_selectTower0 = FloarIndex
        py_selectTower = SpaceNumb
    End Sub

    ''' <summary>
    ''' Scrolls 10 px per wheel event, down toward floor 1 for a negative Delta. It then redoes the
    ''' hover work every time, because the content under a still pointer has moved.
    ''' </summary>
    Private Sub Id_Tower_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Tower.MouseWheel
        Dim SpaceNumb As Integer
        Dim Delta As Integer
        If e.Delta < 0 Then
            Delta = 10
        Else
            Delta = -10
        End If
        AdjustViewScreen_Bottom(Delta, False)
        Dim FloarIndex As Integer
        getpositionTower(e.X, e.Y + SelectF, FloarIndex, SpaceNumb)
        InitializeNewDisp()
        If FloarIndex > 0 AndAlso SpaceNumb > 0 Then
            Using emphasisDraw As Graphics = Graphics.FromImage(Tower.Image)
                Dim redPen As Pen = New Pen(Brushes.Red, 1.0F)
                Dim y As Integer = Me.PictureInfoTower.Height - SelectF - FloarIndex * 90 + 10
                emphasisDraw.DrawRectangle(redPen, New Rectangle(25 + (SpaceNumb - 1) * 70, y, 70, 70))
            End Using
        End If
        If FloarIndex > 0 Then
            DrawInfoTower(FloarIndex, SpaceNumb)
            With infoTower
                .Location = New Point(Tower.Left - .Width, (26 - FloarIndex) * 90 - SelectF + 45)
                .Refresh()
                .Visible = True
                .BringToFront()
            End With
        Else
            infoTower.Visible = False
        End If
        Tower.Refresh()
        px_selectTower0 = FloarIndex
        py_selectTower = SpaceNumb
    End Sub

    ''' <summary>
    ''' Centers the view on the clicked minimap point. y is scaled by 2376/594 = 4 and half the view
    ''' height, 240, is subtracted. Example: y 300 gives 1200-240 = 960. Points in the top 240
    ''' bitmap px snap to 0. The bottom clamp to 2136 is finished by AdjustViewScreen_Bottom's 1896
    ''' limit.
    ''' </summary>
    Private Sub Id_Panorama_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panorama.MouseClick
        Dim scaling As Integer = CInt(e.Y * (PictureInfoTower.Height / Panorama.Height))
        If scaling > PictureInfoTower.Height - Tower.Height \ 2 Then
            scaling = PictureInfoTower.Height - Tower.Height \ 2
        ElseIf scaling < Tower.Height \ 2 Then
            scaling = 0
        Else
            scaling = scaling - Tower.Height \ 2
        End If
        SelectF = scaling
        AdjustViewScreen_Bottom(0, True)
    End Sub

    Private Sub Id_Panorama_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Panorama.MouseEnter
        Panorama.Focus()
        infoTower.Visible = False
    End Sub

    ''' <summary>
    ''' Uses the same 10 px step as the tower view, without hover handling.
    ''' </summary>
    Private Sub Id_Panorama_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panorama.MouseWheel
        Dim Delta As Integer
        If e.Delta < 0 Then
            Delta = 10
        Else
            Delta = -10
        End If
        AdjustViewScreen_Bottom(Delta, False)
    End Sub

    ''' <summary>
    ''' A drop on the bare backdrop is refused.
    ''' </summary>
    Private Sub Id_Disp_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Disp.DragDrop
        e.Effect = DragDropEffects.None
    End Sub

    ''' <summary>
    ''' Clearing the flag ends the wait loop cTurn_Pressed enters after raising ModalRequested.
    ''' </summary>
    Public Sub ResumeFromTrophy()
        flagWaitTrohyState = False
        Disp.BringToFront()
    End Sub

    ''' <summary>
    ''' Shows one message in cReport, pauses 100 ms so lines appear one by one, and appends it to
    ''' WorkingMsg. Empty strings are skipped, so callers can pass results that may be empty.
    ''' </summary>
    Private Sub HelpMessage_AutoSave(ByVal NewMsg As String)
        If NewMsg <> "" Then
            cReport.SetText(NewMsg)
            System.Threading.Thread.Sleep(100)
            WorkingMsg = Helpers.AppendLine(WorkingMsg, NewMsg)
        End If
    End Sub

    ''' <summary>
    ''' Runs one week. It locks the screen, swaps in cReport, and advances research, decipherment
    ''' and crafting. It then processes slots 0 to 3 in order. A monster entered in a tournament
    ''' fights it, and any other advances its job; each may then level up or return to its core.
    ''' After the loop it checks the turn limit and whether Money covers the weekly cost. If both
    ''' pass, it charges the cost, advances the turn and re-enables the screen; otherwise it ends
    ''' the game.
    ''' </summary>
    Private Sub cTurn_Pressed() Handles cTurn.Pressed
        Dim loseRound As Integer
        Dim searchCount As Integer
        ' The button stays disabled until one of the three endings below sets InteractionEnabled
        ' back.
        cTurn.InteractionEnabled = False
        If Disp.Visible Then
            If Disp.Enabled = False Then
                Exit Sub
            End If
            If infoMonster.Visible Then
                infoMonster.Visible = False
            End If
            If infoTower.Visible Then
                infoTower.Visible = False
            End If
            ' DoEvents lets the hidden panels disappear from the screen before the long run
            ' starts.
            Application.DoEvents()
            Disp.Enabled = False
            WorkingMsg = ""
            cReport.Clear()
            cReport.Visible = True
            cLog.Visible = False

            Dim gainExp As Integer
            Dim battled As Boolean
            Dim colorTag As String
            Dim wonTournament As Boolean
            Dim DialogPoint As Point
            Dim stayIndex As Integer
            Dim facilityIndex As Integer
            Dim WinLeftTop As Point
            Dim SizeOfParentForm As Size
            Dim decipherMsg As String
            Dim trophyMsg As String
            Dim MonsterID As Integer
            Dim resultText As String
            Dim slot As Integer
            Dim TournamentID As Integer
            Dim TournamentGrade As Integer
            Dim Enemy As Formation
            Dim Opponents() As Integer
            Dim PlayerTeam As Formation
            Dim BattleDialog As BattleForm2
            Dim round As Integer
            Dim IsWon As Boolean
            Dim unit As Integer
            Dim rankText As String
            Dim injuryRate As Integer
            Dim injuryWeeks As Integer
            Dim n As Integer
            Dim searchParts() As String
            Dim searchRows As ArrayList
            Dim searchRow As SortableRow
            Dim unitCost As Integer
            Dim searchMsg As String
            Dim partyCount As Integer
            Dim forgetDialog As SkillForgetDialog
            Dim IsReplace As Boolean
            Dim birthdayID As Integer
            Dim memberID As Integer

            WinLeftTop = Disp.PointToScreen(Disp.Bounds.Location)
            SizeOfParentForm = New Size(800, 560)
            DialogPoint = New Point(CInt(WinLeftTop.X + (Globals.Config.ClientSize.Width - SizeOfParentForm.Width) / 2), CInt(WinLeftTop.Y + (Globals.Config.ClientSize.Height - SizeOfParentForm.Height) / 2))
            trophyMsg = ""
            colorTag = "<color=#bfbfdf>"
            wonTournament = False
            HelpMessage_AutoSave(Globals.Monsters.ProgressResearch())
            ' In week 4, research progress is reset and a message says a material can be
            ' researched.
            If Globals.Trophies.Week = 4 Then
                Globals.Monsters.ResetResearchProgress()
                HelpMessage_AutoSave("<color=#ff69b4>マテリアル</color>の研究ができます")
            End If
            TextDitailShow(Globals.Trophies.ClaimTrophy(GameSession.TrophyType.MaterialsResearched, Globals.Monsters.CountMaxLevelCompanions()))
            decipherMsg = ""
            If Globals.Monsters.UpdateDecipher(decipherMsg) Then
                HelpMessage_AutoSave(decipherMsg)
                InitializeNewSelectFunction()
                Disp.Refresh()
            End If
            HelpMessage_AutoSave(Globals.Trophies.CraftMaterials())
            InitializeNewStockDisp()
            Disp.Refresh()
            HelpMessage_AutoSave(Globals.Trophies.BuildMaterialCraftMessage())
            InitializeNewSelectFunction()
            Disp.Refresh()
            battled = False
            ' Slots are handled in order 0 to 3. All of one monster's steps, including its
            ' dialogs, finish before the next slot starts.
            For slot = 0 To 3
                MonsterID = Globals.Items.GetPlayerIdByKey(slot)
                resultText = ""
                If MonsterID > 0 Then
                    facilityIndex = 0
                    stayIndex = 0
                    gainExp = 0
                    Globals.Items.ResetPet(MonsterID)
                    If Globals.Items.GetSlotStatus(MonsterID) = CharacterStats.Phase2.Stage3 Then
                        If Not battled Then
                            battled = True
                        End If
                        TournamentID = Globals.Items.GetSlotValue(MonsterID, CharacterStats.StatKind.Attack)
                        Opponents = Globals.Items.GetSkillIds(TournamentID)
                        PlayerTeam = Globals.Items.BuildMonster(MonsterID)
                        TournamentGrade = CInt(Globals.Trophies.GetTournamentValue(TournamentID, ProgressRecord.ProgressSlot.Value1))
                        HelpMessage_AutoSave(Globals.Trophies.GetTournamentName(TournamentID) & "が開催しました")
                        ' TournamentGrade is Value1, and a grade of 6 plays the other battle
                        ' track.
                        If Globals.Trophies.GetTournamentValue(TournamentID, ProgressRecord.ProgressSlot.Value1) = 6 Then
                            Globals.Sounds.Play("マスター戦闘")
                        Else
                            Globals.Sounds.Play("通常戦闘")
                        End If
                        ' Rounds are fought in order, one modal battle per opponent. A loss sets
                        ' loseRound to the round number counted from 1 and stops. Winning the last
                        ' round sets it to 0. Example: with three opponents, a loss in the second
                        ' gives loseRound 2. The team is refreshed between rounds but not after
                        ' the last.
                        For round = 0 To Opponents.Length - 1
                            Enemy = Globals.Items.BuildSkill(Opponents(round))
                            BattleDialog = New BattleForm2(WinLeftTop, New Size(1056, 594), PlayerTeam, Enemy)
                            BattleDialog.ShowDialog()
                            IsWon = BattleDialog.IsPlayerWon()
                            BattleDialog.Dispose()
                            If Not IsWon Then
                                loseRound = round + 1
                                Exit For
                            End If
                            If round = Opponents.Length - 1 Then
                                loseRound = 0
                            Else
                                PlayerTeam.Refresh()
                            End If
                        Next
                        Globals.Sounds.StopMusic()
                        ' Mood is a random base minus 5 for each grade below 7, so grade 4
                        ' subtracts 15.
                        Globals.Items.SetPetMood(MonsterID, Helpers.NextRandom(60, 80) - (7 - TournamentGrade) * 5)
                        ' Results are stored for every one of the six team positions that holds a
                        ' unit id.
                        For unit = 0 To 5
                            If PlayerTeam.GetUnitId(unit) > 0 Then
                                Globals.Items.SetPetPair(MonsterID, PlayerTeam.GetUnitId(unit), PlayerTeam.GetTotal(unit))
                            End If
                        Next
                        ' loseRound 0 means the whole tournament was won.
                        If loseRound = 0 Then
                            wonTournament = True
                            Globals.Trophies.RunTournament(TournamentID)
                            Globals.Items.RecordPetEvent(MonsterID, TournamentID, 0)
                            HelpMessage_AutoSave(colorTag & Globals.Items.GetPlayerName(MonsterID) & "</color>は優勝しました")
                            If Globals.Trophies.IsTournamentDone(TournamentID) Then
                                Globals.Sounds.Play("ランクアップ")
                                ' A completed tournament gives grade*20 experience and a rank
                                ' message. Otherwise the win gives grade*10 experience and the
                                ' Value5 prize money.
                                gainExp = TournamentGrade * 20
                                Globals.Items.FinishPet(MonsterID)
                                rankText = ""
                                Select Case Globals.Items.GetPlayerCategoryValue(MonsterID, CharacterStats2.StatusField.Rank)
                                    Case 2
                                        rankText = "<color=#ffa500>D級</color>になりました"
                                    Case 3
                                        rankText = "<color=#1e90ff>C級</color>になりました"
                                    Case 4
                                        rankText = "<color=#ffc0cb>B級</color>になりました"
                                    Case 5
                                        rankText = "<color=#c0c0c0>A級</color>になりました"
                                    Case 6
                                        rankText = "<color=#ffd700>S級</color>になりました"
                                End Select
                                HelpMessage_AutoSave(rankText)
                                TextDitailShow(Globals.Trophies.ClaimTrophyByRecord(GameSession.TrophyType.MonsterSpecialRecord, Globals.Items.GetPlayerCategoryValue(MonsterID, CharacterStats2.StatusField.Rank), Globals.Items.GetPetAge(MonsterID), Globals.Items.GetPlayerMetricB(MonsterID)))
                                TextDitailShow(Globals.Trophies.ClaimTrophyByStep(GameSession.TrophyType.MonsterDefeats, Globals.Items.GetPlayerCategoryValue(MonsterID, CharacterStats2.StatusField.Rank), Globals.Items.GetPlayerMetricD(MonsterID)))
                                TextDitailShow(Globals.Trophies.ClaimTrophyByStep(GameSession.TrophyType.AgeAtClass, Globals.Items.GetPlayerCategoryValue(MonsterID, CharacterStats2.StatusField.Rank), Globals.Items.GetPetAge(MonsterID)))
                                TextDitailShow(Globals.Trophies.ClaimTrophyByTeam(GameSession.TrophyType.MonsterStats, Globals.Items.GetPlayerCategoryValue(MonsterID, CharacterStats2.StatusField.Rank), Globals.Items.GetPlayerStatsVector(MonsterID)))
                            Else
                                gainExp = TournamentGrade * 10
                                Globals.Sounds.Play("お金")
                                HelpMessage_AutoSave("賞金" & Globals.Trophies.GetTournamentValue(TournamentID, ProgressRecord.ProgressSlot.Value5) & "を貰いました")
                                Globals.Trophies.SetMoney(CInt(Globals.Trophies.GetTournamentValue(TournamentID, ProgressRecord.ProgressSlot.Value5)))
                            End If
                            ' The grade doubles as the ticket colour awarded, and fame rises by
                            ' the grade squared, so grade 3 adds 9.
                            Globals.Trophies.SetTicket(CType(TournamentGrade, GameSession.TicketColor), 1)
                            HelpMessage_AutoSave(Globals.Trophies.GetTicketName(CType(TournamentGrade, GameSession.TicketColor)) & "を一枚貰いました")
                            Globals.Trophies.AddFame(CInt(Globals.Trophies.GetTournamentValue(TournamentID, ProgressRecord.ProgressSlot.Value1) ^ 2))
                            InitializeNewSelectFunction()
                            InitializeNewStockDisp()
                            TextDitailShow(Globals.Trophies.ClaimTrophy(GameSession.TrophyType.MonsterWins, Globals.Items.GetPlayerMetricA(MonsterID)))
                            TextDitailShow(Globals.Trophies.ClaimTrophy(GameSession.TrophyType.MonsterStreak, Globals.Items.GetPlayerMetricC(MonsterID)))
                            Globals.Trophies.IncrementPoints()
                            TextDitailShow(Globals.Trophies.GetTrophyReward(GameSession.TrophyType.PointsReached))
                            TextDitailShow(Globals.Trophies.GetTrophyReward(GameSession.TrophyType.AllTournamentsWon))
                            TextDitailShow(Globals.Trophies.ClaimTrophy(GameSession.TrophyType.ClassTournamentWins, Globals.Items.GetPlayerCategoryValue(MonsterID, CharacterStats2.StatusField.Rank)))
                            Select Case TournamentID
                                Case 81 To 88
                                    TextDitailShow(Globals.Trophies.ClaimTrophyByStep(GameSession.TrophyType.ThreeStraightWins, Globals.Items.GetPlayerMetricWithConfig(MonsterID, TournamentID), TournamentID))
                                    ' Tournament 84 with IsPetReady raises ModalRequested(1) while
                                    ' ending 1 is still locked. It pumps events every 10 ms until
                                    ' ResumeFromTrophy clears the flag, then unlocks the ending,
                                    ' so later wins skip the wait.
                                    If TournamentID = 84 AndAlso Globals.Items.IsPetReady(MonsterID) Then
                                        If Not Globals.Trophies.IsEndingUnlocked(1) Then
                                            flagWaitTrohyState = True
                                            RaiseEvent ModalRequested(1)
                                            Do
                                                Application.DoEvents()
                                                System.Threading.Thread.Sleep(10)
                                            Loop While flagWaitTrohyState
                                            Globals.Trophies.UnlockEnding(1)
                                        End If
                                        TextDitailShow(Globals.Trophies.GetTrophyReward(GameSession.TrophyType.FourCrown))
                                        TextDitailShow(Globals.Trophies.ClaimTrophyByStep(GameSession.TrophyType.UndefeatedYouth, Globals.Items.GetPlayerMetricD(MonsterID), Globals.Items.GetPetAge(MonsterID)))
                                        TextDitailShow(Globals.Trophies.ClaimTrophyByRecord(GameSession.TrophyType.FlawlessYouth, Globals.Items.GetPetAge(MonsterID), Globals.Items.GetPlayerMetricB(MonsterID), Globals.Items.GetPlayerMetricA(MonsterID)))
                                    End If
                            End Select
                        Else
                            Globals.Items.RecordPetEvent(MonsterID, TournamentID, loseRound)
                            HelpMessage_AutoSave(colorTag & Globals.Items.GetPlayerName(MonsterID) & "</color>は" & loseRound & "回戦で敗退しました")
                            If Not Globals.Trophies.IsTournamentDone(TournamentID) Then
                                ' Losers get Value5\10 for each round reached unless the
                                ' tournament is done. A 1000 prize with loseRound 2 pays 200.
                                Globals.Trophies.SetMoney(CInt((Globals.Trophies.GetTournamentValue(TournamentID, ProgressRecord.ProgressSlot.Value5) \ 10) * loseRound))
                                HelpMessage_AutoSave("参加賞として金" & (Globals.Trophies.GetTournamentValue(TournamentID, ProgressRecord.ProgressSlot.Value5) \ 10) * loseRound & "貰いました")
                            End If
                            ' Experience for a loss is grade*3*loseRound, for example 24 for grade
                            ' 4 knocked out in round 2.
                            gainExp = TournamentGrade * 3 * loseRound
                            ' The injury chance is half the team power, plus 20 when its Hp stat
                            ' is 0, checked against a random 1 to 100. Weeks start at the grade.
                            ' Each n up to the grade with n*10 at least the power adds a week on
                            ' an even roll. Example: power 30 and grade 4 give chance 15 (35 with
                            ' Hp 0), and n 3 and 4 may each add one, so 4 to 6 weeks.
                            injuryRate = PlayerTeam.GetPower() \ 2
                            If PlayerTeam.ComputeStat(CharacterStats2.StatKind.Hp) = 0 Then
                                injuryRate = injuryRate + 20
                            End If
                            If injuryRate >= Helpers.NextRandom(1, 100) Then
                                injuryWeeks = TournamentGrade
                                For n = 1 To TournamentGrade
                                    If n * 10 >= PlayerTeam.GetPower() AndAlso Helpers.NextRandom(1, 100) Mod 2 = 0 Then
                                        injuryWeeks = injuryWeeks + 1
                                    End If
                                Next
                                HelpMessage_AutoSave(PlayerTeam.Label & "は" & injuryWeeks & "週の怪我をしました")
                                Globals.Items.SetSlotAssignment(MonsterID, CharacterStats.Phase2.Stage9, 0, injuryWeeks, 0, 0)
                            End If
                        End If
                        TextDitailShow(Globals.Trophies.ClaimTrophy(GameSession.TrophyType.MonsterBattles, Globals.Items.GetPlayerMetricB(MonsterID)))
                        ' An injured monster keeps Stage9. Every other status is reset before the
                        ' monster is placed in a facility.
                        If Globals.Items.GetSlotStatus(MonsterID) <> CharacterStats.Phase2.Stage9 Then
                            Globals.Items.ResetSlotStatus(MonsterID)
                        End If
                        stayIndex = Globals.Trophies.FindFacilityForUse(MonsterID)
                        Globals.Trophies.SetFacilityUses(stayIndex, MonsterID, True)
                        dispStopping(stayIndex)
                        InitializeNewDisp()
                    Else
                        ' Monsters not in a tournament advance their job through ProcessJob, which
                        ' fills resultText and gainExp.
                        HelpMessage_AutoSave(Globals.Items.ProcessJob(slot, resultText, gainExp))
                        ' Defense 0 marks the end of the job and triggers the per-status follow-up
                        ' below.
                        If Globals.Items.GetSlotValue(MonsterID, CharacterStats.StatKind.Defense) = 0 Then
                            Select Case Globals.Items.GetSlotStatus(MonsterID)
                                Case CharacterStats.Phase2.Stage1
                                    InitializeNewSelectFunction()
                                Case CharacterStats.Phase2.Stage2
                                    If resultText <> "" Then
                                        ' resultText here holds three colon-separated fields: the
                                        ' message, the unit cost, and a number handed to
                                        ' SetSlotAssignment with Stage8.
                                        searchParts = resultText.Split(":"c)
                                        searchMsg = searchParts(0) & vbCrLf & "捜索隊を編成しますか?"
                                        unitCost = CInt(searchParts(1))
                                        searchRows = New ArrayList
                                        searchRow = New SortableRow(3)
                                        searchRow.SetText(0, CStr(0))
                                        searchRow.SetText(1, "")
                                        searchRow.SetText(2, CStr(0))
                                        searchRow.SetText(3, CStr(0))
                                        searchRows.Add(searchRow)
                                        ' The list always has a 0 row, then one row for each party
                                        ' count 1 to 5 whose total cost fits Money. A unit cost of
                                        ' 300 with 1000 money offers 0 to 3.
                                        For partyCount = 1 To 5
                                            If unitCost * partyCount <= Globals.Trophies.Money Then
                                                searchRow = New SortableRow(3)
                                                searchRow.SetText(0, CStr(0))
                                                searchRow.SetText(1, partyCount & "隊編成")
                                                searchRow.SetText(2, CStr(partyCount * unitCost))
                                                searchRow.SetText(3, CStr(partyCount))
                                                searchRows.Add(searchRow)
                                            End If
                                        Next
                                        ' searchCount receives the chosen count; 0 sends no party
                                        ' and costs nothing.
                                        If ConfirmDialog.ShowMessage(Disp, searchMsg, searchRows, "捜索隊", searchCount, "ID") Then
                                            Globals.Items.SetSlotAssignment(MonsterID, CharacterStats.Phase2.Stage8, 0, CInt(searchParts(2)), 0, 0)
                                            Globals.Items.AddRow(MonsterID, searchCount)
                                            If searchCount > 0 Then
                                                Globals.Sounds.Play("お金")
                                                Globals.Trophies.AdjustMoney(searchCount * unitCost)
                                                HelpMessage_AutoSave(searchCount & "隊編成しました")
                                            Else
                                                HelpMessage_AutoSave("戻ってくるのを待ちましょう")
                                            End If
                                        End If
                                        InitializeNewSelectFunction()
                                    Else
                                        InitializeNewStockDisp()
                                        InitializeNewSelectFunction()
                                    End If
                                Case CharacterStats.Phase2.Stage6
                                    If resultText <> "" Then
                                        forgetDialog = New SkillForgetDialog(DialogPoint, SizeOfParentForm, MonsterID, resultText, "忘れる")
                                        forgetDialog.ShowDialog()
                                        Globals.Items.ConfigurePet(MonsterID, forgetDialog.GetSelectedSkillId(), CInt(resultText), Globals.Items.GetSkillValue(CInt(resultText), EnergyRecord.EnergySlot.Value7))
                                        forgetDialog.Dispose()
                                    End If
                                    TextDitailShow(Globals.Trophies.ClaimTrophyByStep(GameSession.TrophyType.TechniqueVariety, Globals.Items.GetPlayerCikValue(MonsterID), Globals.Items.GetPlayerCilValue(MonsterID)))
                                    facilityIndex = Globals.Trophies.TakeFacilityUse(MonsterID, True)
                                Case CharacterStats.Phase2.Stage7
                                    TextDitailShow(Globals.Trophies.ClaimTrophyByStep(GameSession.TrophyType.TechniqueVariety, Globals.Items.GetPlayerCikValue(MonsterID), Globals.Items.GetPlayerCilValue(MonsterID)))
                                    facilityIndex = Globals.Trophies.TakeFacilityUse(MonsterID, True)
                                Case CharacterStats.Phase2.Stage4
                                    facilityIndex = Globals.Trophies.TakeFacilityUse(MonsterID, True)
                                Case CharacterStats.Phase2.Stage0
                                    InitializeNewSelectFunction()
                                    InitializeNewStockDisp()
                                Case CharacterStats.Phase2.Stage5
                                    facilityIndex = Globals.Trophies.TakeFacilityUse(MonsterID, True)
                            End Select
                            If facilityIndex > 0 Then
                                dispStopping(facilityIndex)
                            End If
                            ' After the follow-up, every status returns to Stage0 except Stage8
                            ' while its Defense is not yet 0.
                            If Globals.Items.GetSlotStatus(MonsterID) <> CharacterStats.Phase2.Stage8 Then
                                Globals.Items.SetSlotAssignment(MonsterID, CharacterStats.Phase2.Stage0, 0, 0, 0, 0)
                            ElseIf Globals.Items.GetSlotStatus(MonsterID) = CharacterStats.Phase2.Stage8 AndAlso Globals.Items.GetSlotValue(MonsterID, CharacterStats.StatKind.Defense) = 0 Then
                                Globals.Items.SetSlotAssignment(MonsterID, CharacterStats.Phase2.Stage0, 0, 0, 0, 0)
                            End If
                            ' A monster that just left a facility gets a new one. Otherwise it
                            ' stays where GetFacilityIdByUse finds it, or gets one when it has
                            ' none.
                            If facilityIndex > 0 Then
                                stayIndex = Globals.Trophies.FindFacilityForUse(MonsterID)
                            Else
                                stayIndex = Globals.Trophies.GetFacilityIdByUse(MonsterID)
                                If stayIndex = 0 Then
                                    stayIndex = Globals.Trophies.FindFacilityForUse(MonsterID)
                                End If
                            End If
                            Globals.Trophies.SetFacilityUses(stayIndex, MonsterID, True)
                            dispStopping(stayIndex)
                            InitializeNewDisp()
                        End If
                    End If
                    ' UpdatePetProgress returns True on a level-up, which may teach a skill. When
                    ' IsReplace is set, SkillForgetDialog picks the skill to drop.
                    If Globals.Items.UpdatePetProgress(MonsterID, gainExp) Then
                        Globals.Sounds.Play("レベルアップ")
                        HelpMessage_AutoSave(Globals.Items.GetPetText(MonsterID))
                        resultText = ""
                        IsReplace = False
                        resultText = Globals.Items.TakeActionMessage(MonsterID, IsReplace)
                        If resultText <> "" Then
                            HelpMessage_AutoSave("<color=#ffa500>" & Globals.Items.GetSkillNote(CInt(resultText)) & "</color>を覚えた!")
                            If IsReplace Then
                                forgetDialog = New SkillForgetDialog(DialogPoint, SizeOfParentForm, MonsterID, resultText, "忘れる")
                                forgetDialog.ShowDialog()
                                Globals.Items.ConfigurePet(MonsterID, forgetDialog.GetSelectedSkillId(), CInt(resultText), Globals.Items.GetSkillValue(CInt(resultText), EnergyRecord.EnergySlot.Value7))
                                forgetDialog.Dispose()
                            End If
                            TextDitailShow(Globals.Trophies.ClaimTrophyByStep(GameSession.TrophyType.TechniqueVariety, Globals.Items.GetPlayerCikValue(MonsterID), Globals.Items.GetPlayerCilValue(MonsterID)))
                            TextDitailShow(Globals.Trophies.ClaimTrophy(GameSession.TrophyType.TechniquesAcquired, Globals.Items.CountUnlockedSkills()))
                        End If
                        TextDitailShow(Globals.Trophies.ClaimTrophyByTeam(GameSession.TrophyType.MonsterStats, Globals.Items.GetPlayerCategoryValue(MonsterID, CharacterStats2.StatusField.Rank), Globals.Items.GetPlayerStatsVector(MonsterID)))
                    End If
                    Globals.Items.ApplyDailyCare(MonsterID)
                    ' TotalExp 0 means the monster returns to its core. The message depends on its
                    ' status, then its harvest is processed and its facility released.
                    If Globals.Items.GetPlayerCategoryValue(MonsterID, CharacterStats2.StatusField.TotalExp) = 0 Then
                        If Globals.Items.GetSlotStatus(MonsterID) = CharacterStats.Phase2.Stage8 Then
                            Globals.Items.RemoveRow(MonsterID)
                            If Globals.Items.HasActiveRow(MonsterID) Then
                                HelpMessage_AutoSave("捜索隊が" & colorTag & Globals.Items.GetPlayerName(MonsterID) & "</color>のコアを発見")
                            Else
                                HelpMessage_AutoSave("商隊が" & colorTag & Globals.Items.GetPlayerName(MonsterID) & "</color>のコアを発見")
                            End If
                        ElseIf Globals.Items.GetSlotStatus(MonsterID) = CharacterStats.Phase2.Stage2 Then
                            HelpMessage_AutoSave("旅人が" & colorTag & Globals.Items.GetPlayerName(MonsterID) & "</color>のコアを発見")
                        Else
                            HelpMessage_AutoSave(colorTag & Globals.Items.GetPlayerName(MonsterID) & "</color>は寿命を迎え、コアに戻りました")
                        End If
                        TextDitailShow(Globals.Trophies.ClaimTrophyByStep(GameSession.TrophyType.ReturnToCore, Globals.Items.GetPlayerCategoryValue(MonsterID, CharacterStats2.StatusField.Rank), Globals.Items.GetPlayerMetricA(MonsterID)))
                        HelpMessage_AutoSave(Globals.Items.ProcessHarvest(MonsterID, trophyMsg))
                        TextDitailShow(trophyMsg)
                        stayIndex = Globals.Trophies.ReleaseFacility(MonsterID)
                        If stayIndex > 0 Then
                            dispStopping(stayIndex)
                        End If
                        InitializeNewDisp()
                        InitializeNewSelectFunction()
                    End If
                    Construction_disp(slot)
                    Disp.Refresh()
                End If
            Next
            ' Battle music replaced the season track, so the season track is restored once after
            ' the loop.
            If battled Then
                Globals.Sounds.Play(Globals.Trophies.ComputeSeason())
            End If
            ' The turn continues only while TurnIndex is within ReadValue's limit and Money covers
            ' the weekly cost; equality passes both checks.
            If Globals.Trophies.TurnIndex <= Globals.Localizer.ReadValue() Then
                If Globals.Trophies.Money >= Globals.Items.CalcTotalCost() + Globals.Trophies.GetCraftCost() Then
                    If wonTournament Then
                        HelpMessage_AutoSave("通算優勝回数は" & Globals.Trophies.GetPoints() & "回です")
                    End If
                    ' The cost is charged only after the check, using the same sum the summary
                    ' displays.
                    Globals.Trophies.AdjustMoney(Globals.Items.CalcTotalCost() + Globals.Trophies.GetCraftCost())
                    Globals.Trophies.ResetTurnAndSeed()
                    InitializeNewSelectFunction()
                    Disp.Refresh()
                    For n = 0 To 3
                        birthdayID = Globals.Items.GetPlayerIdByKey(n)
                        If birthdayID > 0 AndAlso Globals.Items.IsPetAnniversary(birthdayID) Then
                            HelpMessage_AutoSave(colorTag & Globals.Items.GetPlayerName(birthdayID) & "</color>は" & Globals.Items.GetPetAge(birthdayID) & "才になりました")
                            TextDitailShow(Globals.Trophies.ClaimTrophy(GameSession.TrophyType.MonsterAge, Globals.Items.GetPetAge(birthdayID)))
                        End If
                    Next
                    If Globals.Trophies.Week = 1 Then
                        For n = 0 To 3
                            memberID = Globals.Items.GetPlayerIdByKey(n)
                            If memberID > 0 AndAlso Globals.Items.GetSlotStatus(memberID) <> CharacterStats.Phase2.Stage5 Then
                                HelpMessage_AutoSave(Globals.Items.GetGrowthComment(memberID))
                            End If
                        Next
                    End If
                    HelpMessage_AutoSave(Globals.Trophies.BuildWeeklyTournamentText())
                    ' Effects("autosave") goes through CBool, so it must hold a value that
                    ' converts to Boolean.
                    If CBool(Globals.Effects("autosave")) Then
                        RaiseEvent AutoSaveRequested()
                        HelpMessage_AutoSave("オートセーブしました")
                    End If
                    If Globals.Trophies.ComputeSeason() <> Globals.Trophies.GetSeason() Then
                        Globals.Sounds.Play(Globals.Trophies.ComputeSeason())
                        Globals.Trophies.UpdateSeason()
                    End If
                    ' WorkingMsg replaces the log, and cReport is hidden before cLog is shown.
                    cLog.Clear()
                    cLog.SetText(WorkingMsg)
                    cReport.Visible = False
                    Application.DoEvents()
                    cLog.Visible = True
                    Disp.Enabled = True
                    RaiseEvent TurnEnded()
                    cTurn.InteractionEnabled = True
                Else
                    ' Both failing paths end the same way: a message, TurnEnded, the button
                    ' re-enabled, music stopped, the log restored, then GameOver. Disp stays
                    ' disabled on both.
                    ConfirmDialog.ShowMessage(Disp, "", False)
                    RaiseEvent TurnEnded()
                    cTurn.InteractionEnabled = True
                    Globals.Sounds.StopMusic()
                    cReport.Visible = False
                    cLog.Visible = True
                    RaiseEvent GameOver()
                End If
            Else
                ConfirmDialog.ShowMessage(Disp, "", False)
                RaiseEvent TurnEnded()
                cTurn.InteractionEnabled = True
                Globals.Sounds.StopMusic()
                cReport.Visible = False
                cLog.Visible = True
                RaiseEvent GameOver()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entering the backdrop hides both detail panels, so moving off any panel onto bare background
    ''' closes it.
    ''' </summary>
    Private Sub Id_Disp_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Disp.MouseEnter
        Disp.Focus()
        infoMonster.Visible = False
        infoTower.Visible = False
    End Sub

    ''' <summary>
    ''' Entering infoMonster starts the 100 ms poll in Timer1_Tick.
    ''' </summary>
    Private Sub Id_infoMonster_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles infoMonster.MouseEnter
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Hides infoMonster once the pointer is outside its client area, and stops polling. The test
    ''' uses the pointer position, so its child labels count as inside.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Dim ClientPos As Point
        Dim InfoRect As Rectangle
        Dim MousePos As Point = Control.MousePosition
        ClientPos = infoMonster.PointToClient(MousePos)
        InfoRect = infoMonster.ClientRectangle
        If Not InfoRect.Contains(ClientPos) Then
            infoMonster.Visible = False
            Timer1.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Hides the popup after 1 second when more lines wait, which lets TextDitailShow show the next
    ''' one, or after 4 seconds for the last. DateDiff in seconds counts second boundaries, so the
    ''' real time can be up to a second shorter.
    ''' </summary>
    Private Sub TrophyTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TrophyTimer.Tick
        If MsgRingBuff_Trophy.Count = 0 Then
            If DateDiff(DateInterval.Second, BaseTime_Trophy, Now) >= 4 Then
                ShadowBox.Visible = False
                Me.TrophyTimer.Enabled = False
            End If
        ElseIf DateDiff(DateInterval.Second, BaseTime_Trophy, Now) >= 1 Then
            ShadowBox.Visible = False
            Me.TrophyTimer.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Scrolls 80 px after 8 ticks, about 0.8 s, then stops. A DragOver still near the edge starts
    ''' it again, so scrolling repeats in steps while the pointer stays there.
    ''' </summary>
    Private Sub MoveTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MoveTimer.Tick
        MoveCounter = MoveCounter + 1
        Dim MapMove As Integer
        If MoveCounter >= 8 Then
            MoveTimer.Enabled = False
            If MoveDirection = 1 Then
                MapMove = -80
            ElseIf MoveDirection = 2 Then
                MapMove = 80
            End If
            AdjustViewScreen_Bottom(MapMove, True)
            MoveCounter = 0
        End If
    End Sub

    ''' <summary>
    ''' Target is "save" or "load" in this class.
    ''' </summary>
    Public Delegate Sub PersistRequestHandler(ByVal Target As String)
    Public Delegate Sub NotifyHandler()
    Public Delegate Sub TurnEndedHandler()
    Public Delegate Sub GameOverHandler()
    ''' <summary>
    ''' Index is 1 in the only raise here.
    ''' </summary>
    Public Delegate Sub ModalRequestHandler(ByVal Index As Integer)
    Public Delegate Sub AutoSaveHandler()
End Class
