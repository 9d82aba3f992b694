' Shows a grid of ticket exchanges, checks whether the required tickets are held, and on
' confirmation grants the reward and adjusts ticket counts. A row's ID decides where its data
' comes from: IDs of 100 and above map to research entry ID − 100 through Globals.Monsters, and
' lower IDs map to a ticket stat row through Globals.Trophies. cList_SelectRow stores the chosen
' ID in _selectedId and sets whether OK is enabled. OnConfirmed then uses that ID, applies the
' reward, redraws the grid and the counts, and clears the selection. Text from trophy claims and
' the facility summary builds up in _resultText, which callers read through GetResultText.
Imports System.Windows.Forms

Public Class TicketShopDialog
    Inherits MessageDialog

    Private WithEvents cList As GridControl
    ''' <summary>
    ''' A value of 0 means there is no valid selection; cList_SelectRow sets it and each
    ''' confirmation clears it.
    ''' </summary>
    Private _selectedId As Integer
    Private _resultText As String

    Public Function GetResultText() As String
        Return _resultText
    End Function

    Private Sub cList_SelectRow(_Index As Integer, _ListIndex As Integer) Handles cList.SelectRow
        ' Unchecking a row clears the selection, so OK cannot act on a stale ID.
        If cList.IsRowChecked(_Index) = False Then
            OkButtonEnabled = False
            _selectedId = 0
            Exit Sub
        End If


        _selectedId = CInt(cList.GetCellText(_Index, "ID"))

        Dim rWNum As Integer
        Dim rNum As Integer

        ' ID 103 reads research entry 3, using its Category value as the ticket colour and its
        ' Price as the count. ID 7 reads ticket stat row 7, using ValueB as the colour and ValueC
        ' as the count.
        If _selectedId >= 100 Then
            rWNum = Globals.Monsters.GetResearchValue(_selectedId - 100, ItemDefinition2.ItemField.Category)
            rNum = Globals.Monsters.GetResearchValue(_selectedId - 100, ItemDefinition2.ItemField.Price)
        Else
            rWNum = Globals.Trophies.GetTicketStat(_selectedId, StatDefinition.StatField.ValueB)
            rNum = Globals.Trophies.GetTicketStat(_selectedId, StatDefinition.StatField.ValueC)
        End If


        If Globals.Trophies.HasEnoughTickets(CType(rWNum, GameSession.TicketColor), rNum) = True Then
            OkButtonEnabled = True
        Else
            OkButtonEnabled = False
        End If

    End Sub

    Public Sub New(_StPoint As Point, _size As Size, Optional Caption As String = "閉じる")
        MyBase.New(_StPoint, _size, Caption)
        Me.OkButtonEnabled = False
        Me.ClosesWithOk = False
        Me.cList = New GridControl(New Point(50, 50), Me.DisplayPicture.Image, False)
        With Me.cList
            .[ReadOnly] = False
            .VisibleRows = 21

            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("チケット"), Globals.Trophies.GetTicketRows())
            .Enabled = True
            .Visible = True
        End With
        Me.DisplayPicture.Controls.Add(Me.cList)

        Dim itemF() As String = {"イエローチケット", "ブルーチケット", "ピンクチケット", "シルバーチケット", "ゴールドチケット",
                                 "ブラックチケット"}

        ' Colour values start at 1, so caption index i shows the count for TicketColor i + 1. Each
        ' row is 25 pixels tall and the first starts at y = 50.
        For i As Integer = 0 To itemF.Length - 1
            DrawCaption(itemF(i), 520, 50 + i * 25, 140, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            DrawCaption(Globals.Trophies.GetTicketCount(CType(i + 1, GameSession.TicketColor)) & "枚", 640, 50 + i * 25, 60, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        Next

    End Sub

    Private Sub OnConfirmed() Handles MyBase.Confirmed

        Dim rewardId As Integer
        Dim nNum As Integer
        Dim recipeIndex As Integer
        Dim skillBookId As Integer
        Dim nWNum As Integer
        Dim itemF() As String
        Dim rewardValue As Integer

        ' Repeats the cost lookup from cList_SelectRow, so the same colour and count are applied
        ' after the reward.
        If _selectedId >= 100 Then
            nWNum = Globals.Monsters.GetResearchValue(_selectedId - 100, ItemDefinition2.ItemField.Category)
            nNum = Globals.Monsters.GetResearchValue(_selectedId - 100, ItemDefinition2.ItemField.Price)
            Globals.Monsters.CompleteResearch(_selectedId - 100)
            _resultText = Helpers.AppendLine(_resultText, Globals.Trophies.ClaimTrophy(GameSession.TrophyType.ExploreUnlock, _selectedId - 100))
        Else
            nWNum = Globals.Trophies.GetTicketStat(_selectedId, StatDefinition.StatField.ValueB)
            nNum = Globals.Trophies.GetTicketStat(_selectedId, StatDefinition.StatField.ValueC)
            rewardId = Globals.Trophies.GetTicketStat(_selectedId, StatDefinition.StatField.ValueD)
            rewardValue = Globals.Trophies.GetTicketStat(_selectedId, StatDefinition.StatField.ValueE)

            ' ValueA picks the reward kind, and ValueD and ValueE supply its arguments. A value
            ' outside 1 to 6 grants nothing, but the ticket adjustment below still runs.
            Select Case Globals.Trophies.GetTicketStat(_selectedId, StatDefinition.StatField.ValueA)
                Case 1
                    Globals.Trophies.SetTicket(CType(rewardValue, GameSession.TicketColor), 1)
                Case 2
                    Globals.Monsters.AddGauge(CType(rewardId, GameDataStore.Element), rewardValue)
                Case 3
                    recipeIndex = Globals.Items.GetLowestMoveInSlot(rewardId)
                    Globals.Items.RefreshCreature(recipeIndex)
                    ConfirmDialog.ShowMessage(DisplayPicture, Globals.Items.GetCreatureName(recipeIndex) & "のレシピを入手しました", "", "", 50)
                    _resultText = Helpers.AppendLine(_resultText, Globals.Trophies.ClaimTrophy(GameSession.TrophyType.RecipesAcquired, Globals.Items.CountActive()))
                Case 4
                    Globals.Monsters.AddFacility(rewardId)
                    _resultText = Helpers.AppendLine(_resultText, Globals.Monsters.BuildFacilityStatSummary())
                Case 5
                    skillBookId = Globals.Items.GetSkillIdsByKind(rewardId, False)
                    ' An already locked skill only gets a message with an extra suffix; it is not
                    ' marked used and no trophy is claimed, whereas kind 6 always does both.
                    If Globals.Items.IsSkillLocked(skillBookId) Then
                        ConfirmDialog.ShowMessage(DisplayPicture, "<color=#ffa500>" & Globals.Items.GetSkillNote(skillBookId) & "</color>の技本を入手しました(習得済み)", "", "", 50)
                    Else
                        ConfirmDialog.ShowMessage(DisplayPicture, "<color=#ffa500>" & Globals.Items.GetSkillNote(skillBookId) & "</color>の技本を入手しました", "", "", 50)
                        Globals.Items.MarkSkillUsed(skillBookId)
                        _resultText = Helpers.AppendLine(_resultText, Globals.Trophies.ClaimTrophy(GameSession.TrophyType.TechniquesAcquired, Globals.Items.CountUnlockedSkills()))
                    End If
                Case 6
                    skillBookId = Globals.Items.GetSkillIdsByKind(rewardId, True)
                    ConfirmDialog.ShowMessage(DisplayPicture, Globals.Items.GetSkillNote(skillBookId) & "の技本を入手しました", "", "", 50)
                    Globals.Items.MarkSkillUsed(skillBookId)
                    _resultText = Helpers.AppendLine(_resultText, Globals.Trophies.ClaimTrophy(GameSession.TrophyType.TechniquesAcquired, Globals.Items.CountUnlockedSkills()))
            End Select
        End If

        ' Runs for both ID ranges, after the reward, using the colour and count looked up above.
        Globals.Trophies.AdjustTicket(CType(nWNum, GameSession.TicketColor), nNum)

        ' The picture stays disabled while the grid and counts are rebuilt, and it is enabled
        ' again only after the refresh and the reset.
        Me.DisplayPicture.Enabled = False

        cList.LoadData(Globals.Table.GetHeadersNamed("チケット"), Globals.Trophies.GetTicketRows())

        ' This rectangle matches the area the caption loop draws: x from 520 to 640 + 60 = 700,
        ' and y from 50 to 50 + 6 × 25 = 200.
        CopyBackground(520, 50, 180, 150)

        itemF = {"イエローチケット", "ブルーチケット", "ピンクチケット", "シルバーチケット", "ゴールドチケット",
                 "ブラックチケット"}

        For i As Integer = 0 To itemF.Length - 1
            DrawCaption(itemF(i), 520, 50 + i * 25, 140, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            DrawCaption(Globals.Trophies.GetTicketCount(CType(i + 1, GameSession.TicketColor)) & "枚", 640, 50 + i * 25, 60, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        Next

        Me.DisplayPicture.Refresh()

        ' Clearing the ID and disabling OK means a fresh row must be selected before the next
        ' exchange, since the counts have changed.
        Me._selectedId = 0
        Me.OkButtonEnabled = False

        Me.DisplayPicture.Enabled = True


    End Sub


End Class
