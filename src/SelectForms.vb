' Two grid selection dialogs are built the same way: each loads the caller's rows under a named
' header set and stores the ID of the checked row for the caller to read after OK.
' MaterialSelectForm, opened by CraftingForm's slots, can require a gauge to cover a material's
' cost. MonsterSelectForm draws a description panel for the row under the mouse and clears it when
' the mouse leaves the list.
Option Strict Off
Option Explicit On

Public Class MaterialSelectForm
    Inherits MessageDialog

    Private WithEvents cList As GridControl
    ''' <summary>
    ''' Keeps the last accepted ID; unchecking a row only disables OK.
    ''' </summary>
    Private selectedId As Integer
    Private purpose As String

    Public Function GetSelectedId() As Integer
        Return Me.selectedId
    End Function

    ''' <summary>
    ''' tableName names both the grid headers and the purpose that List_SelectRow checks.
    ''' </summary>
    Public Sub New(ByVal formLocation As Point, ByVal formSize As Size, ByRef rows As ArrayList, Optional ByVal buttonText As String = "閉じる", Optional ByVal tableName As String = "研究")
        MyBase.New(formLocation, formSize, buttonText)
        Me.OkButtonEnabled = False

        'スクロールの挙動決定
        Me.purpose = tableName

        Me.cList = New GridControl(New Point(50, 50), Me.DisplayPicture.Image, False)
        With Me.cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed(tableName), rows)
            .Enabled = True
            .Visible = True
        End With

        Me.DisplayPicture.Controls.Add(Me.cList)
    End Sub

    Private Sub List_SelectRow(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles cList.SelectRow
        If Me.cList.IsRowChecked(rowIndex) = True Then
            Me.selectedId = CType(cList.GetCellText(rowIndex, "ID"), Integer)

            '加工装置の場合、ゲージがコストに足りているときだけ選択可能
            Select Case Me.purpose

                Case "加工装置"
                    ' For 加工装置, the gauge of the material's element (its Cost field) must be at
                    ' least its completion cost. A gauge of 30 against a cost of 40 keeps OK off.
                    If Globals.Monsters.GetGaugeValue(CType(Globals.Monsters.GetCompanionValue(Me.selectedId, ItemState.StatKind.Cost), GameDataStore.Element)) >= Globals.Monsters.GetCompanionCompletionCost(Me.selectedId) Then
                        Me.OkButtonEnabled = True
                    Else
                        Me.OkButtonEnabled = False
                    End If
                ' Any other purpose accepts every checked row.
                Case Else
                    Me.OkButtonEnabled = True
            End Select
        Else
            Me.OkButtonEnabled = False
        End If
    End Sub
End Class

Partial Public Class MonsterSelectForm
    Inherits MessageDialog

    Private WithEvents cList As GridControl
    Private selectedMonsterId As Integer

    Public Function GetSelectedMonsterId() As Integer
        Return Me.selectedMonsterId
    End Function

    Public Sub New(ByVal formLocation As Point, ByVal formSize As Size, ByRef rows As ArrayList, Optional ByVal buttonText As String = "閉じる")
        MyBase.New(formLocation, formSize, buttonText)
        Me.OkButtonEnabled = False

        Me.cList = New GridControl(New Point(50, 50), Me.DisplayPicture.Image, False)
        With Me.cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("モンスター作成"), rows)
            .Enabled = True
            .Visible = True
        End With

        Me.DisplayPicture.Controls.Add(Me.cList)

        ' MouseLeft is wired here, and the other grid events through Handles.
        AddHandler Me.cList.MouseLeft, AddressOf Me.List_MouseLeft
    End Sub

    Private Sub List_MouseRowChanged(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles cList.MouseRowChanged
        '説明再描画
        Dim zidx As Integer = CType(Me.cList.GetCellText(rowIndex, "ID"), Integer)
        Dim zname As String

        '説明描画位置初期化
        Me.CopyBackground(600, 30, 200, 570)

        '説明描画
        zname = Globals.Items.GetCreatureName(CType(Me.cList.GetCellText(rowIndex, "ID"), Integer))
        ' The creature image is drawn with its bottom edge at y 160, so a 60 px tall image starts
        ' at 100. The compatibility text follows at 160 and the learnable moves at 360, all inside
        ' the area cleared from y 30.
        Me.DrawOverlay(Globals.Images.GetImage(zname), 600, 160 - Globals.Images.GetImageSize(zname).Height, 0, 0, Globals.Images.GetImageSize(zname).Width, Globals.Images.GetImageSize(zname).Height, True)
        Me.DrawCaption(Globals.Items.DescribeCompatibility(CType(Me.cList.GetCellText(rowIndex, "ID"), Integer)), 600, 160, 200, 200, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        Me.DrawCaption(Globals.Items.BuildLearnableMoves(CType(Me.cList.GetCellText(rowIndex, "ID"), Integer)), 600, 360, 200, 200, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        Me.DisplayPicture.Refresh()
    End Sub

    ''' <summary>
    ''' Erases the description area that List_MouseRowChanged draws.
    ''' </summary>
    Private Sub List_MouseLeft()
        Me.CopyBackground(600, 30, 200, 570)
        Me.DisplayPicture.Refresh()
    End Sub

    Private Sub List_SelectRow(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles cList.SelectRow
        If Me.cList.IsRowChecked(rowIndex) = True Then
            ' Any checked row enables OK, with no further check.
            Me.selectedMonsterId = CType(Me.cList.GetCellText(rowIndex, "ID"), Integer)
            Me.OkButtonEnabled = True
        Else
            Me.OkButtonEnabled = False
        End If
    End Sub
End Class
