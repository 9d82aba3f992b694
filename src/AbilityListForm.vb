' Lists abilities in a grid and activates the chosen one when the dialog is confirmed. The
' constructor loads the caller's rows under the アビリティ headers and routes row selection to
' List_SelectRow, which stores the ID of a checked row in selectedAbility. ApplyAbility then
' activates that perk on Confirmed.
Partial Public Class AbilityListForm
    Inherits MessageDialog
    Private WithEvents cList As GridControl
    Private selectedAbility As Integer

    Public Sub New(ByVal formLocation As Point, ByVal formSize As Size, ByRef rows As ArrayList, Optional ByVal buttonText As String = "閉じる")
        MyBase.New(formLocation, formSize, buttonText)
        ' OK stays off until List_SelectRow accepts a checked row, so selectedAbility is 0 until
        ' then.
        Me.OkButtonEnabled = False

        Me.cList = New GridControl(New Point(50, 50), Me.DisplayPicture.Image, False)
        With Me.cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("アビリティ"), rows)
            .Enabled = True
            .Visible = True
        End With

        Me.DisplayPicture.Controls.Add(Me.cList)

        AddHandler Me.cList.SelectRow, AddressOf Me.List_SelectRow
    End Sub

    ''' <summary>
    ''' A checked row is chosen. OK is enabled only when its 必要pt is within the current ability
    ''' points (the list marks dearer rows in red).
    ''' </summary>
    Private Sub List_SelectRow(ByVal row As Integer, ByVal column As Integer)
        If Me.cList.IsRowChecked(row) Then
            Me.selectedAbility = CInt(Me.cList.GetCellText(row, "ID"))
            Me.OkButtonEnabled = CInt(Me.cList.GetCellText(row, "必要pt")) <= Globals.Trophies.GetAbility()
        Else
            Me.OkButtonEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' The ability value is set to the chosen perk's Level field rather than reduced by its 必要pt.
    ''' </summary>
    Private Sub ApplyAbility() Handles MyBase.Confirmed
        '選択されたアビリティを有効にする
        Globals.Trophies.ActivatePerk(Me.selectedAbility)

        '行動を返す
        Globals.Trophies.SetAbility(Globals.Trophies.GetPerkValue(Me.selectedAbility, ItemRecord.RecordField.Level))
    End Sub
End Class
