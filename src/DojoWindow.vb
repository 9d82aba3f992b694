' Shows a checkable grid of the skills passed in, the facility's tournament schedule, and the
' description of whichever skill row the mouse is over. Checking a row stores its ID and enables
' OK, and on Confirmed that ID is registered for the facility and owner given to the constructor.
' Leaving the grid erases the description area again.
Partial Public Class DojoWindow
    Inherits MessageDialog
    Private WithEvents cList As GridControl
    Private selectedId As Integer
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
            .LoadData(Globals.Table.GetHeadersNamed("道場"), _items)
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)

        '項目リスト
        DrawCaption("大会スケジュール", 400, 300, 400, 20, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        DrawCaption(Globals.Trophies.BuildTournamentSchedule(_facility_ID, False), 400, 320, 400, 150, Color.White, StringAlignment.Near, StringAlignment.Near, True)

        ' Mouse-leave is wired here with AddHandler, while the row events are bound through
        ' Handles on the WithEvents field.
        AddHandler cList.MouseLeft, AddressOf ClearDescription
    End Sub

    Private Sub ShowDescription(ByVal row As Integer, ByVal column As Integer) Handles cList.MouseRowChanged
        Dim skillId As Integer = cList.GetCellText(row, "ID")
        ' IDs of 0 or less draw nothing and leave any earlier description showing.
        If skillId > 0 Then
            ' The heading (y 300, 20 high) and the body (y 320, 150 high) together cover 250x170
            ' from (50,300), which is the rectangle ClearDescription restores.
            DrawCaption("技の効果", 50, 300, 250, 20, Color.White, StringAlignment.Near, StringAlignment.Near, True)
            DrawCaption(Globals.Items.GetSkillDescription(skillId), 50, 320, 250, 150, Color.White, StringAlignment.Near, StringAlignment.Near, True)
            DisplayPicture.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Erases the description area that ShowDescription draws.
    ''' </summary>
    Private Sub ClearDescription()
        CopyBackground(50, 300, 250, 170)
        DisplayPicture.Refresh()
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

    ''' <summary>
    ''' Reads the selectedId stored by SelectSkill; TournamentWindow makes the same call with Stage6
    ''' and a TrainingProgress Tier value.
    ''' </summary>
    Private Sub RegisterSchedule() Handles MyBase.Confirmed
        ' The fourth argument is GetEquipmentValue of the selected skill with DojoStat.Endurance. The last
        ' argument is always 0.
        Globals.Items.SetSlotAssignment(facilityId, CharacterStats.Phase2.Stage7, selectedId, Globals.Items.GetEquipmentValue(selectedId, DojoRecord.DojoStat.Endurance), ownerId, 0)
    End Sub
End Class
