''' <summary>
''' Provides dialogs, built on MessageDialog, that list data in a GridControl and draw details onto
''' DisplayPicture; ItemRecord parses a comma-separated record into read-only fields. TrophyScreen
''' keeps the caption of the last pressed button in cRichName, and its grid handlers for row change,
''' mouse leave and row select all switch on it to choose which right-hand panel to draw or erase.
''' BattleHistoryDialog only lists the rows it is given. TournamentSchedule stores a checked row id
''' and a week index and sends both to Globals.Items.SetSlotAssignment when its Confirmed event is
''' handled.
''' </summary>
Public Class ItemRecord
    Private mId As Integer, mName As String, mRank As Integer, mLevel As Integer, mScore As Integer, mCost As Integer
    Private mEnabled As Boolean

    ''' <summary>
    ''' There is no value 2; GetField covers exactly these five integer fields, and Name is read
    ''' only through its property.
    ''' </summary>
    Public Enum RecordField
        Id = &H1
        Rank = &H3
        Level = &H4
        Score = &H5
        Cost = &H6
    End Enum
    Public Enum Grade
        Grade1 = 1
        Grade2 = 2
        Grade3 = 3
        Grade4 = 4
        Grade5 = 5
        Grade6 = 6
        Grade7 = 7
        Grade8 = 8
        Grade9 = 9
        Grade10 = 10
        Grade11 = 11
        Grade12 = 12
        Grade13 = 13
    End Enum
    ''' <summary>
    ''' Writes only the id and the enabled flag, e.g. "7;True", so it is not the inverse of Parse,
    ''' which reads six comma-separated fields.
    ''' </summary>
    Public Function ToText() As String
        Return mId & ";" & mEnabled
    End Function
    Public Sub Disable()
        mEnabled = False
    End Sub
    Public Sub Enable()
        mEnabled = True
    End Sub
    Public ReadOnly Property IsEnabled() As Boolean
        Get
            Return mEnabled
        End Get
    End Property
    ''' <summary>
    ''' Needs at least six comma-separated fields: id, name, rank, level, score, cost; e.g.
    ''' "5,Sword,2,3,100,50" gives Id 5 and Cost 50. Fewer parts or a non-numeric number field
    ''' throws, and the enabled flag is left as it was.
    ''' </summary>
    Public Sub Parse(ByVal text As String)
        Dim parts() As String = text.Split(",")
        mId = parts(0)
        mName = parts(1)
        mRank = parts(2)
        mLevel = parts(3)
        mScore = parts(4)
        mCost = parts(5)
    End Sub
    Public ReadOnly Property Id() As Integer
        Get
            Return mId
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property
    Public ReadOnly Property Rank() As Integer
        Get
            Return mRank
        End Get
    End Property
    Public ReadOnly Property Level() As Integer
        Get
            Return mLevel
        End Get
    End Property
    Public ReadOnly Property Score() As Integer
        Get
            Return mScore
        End Get
    End Property
    Public ReadOnly Property Cost() As Integer
        Get
            Return mCost
        End Get
    End Property

    ''' <summary>
    ''' A value outside RecordField leaves result at its initial 0.
    ''' </summary>
    Public Function GetField(ByVal field As RecordField) As Integer
        Dim result As Integer = 0

        Select Case field
            Case RecordField.Id
                result = mId
            Case RecordField.Rank
                result = mRank
            Case RecordField.Level
                result = mLevel
            Case RecordField.Score
                result = mScore
            Case RecordField.Cost
                result = mCost
        End Select

        Return result
    End Function

End Class
Public Class TrophyScreen : Inherits MessageDialog
    ''' <summary>
    ''' One grid shared by every view; each button notification replaces its headers and rows.
    ''' </summary>
    Private WithEvents cList As GridControl
    Private cSButton() As GraphicalButton = New GraphicalButton(9) {}
    ''' <summary>
    ''' Starts as "トロフィ" to match the rows New loads, and picks the branch taken by cList_MouseLeft,
    ''' cRichInfo and cRichInfo_ShowDetail.
    ''' </summary>
    Private cRichName As String
    Private Sub cSButton_Notified(ByVal msg As String)
        ' Kept across calls: while one notification is being handled, any further call that
        ' reaches this handler returns at once without changing the view.
        Static cIsWorking As Boolean = False
        Dim cData As ArrayList
        Application.DoEvents()
        If cIsWorking Then Exit Sub
        cIsWorking = True
        ' Set before loading so the row handlers already use this view's branch when the new rows
        ' arrive.
        cRichName = msg

        '一覧を表示する前に余計な情報の削除
        CopyBackground(50, 50, 300, 100)
        '情報一覧の要素の生成
        Select Case msg
            Case "トロフィ"
                cData = Globals.Trophies.GetTrophyRows()
            Case "アビリティ"
                cData = Globals.Trophies.GetActivePerkRows()
            Case "マテリアル"
                cData = Globals.Monsters.GetRecruitedRows()
            Case "装備"
                cData = Globals.Monsters.GetEquipmentRows()
            Case "コア"
                cData = Globals.Monsters.GetFacilityDetailRows()
            Case "モンスター"
                cData = Globals.Items.BuildActiveReport()
            Case "技"
                cData = Globals.Items.BuildSummaryRows()
            Case "大会"
                cData = Globals.Trophies.GetTournamentList()
            Case "殿堂入りモンスター"
                cData = Globals.Trophies.GetMonsterRows()
            Case "探索"
                cData = Globals.Monsters.GetAvailableResearchList()
            Case Else
                cData = New ArrayList
        End Select
        ' With rows, the grid is shown with headers named msg & "一覧"; with none it is hidden and a
        ' message built from msg takes its place. An unlisted caption gets an empty ArrayList and
        ' so takes the empty branch.
        If cData.Count > 0 Then
            CopyBackground(50, 50, 200, 40)

            With cList
                If Not .Visible Then .Visible = True
                .LoadData(Globals.Table.GetHeadersNamed(msg & "一覧"), cData)
                .Enabled = True
            End With
        Else
            cList.Visible = False
            DrawCaption(msg & "を表示できるデータがありません", 50, 50, 300, 100, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            DisplayPicture.Refresh()
        End If
        cIsWorking = False
    End Sub
    Private Sub cSButton_MessageRaised(ByVal msg As String)
    End Sub
    Private Sub cSButton_Released()
    End Sub
    ''' <summary>
    ''' Erases the area cRichInfo draws into for the current view. Views with no detail panel
    ''' (アビリティ, マテリアル, 大会, 探索) leave the screen as it is.
    ''' </summary>
    Private Sub cList_MouseLeft() Handles cList.MouseLeft

        Select Case cRichName
            Case "殿堂入りモンスター"
                CopyBackground(600, 30, 200, 470)
                DisplayPicture.Refresh()
            Case "技"
                CopyBackground(610, 50, 200, 420)
                DisplayPicture.Refresh()
            Case "コア"
                CopyBackground(600, 50, 200, 400)
                DisplayPicture.Refresh()
            Case "モンスター"
                CopyBackground(600, 30, 200, 570)
                DisplayPicture.Refresh()
            Case "トロフィ"
                CopyBackground(600, 50, 200, 200)
                DisplayPicture.Refresh()
            Case "装備"
                CopyBackground(720, 50, 80, 300)
                DisplayPicture.Refresh()
        End Select
    End Sub
    ''' <summary>
    ''' Runs when the grid's current row changes; sid is the row index used to read its ID cell, and
    ''' fid is not read.
    ''' </summary>
    Private Sub cRichInfo(ByVal sid As Integer, ByVal fid As Integer) Handles cList.MouseRowChanged
        Dim MData() As String, msg As String, msgID As Integer
        Select Case cRichName
            Case "殿堂入りモンスター"
                ' As read here, index 0 is an image name, 1 to 6 are caption lines drawn 20 pixels
                ' apart from y 160, and 7 to 12 are up to six move names drawn from y 320.
                MData = Globals.Trophies.GetMonsterDetails(cList.GetCellText(sid, "ID"))

                CopyBackground(600, 30, 200, 470)
                ' The image's bottom edge lands on y 160, e.g. a 100-pixel-high image is drawn
                ' from y 60, just above the first caption line.
                DrawOverlay(Globals.Images.GetImage(MData(0)), 600, 160 - Globals.Images.GetImageSize(MData(0)).Height, 0, 0, Globals.Images.GetImageSize(MData(0)).Width, Globals.Images.GetImageSize(MData(0)).Height, True)
                For i As Integer = 1 To 6
                    DrawCaption(MData(i), 600, 160 + (i - 1) * 20, 200, 20, Color.White, StringAlignment.Near, StringAlignment.Center, True)
                Next

                DrawCaption("技一覧", 600, 300, 200, 20, Color.Black, StringAlignment.Near, StringAlignment.Center, True)
                Dim ks As Integer = 0
                For d As Integer = 0 To 5
                    ' A blank move is skipped but keeps its slot, so with d = 2 blank the line at
                    ' y 360 stays empty.
                    If MData(7 + d) = "" Then Continue For
                    DrawCaption(MData(7 + d), 600, 320 + d * 20, 200, 20, Color.White, StringAlignment.Near, StringAlignment.Center, True)
                    ks += 1
                Next

                DisplayPicture.Refresh()

            Case "トロフィ"
                msgID = cList.GetCellText(sid, "ID")

                CopyBackground(600, 50, 200, 200)
                DrawCaption(Globals.Trophies.GetTrophyDescription(msgID), 600, 50, 200, 200, Color.White, StringAlignment.Near, StringAlignment.Near, True)

                DisplayPicture.Refresh()

            Case "技"
                msgID = cList.GetCellText(sid, "ID")

                DrawCaption("技の効果", 610, 50, 200, 400, Color.White, StringAlignment.Near, StringAlignment.Near, True)
                DrawCaption(Globals.Items.GetSkillDescription(msgID), 610, 70, 200, 400, Color.White, StringAlignment.Near, StringAlignment.Near, True)

                DisplayPicture.Refresh()

            Case "コア"
                msgID = cList.GetCellText(sid, "ID")

                ' Checked in order: a registered id shows "使用中"; otherwise an enabled facility
                ' shows description parts 0 and 1 in two 140-pixel boxes from y 50 and y 190;
                ' anything else shows "未鑑定".
                If Globals.Items.IsPetRegistered(msgID) Then
                    DrawCaption("使用中", 600, 50, 200, 400, Color.White, StringAlignment.Near, StringAlignment.Near, True)
                ElseIf Globals.Monsters.IsFacilityEnabled(msgID) Then
                    DrawCaption(Globals.Monsters.GetFacilityDescription(msgID, 0), 600, 50, 200, 140, Color.White, StringAlignment.Near, StringAlignment.Near, True)
                    DrawCaption(Globals.Monsters.GetFacilityDescription(msgID, 1), 600, 190, 200, 140, Color.White, StringAlignment.Near, StringAlignment.Near, True)
                Else
                    DrawCaption("未鑑定", 600, 50, 200, 400, Color.White, StringAlignment.Near, StringAlignment.Near, True)
                End If

                DisplayPicture.Refresh()

            Case "モンスター"
                CopyBackground(600, 30, 200, 570)
                ' The ID is turned into a name first, and that name is the key for both the image
                ' and its size.
                msg = Globals.Items.GetCreatureName(cList.GetCellText(sid, "ID"))
                DrawOverlay(Globals.Images.GetImage(msg), 600, 160 - Globals.Images.GetImageSize(msg).Height, 0, 0, Globals.Images.GetImageSize(msg).Width, Globals.Images.GetImageSize(msg).Height, True)

                DrawCaption(Globals.Items.DescribeCompatibility(cList.GetCellText(sid, "ID")), 600, 160, 200, 200, Color.White, StringAlignment.Near, StringAlignment.Near, True)
                DrawCaption(Globals.Items.BuildLearnableMoves(cList.GetCellText(sid, "ID")), 600, 360, 200, 200, Color.White, StringAlignment.Near, StringAlignment.Near, True)

                DisplayPicture.Refresh()

            Case "装備"
                msgID = cList.GetCellText(sid, "ID")
                DrawCaption(Globals.Monsters.GetEquipmentEffectText(msgID), 720, 50, 80, 300, Color.White, StringAlignment.Near, StringAlignment.Near, True)

                DisplayPicture.Refresh()
        End Select
    End Sub
    ''' <summary>
    ''' Only the 殿堂入りモンスター view reacts. With results, a modal BattleHistoryDialog opens at this
    ''' dialog's location and size and is disposed once it closes; with none, ConfirmDialog shows an
    ''' empty message.
    ''' </summary>
    Private Sub cRichInfo_ShowDetail(ByVal sid As Integer, ByVal fid As Integer) Handles cList.SelectRow
        Dim ds As ArrayList, view As BattleHistoryDialog

        Select Case cRichName
            Case "殿堂入りモンスター"
                ds = Globals.Trophies.GetTrainingResults(cList.GetCellText(sid, "ID"))

                If ds.Count > 0 Then
                    view = New BattleHistoryDialog(Location, Size, ds)
                    view.ShowDialog()
                    view.Dispose()
                Else
                    ConfirmDialog.ShowMessage(DisplayPicture, "", False)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Opens on the トロフィ view: the grid is loaded with trophy rows here, and cRichName is set to
    ''' match at the end.
    ''' </summary>
    Public Sub New(ByVal location As Point, ByVal size As Size, Optional ByVal closeStr As String = "閉じる")
        MyBase.New(location, size, closeStr)
        OkButtonEnabled = True

        '情報一覧の生成
        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        With cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("トロフィ一覧"), Globals.Trophies.GetTrophyRows())
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)

        '探索などの項目の生成
        Dim eID As String() = {"トロフィ", "コア", "マテリアル", "モンスター", "技", "装備", "アビリティ", "探索", "大会", "殿堂入りモンスター"}
        ' eX(i) and eY(i) pair with eID(i) and go to SetImages along with 50, 50; e.g. index 3,
        ' モンスター, passes 0 and 2.
        Dim eX As Integer() = {0, 1, 1, 0, 0, 1, 2, 0, 2, 2}
        Dim eY As Integer() = {0, 0, 1, 2, 1, 2, 0, 3, 1, 2}
        For cI As Integer = 0 To 9
            ' One row of buttons at y 500, 60 pixels apart from x 50, so button 9 starts at x 590;
            ' each button also gets its own index.
            cSButton(cI) = New GraphicalButton(New Point(50 + cI * 60, 500), New Size(50, 50), GraphicalButton.ButtonMode.PixelMask, cI)
            With cSButton(cI)
                .SetImages(DisplayPicture.Image, Globals.Images.GetImage("情報base"), Globals.Images.GetImage("情報over"), 50, 50, eX(cI), eY(cI), eID(cI))

                .Visible = True
                .Enabled = True
            End With
            ' Only Notified does any work; MessageRaised and Released go to empty handlers.
            AddHandler cSButton(cI).Notified, AddressOf cSButton_Notified
            AddHandler cSButton(cI).MessageRaised, AddressOf cSButton_MessageRaised
            AddHandler cSButton(cI).Released, AddressOf cSButton_Released
            DisplayPicture.Controls.Add(cSButton(cI))
        Next
        cRichName = "トロフィ"
    End Sub
End Class
Partial Public Class BattleHistoryDialog : Inherits MessageDialog
    Private WithEvents cList As GridControl
    ''' <summary>
    ''' The list goes straight to LoadData under the 戦闘履歴 headers; TrophyScreen opens this dialog
    ''' only when it has at least one row.
    ''' </summary>
    Public Sub New(ByVal location As Point, ByVal size As Size, ByVal list As ArrayList, Optional ByVal closeStr As String = "閉じる")
        MyBase.New(location, size, closeStr)
        OkButtonEnabled = True
        CloseButtonEnabled = True
        '情報一覧の生成
        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        With cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("戦闘履歴"), list)
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)
        AddHandler cList.SelectRow, AddressOf cRichInfo_ShowDetail
    End Sub
    ''' <summary>
    ''' The history rows (date, tournament, rank, result) carry no ID and the list has no check
    ''' column, so a click has no further detail to open: each row already shows the whole record.
    ''' </summary>
    Private Sub cRichInfo_ShowDetail(ByVal sid As Integer, ByVal fid As Integer)
    End Sub
End Class
Partial Public Class TournamentSchedule : Inherits MessageDialog
    Private WithEvents cList As GridControl
    Private cButton() As GraphicalButton = New GraphicalButton(7) {}
    ''' <summary>
    ''' predID is a 0-based button index, so 1 + predID is the week count shown on the caption, e.g.
    ''' the third button sends 3.
    ''' </summary>
    Private Sub eMonsterOnly() Handles Me.Confirmed
        Globals.Items.SetSlotAssignment(mID, CharacterStats.Phase2.Stage1, pID, 1 + predID, 0, 0)
    End Sub
    Private mID As Integer, pID As Integer, predID As Integer
    Public Sub New(ByVal location As Point, ByVal size As Size, ByVal monsterID As Integer, Optional ByVal closeStr As String = "閉じる")
        MyBase.New(location, size, closeStr)
        ' OK starts disabled, and only cList_SelectRow enables it after storing a checked row's id
        ' in pID.
        OkButtonEnabled = False

        mID = monsterID
        '情報一覧の生成
        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        With cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("アルバイト"), Globals.Trophies.GetTournamentEntries(monsterID))
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)

        ' 0 matches button 0, the only one drawn pressed below; cRichChoice then keeps exactly one
        ' week button pressed.
        predID = 0
        For i As Integer = 0 To 7
            cButton(i) = New GraphicalButton(New Point(320, 50 + i * 30), New Size(120, 25), GraphicalButton.ButtonMode.Toggle, i)
            With cButton(i)
                .FontSize = 14
                .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), (i + 1).ToString & "週間", False, True)

                .Visible = True
                .Enabled = True
                If i = 0 Then
                    .ShowPressedImage = True
                Else
                    .ShowPressedImage = False
                End If
            End With
            AddHandler cButton(i).Changed, AddressOf cRichChoice
            DisplayPicture.Controls.Add(cButton(i))
        Next
        DrawCaption("大会スケジュール", 450, 50, 350, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        ' The schedule for this monster is drawn once here and is not redrawn when a row or week
        ' is chosen.
        DrawCaption(Globals.Trophies.BuildTournamentSchedule(mID, False), 450, 80, 350, 400, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        AddHandler cList.SelectRow, AddressOf cList_SelectRow
    End Sub
    ''' <summary>
    ''' A checked row picks the part-time job sent by eMonsterOnly; unchecking turns OK off.
    ''' </summary>
    Private Sub cList_SelectRow(ByVal row As Integer, ByVal column As Integer)
        If cList.IsRowChecked(row) Then
            pID = CInt(cList.GetCellText(row, "ID"))
            OkButtonEnabled = True
        Else
            OkButtonEnabled = False
        End If
    End Sub
    Private Sub cRichChoice(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender's Tag is used as the index into cButton and is compared with predID after
        ' implicit conversion.
        Dim msg As String = CType(sender, PictureBox).Tag
        ' Clicking the chosen week keeps it pressed, so the choice cannot be cleared; another
        ' button releases the old one and moves predID, e.g. from 0 to 4 gives 5 weeks.
        If msg = predID Then
            cButton(msg).ShowPressedImage = True
        Else
            cButton(predID).ShowPressedImage = False
            cButton(msg).ShowPressedImage = True
            predID = msg
        End If

    End Sub
End Class
