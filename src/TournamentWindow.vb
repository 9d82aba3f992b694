''' <summary>
''' Works the same way as DojoWindow, with the description panel on the right: a checkable grid of
''' the skills passed in, the description of the hovered row, and the facility's schedule below it.
''' A checked row stores its ID and enables OK. On Confirmed, that skill is registered under Stage6
''' for the facility and owner from the constructor.
''' </summary>
Public Class TournamentWindow
    Inherits MessageDialog

    ''' <summary>
    ''' Every row and mouse-leave event in this class is bound by a Handles clause on this
    ''' WithEvents field, so assigning a new grid to it moves those bindings to the new grid.
    ''' </summary>
    Private WithEvents cList As GridControl
    Private selectedId As Integer '技
    Private facilityId As Integer
    Private ownerId As Integer

    Public Sub New(ByVal lib_location As Point, ByVal lib_size As Size, ByVal _facility_ID As Integer, ByVal _owner_ID As Integer, ByVal _items As ArrayList, Optional ByVal lib_text As String = "閉じる")
        MyBase.New(lib_location, lib_size, lib_text)
        ' OK stays disabled until SelectSkill sees a checked row.
        OkButtonEnabled = False
        facilityId = _facility_ID
        ownerId = _owner_ID
        '選択可能リスト生成
        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        With cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("特訓"), _items)
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)

        '項目リスト
        DrawCaption("大会スケジュール", 620, 250, 180, 20, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        ' Passes True to BuildTournamentSchedule, while DojoWindow passes False for the same caption.
        DrawCaption(Globals.Trophies.BuildTournamentSchedule(facilityId, True), 620, 270, 180, 400, Color.White, StringAlignment.Near, StringAlignment.Near, True)

    End Sub

    ''' <summary>
    ''' Restores 180x140 from (620,50), the area covered by ShowDescription's heading (20 high) and
    ''' body (120 high from y 70).
    ''' </summary>
    Private Sub ClearDescription() Handles cList.MouseLeft
        CopyBackground(620, 50, 180, 140)
        DisplayPicture.Refresh()
    End Sub

    Private Sub ShowDescription(ByVal row As Integer, ByVal column As Integer) Handles cList.MouseRowChanged
        Dim skillId As Integer = cList.GetCellText(row, "ID")
        ' IDs of 0 or less draw nothing and leave any earlier description showing.
        If skillId > 0 Then
            DrawCaption("技の効果", 620, 50, 180, 20, Color.White, StringAlignment.Near, StringAlignment.Near, True)
            DrawCaption(Globals.Items.GetSkillDescription(skillId), 620, 70, 180, 120, Color.White, StringAlignment.Near, StringAlignment.Near, True)
            DisplayPicture.Refresh()

        End If

    End Sub

    ''' <summary>
    ''' Unchecking a row disables OK but leaves selectedId at the last checked row's ID.
    ''' </summary>
    Private Sub SelectSkill(ByVal row As Integer, ByVal column As Integer) Handles cList.SelectRow
        If cList.IsRowChecked(row) Then
            selectedId = cList.GetCellText(row, "ID")
            OkButtonEnabled = True
        Else
            OkButtonEnabled = False
        End If
    End Sub

    Private Sub RegisterSchedule() Handles MyBase.Confirmed
        ' The fourth argument is GetSkillLevelValue of the selected skill with ProgressKind.Tier. The last
        ' argument is always 0.
        Globals.Items.SetSlotAssignment(facilityId, CharacterStats.Phase2.Stage6, selectedId, Globals.Items.GetSkillLevelValue(selectedId, TrainingProgress.ProgressKind.Tier), ownerId, 0)
    End Sub
End Class
