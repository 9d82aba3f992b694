' Lets the user check a row in a grid and pick a count from 1 to 10, then applies that count to
' the row's ID when the dialog is confirmed. Checking a row enables as many count toggles as the
' row's stored count, up to 10, and clears any earlier pick. Pressing a toggle makes it the only
' pick and enables OK. Confirming adds companion experience and research progress for the stored
' id.
Partial Public Class UsagePanel
    Inherits MessageDialog

    'セットするスクロール
    Private WithEvents cList As GridControl
    'スクロールの使用するコスト
    Dim aList() As GraphicalButton = New GraphicalButton(9) {}

    ''' <summary>
    ''' Set only when a checked row is selected, so unchecking a row leaves the previous ID in
    ''' place.
    ''' </summary>
    Dim id As Integer

    Public Sub New(ByVal pos As Point, ByVal scrSize As Size, Optional ByVal closeMes As String = "閉じる")
        MyBase.New(pos, scrSize, closeMes)

        Me.OkButtonEnabled = False
        '載せているリストの生成
        Me.cList = New GridControl(New Point(50, 50), Me.DisplayPicture.Image, False)
        With Me.cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("研究"), Globals.Monsters.GetTrainingRows())
            .Enabled = True
            .Visible = True
        End With
        Me.DisplayPicture.Controls.Add(Me.cList)

        '使用量ラベルの生成
        Me.DrawCaption("使用個数", 580, 50, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        For i As Integer = 0 To 9
            aList(i) = New GraphicalButton(New Point(580, 80 + i * 30), New Size(80, 25), GraphicalButton.ButtonMode.Toggle, i)
            With aList(i)
                .FontSize = 14
                .SetCaption(Me.DisplayPicture.Image, Globals.Images.GetImage("check"), CStr(i + 1) & "個", False, True)
                .Visible = True
                .Enabled = False
                .Tag = i
                AddHandler aList(i).Changed, New GraphicalButton.StandardEventHandler(AddressOf CountButton_Changed)
            End With
            Me.DisplayPicture.Controls.Add(Me.aList(i))
        Next
    End Sub

    ''' <summary>
    ''' Clears every toggle before marking one, so GetSelectedCount never sees two picks.
    ''' </summary>
    Private Sub SelectCount(ByVal idx As Integer)
        For i As Integer = 0 To 9
            aList(i).ShowPressedImage = False
        Next
        aList(idx).ShowPressedImage = True
    End Sub

    ''' <summary>
    ''' Returns the 1-based count of the first pressed toggle, so toggle index 2 gives 3; returns 0
    ''' when none is pressed.
    ''' </summary>
    Private Function GetSelectedCount() As Integer
        Dim res As Integer = 0

        For i As Integer = 0 To 9
            If aList(i).ShowPressedImage Then
                res = i + 1
                Exit For
            End If
        Next

        Return res
    End Function

    ''' <summary>
    ''' A size of 14 is clamped to 10 and enables every toggle, while 3 enables indexes 0 to 2 (1個
    ''' to 3個).
    ''' </summary>
    Private Sub EnableCounts(ByVal size As Integer)
        Dim tmp As Integer = size
        If tmp > 10 Then
            tmp = 10
        End If
        For i As Integer = 0 To 9
            aList(i).ShowPressedImage = False
            If i <= tmp - 1 Then
                aList(i).Enabled = True
            Else
                aList(i).Enabled = False
            End If
        Next
    End Sub

    Private Sub cList_SelectRow(ByVal row As Integer, ByVal column As Integer) Handles cList.SelectRow
        If cList.IsRowChecked(row) Then
            id = CInt(cList.GetCellText(row, "ID"))
            EnableCounts(Globals.Monsters.GetCompanionValue(id, ItemState.StatKind.Count))
        Else
            EnableCounts(0)
        End If
        ' Any row change forces a new count pick before OK can be used.
        Me.OkButtonEnabled = False
    End Sub

    Private Sub CountButton_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ' Tag holds the loop index set in the constructor, which maps the sender back to its slot.
        Dim idx As String = CStr(DirectCast(sender, PictureBox).Tag)
        SelectCount(CInt(idx))
        Me.OkButtonEnabled = True
    End Sub

    Private Sub OnConfirmed() Handles MyBase.Confirmed
        ' Both calls pass the same selected count for the stored id.
        Globals.Monsters.AddCompanionExp(id, GetSelectedCount())
        Globals.Monsters.SetResearchProgress(id, GetSelectedCount())
    End Sub

End Class
