' Lists equipment in a grid and sells the checked item when the dialog is confirmed. Moving across
' rows shows an item's effect text in a label area; leaving the grid restores the checked item's
' text or blanks the area, and checking a row stores its ID and enables OK. Because ClosesWithOk
' is False, the dialog stays open after each sale and reloads the list, closing itself only when
' no items remain.
Partial Public Class SellPanel : Inherits MessageDialog
    Private WithEvents cList As GridControl
    Private mnSelectID As Integer

    Private Sub materialSet() Handles MyBase.Confirmed
        ' The sale price is the item's base Price scaled by its Magic stat as a percentage and
        ' rounded by CInt. For example, a Price of 1000 with Magic 75 gives 1000 * 0.75 = 750.
        Dim mnAmount As Integer = CInt(Globals.Monsters.GetManuscriptValue(Globals.Monsters.GetEquipmentStat(mnSelectID, SaveData.ItemStat.Value), ItemDefinition.DefinitionStat.Price) * (Globals.Monsters.GetEquipmentStat(mnSelectID, SaveData.ItemStat.Magic) / 100))

        Globals.Sounds.play("お金")
        Globals.Trophies.SetMoney(mnAmount)

        '項目の消去と、再度読み込み
        Globals.Monsters.RemoveEquipment(mnSelectID)

        ' OK stays off until another row is checked in the reloaded list.
        OkButtonEnabled = False
        ' The panel is disabled while the list reloads and re-enabled only if rows remain;
        ' otherwise the dialog closes.
        Me.DisplayPicture.Enabled = False
        Dim mcolItems As ArrayList = Globals.Monsters.GetDeployedEquipmentRows
        If mcolItems.Count > 0 Then
            cList.LoadData(Globals.Table.GetHeadersNamed("装備選択"), mcolItems)
            Me.DisplayPicture.Enabled = True
        Else
            '閉じる
            Me.Close()
        End If
    End Sub

    Public Sub New(ByVal inLocation As Point, ByVal inSize As Size, ByRef inItems As ArrayList, Optional ByVal inCloseName As String = "閉じる")
        MyBase.New(inLocation, inSize, inCloseName)
        OkButtonEnabled = False
        ClosesWithOk = False
        With Me

            cList = New GridControl(New Point(50, 50), .DisplayPicture.Image, False)
            With cList
                .[ReadOnly] = False
                .VisibleRows = 21
                .SetScrollImage(Globals.Images.GetImage("スクロール"))
                .LoadData(Globals.Table.GetHeadersNamed("装備選択"), inItems)
                .Enabled = True
                .Visible = True
            End With
            .DisplayPicture.Controls.Add(cList)

        End With
        AddHandler cList.MouseLeft, AddressOf cList_MouseLeft
    End Sub

    Private Sub showLabelParameter(ByVal inID As Integer)
        Me.DrawCaption(Globals.Monsters.GetEquipmentEffectText(inID), 650, 50, 150, 200, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        Me.DisplayPicture.Refresh()
    End Sub


    ''' <summary>
    ''' Leaving the list restores the checked item's effect, or erases the label area when no row
    ''' is checked (a sale reloads the list, which leaves none checked).
    ''' </summary>
    Private Sub cList_MouseLeft()
        ' An mnSelectID of 0 means no item is checked, which is the value set when a row is
        ' unchecked.
        If cList.SelectedIndex >= 0 AndAlso mnSelectID > 0 Then
            showLabelParameter(mnSelectID)
        Else
            Me.CopyBackground(650, 50, 150, 200)
            Me.DisplayPicture.Refresh()
        End If
    End Sub

    Private Sub cList_MouseClick(ByVal Number As Integer, ByVal LineNumber As Integer) Handles cList.MouseRowChanged
        ' Shows the effect of the row under the pointer without changing the stored selection.
        showLabelParameter(cList.GetCellText(Number, "ID"))
    End Sub

    Private Sub cList_MouseDblParentClick(ByVal Number As Integer, ByVal LineNumber As Integer) Handles cList.SelectRow
        If cList.IsRowChecked(Number) Then
            mnSelectID = cList.GetCellText(Number, "ID")
            showLabelParameter(mnSelectID)
            OkButtonEnabled = True
        Else
            OkButtonEnabled = False
            Me.CopyBackground(650, 50, 150, 200)
            Me.DisplayPicture.Refresh()
            ' Resetting the ID to 0 makes cList_MouseLeft blank the label area instead of
            ' redrawing an item that is no longer checked.
            mnSelectID = 0
        End If
    End Sub

End Class
