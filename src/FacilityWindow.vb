' Lets the player pick a facility kind to build at the given facility, showing five element gauge
' values with material icons beside them and a 70x70 preview of the hovered row. A checked row
' enables OK only if the matching gauge holds enough material. On Confirmed the same amount is
' deducted and the chosen kind is stored for the facility. SelectFacility and PlaceFacility read
' the same two GetMaterialStat values, so the check and the deduction use one amount.
Partial Public Class FacilityWindow
    Inherits MessageDialog
    '種類：施設設置
    Private WithEvents cList As GridControl
    Private selectedId As Integer
    ''' <summary>
    ''' The facility ID from the constructor; the local facilityId in ShowPreview is a row ID, not
    ''' this value.
    ''' </summary>
    Private facility As Integer
    Public Sub New(ByVal lib_location As Point, ByVal lib_size As Size, ByVal _facilityID As Integer, Optional ByVal lib_text As String = "閉じる")
        MyBase.New(lib_location, lib_size, lib_text)
        OkButtonEnabled = False
        facility = _facilityID

        '選択可能リスト生成
        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        With cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            ' The rows come from GetFacilityRows(GetFacilityStat(facility, Physical)), and PlaceFacility passes
            ' that same value to SetFacilityKind.
            .LoadData(Globals.Table.GetHeadersNamed("施設設置"), Globals.Trophies.GetFacilityRows(Globals.Trophies.GetFacilityStat(facility, SessionData.ActionType.Physical)))
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)

        'テキスト表示
        DrawCaption(CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.None)), 650, 70, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        DrawCaption(CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.Fire)), 650, 100, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        DrawCaption(CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.Water)), 650, 130, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        DrawCaption(CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.Wind)), 650, 160, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        DrawCaption(CStr(Globals.Monsters.GetGaugeValue(GameDataStore.Element.Earth)), 650, 190, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        '素材数
        For i As Integer = 0 To 4
            DrawOverlay(Globals.Images.GetImage("素材"), 750, 75 + (i * 30), 0, 15 * i, 15, 15, False)
        Next
        '文字列
        DrawCaption("施設の設置には、同属性の素材が必要です" & vbCrLf, 50, 500, 600, 40, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        AddHandler cList.MouseLeft, AddressOf ClearPreview
    End Sub

    Private Sub ShowPreview(ByVal row As Integer, ByVal column As Integer) Handles cList.MouseRowChanged
        ' Draws for every hovered row, whatever its ID.
        Dim facilityId As Integer = cList.GetCellText(row, "ID")
        Dim imageName As String = Globals.Trophies.GetMaterialName(facilityId)

        ' A thumbnail stored under the material name is preferred; otherwise the full image of
        ' that name is drawn, scaled into the same 70x70 box.
        If Globals.Thumbnails.ContainsKey(imageName) Then
            DrawOverlay(Globals.Thumbnails.GetImage(imageName), 700, 250, 0, 0, 70, 70, True)
        Else
            DrawOverlay(Globals.Images.GetImage(imageName), 700, 250, 0, 0, 70, 70, True)
        End If
        DisplayPicture.Refresh()
    End Sub

    ''' <summary>
    ''' Erases the 70x70 image that ShowPreview draws.
    ''' </summary>
    Private Sub ClearPreview()
        CopyBackground(700, 250, 70, 70)
        DisplayPicture.Refresh()
    End Sub

    Private Sub SelectFacility(ByVal row As Integer, ByVal column As Integer) Handles cList.SelectRow
        If cList.IsRowChecked(row) Then
            ' The ID is stored before the material check, so a checked row that fails the check
            ' still replaces selectedId while OK stays disabled.
            selectedId = cList.GetCellText(row, "ID")

            ' OK is enabled only when the gauge value is at least the second GetMaterialStat value, so an
            ' equal amount is enough. The check runs again on every row selection.
            If Globals.Monsters.GetGaugeValue(Globals.Trophies.GetMaterialStat(selectedId, MaterialInfo.Element.Fire)) >= Globals.Trophies.GetMaterialStat(selectedId, MaterialInfo.Element.Dark) Then
                OkButtonEnabled = True
            Else
                OkButtonEnabled = False
            End If
        Else
            OkButtonEnabled = False
        End If
    End Sub


    ''' <summary>
    ''' Deducts material before adding the facility; the deduction uses the GetMaterialStat pair
    ''' that SelectFacility compared, and the placement uses the constructor facility's Physical and
    ''' Mental values together with the selected row ID.
    ''' </summary>
    Private Sub PlaceFacility() Handles MyBase.Confirmed
        '素材減少
        Globals.Monsters.ReduceGauge(Globals.Trophies.GetMaterialStat(selectedId, MaterialInfo.Element.Fire), Globals.Trophies.GetMaterialStat(selectedId, MaterialInfo.Element.Dark))
        '施設追加
        Globals.Trophies.SetFacilityKind(Globals.Trophies.GetFacilityStat(facility, SessionData.ActionType.Physical), Globals.Trophies.GetFacilityStat(facility, SessionData.ActionType.Mental), selectedId)
    End Sub
End Class
