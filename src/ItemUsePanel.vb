''' <summary>
''' Lets the player check a companion row in a grid, pick how many to use (1 to 10) and one of four
''' input methods, then on confirmation adds experience to that companion and stores a
''' colon-separated result. Checking a row enables only as many count buttons as that companion's
''' stored count allows, and choosing a count enables OK. Each button group behaves as a single
''' choice, because setting one button's pressed image first clears the others in its group.
''' GetResult returns an empty string until the dialog has been confirmed.
''' </summary>
Public Class ItemUsePanel : Inherits MessageDialog
    Private WithEvents cList As GridControl
    ''' <summary>
    ''' There are ten count buttons (indices 0 to 9) and four input-method buttons (indices 0 to 3),
    ''' and both click handlers treat the sender's Tag as the button's index.
    ''' </summary>
    Private btGroupCk1(9), btClassCk1(3) As GraphicalButton
    Private mnSelectID As Integer
    Private mcsEnterStone As String = ""

    Public Sub New(ByVal inLocation As Point, ByVal inSize As Size, ByVal inStage As Integer, Optional ByVal inCloseName As String = "閉じる")
        MyBase.New(inLocation, inSize, inCloseName)
        ' OK stays off until a count button is clicked, so the dialog cannot be confirmed without
        ' a chosen count.
        OkButtonEnabled = False
        With Me

            cList = New GridControl(New Point(50, 50), .DisplayPicture.Image, False)
            With cList
                .[ReadOnly] = False
                .VisibleRows = 21
                .SetScrollImage(Globals.Images.GetImage("スクロール"))
                ' Rows are the companions for the given stage, and each row must have an "ID"
                ' cell, which the row handler reads.
                .LoadData(Globals.Table.GetHeadersNamed("研究"), Globals.Monsters.GetCompanionRowsByElement(inStage))
                .Enabled = True
                .Visible = True
            End With

            .DisplayPicture.Controls.Add(cList)


            .DrawCaption("使用個数", 580, 50, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            For mI = 0 To 9
                btGroupCk1(mI) = New GraphicalButton(New Point(580, 80 + mI * 30), New Size(80, 25), GraphicalButton.ButtonMode.Toggle, mI)
                With btGroupCk1(mI)
                    .FontSize = 14
                    .SetCaption(Me.DisplayPicture.Image, Globals.Images.GetImage("check"), (mI + 1) & "個", False, True)
                    .Visible = True
                    ' Count buttons start disabled and are enabled only after a row is checked.
                    .Enabled = False
                    AddHandler btGroupCk1(mI).Changed, AddressOf btGrCkClick
                End With
                .DisplayPicture.Controls.Add(btGroupCk1(mI))
            Next

            .DrawCaption("投入方法", 580, 410, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            Dim mcsLabel() As String = {"ゆっくり", "リズミカル", "ランダム", "投げ入れる"}
            For mI = 0 To 3
                btClassCk1(mI) = New GraphicalButton(New Point(580, 440 + mI * 30), New Size(150, 25), GraphicalButton.ButtonMode.Toggle, mI)
                With btClassCk1(mI)
                    .FontSize = 14
                    .SetCaption(Me.DisplayPicture.Image, Globals.Images.GetImage("check"), mcsLabel(mI), False, True)
                    .Visible = True
                    .Enabled = True
                    AddHandler btClassCk1(mI).Changed, AddressOf btStoneClassClick
                End With
                .DisplayPicture.Controls.Add(btClassCk1(mI))
            Next
            ' Pressing the first method in advance means btStoneClassClear returns 0 even if the
            ' player never picks a method.
            btClassCk1(0).ShowPressedImage = True

        End With
    End Sub

    Private Sub btGroupCkSet(ByVal inPosition As Integer)
        For mI = 0 To 9
            btGroupCk1(mI).ShowPressedImage = False
        Next
        btGroupCk1(inPosition).ShowPressedImage = True
    End Sub
    ''' <summary>
    ''' Returns the 1-based count of the first pressed count button, or 0 when none is pressed, and
    ''' changes no button state. For example, if the third button (index 2) is pressed, it returns
    ''' 3.
    ''' </summary>
    Private Function btGroupCkClear() As Integer
        Dim mResult As Integer = 0
        For mI = 0 To 9
            If btGroupCk1(mI).ShowPressedImage Then
                mResult = mI + 1
                Exit For
            End If
        Next
        Return mResult
    End Function
    ''' <summary>
    ''' 選択した進化の宝石の数によって、投入される宝石のボタンの状態を変更する
    ''' </summary>
    Private Sub setEnableGroupCheckButton(ByVal inGroupCheckCount As Integer)
        Dim mLimit As Integer = inGroupCheckCount
        ' The value is clamped to the ten buttons, so a count of 3 enables indices 0 to 2 and a
        ' count of 0 or less enables none.
        If mLimit > 10 Then mLimit = 10

        '投入個数ボタンの状態を設定する
        For mI = 0 To 9
            ' Every pressed mark is cleared, so a count chosen for the previous row cannot carry
            ' over to a new one.
            btGroupCk1(mI).ShowPressedImage = False
            If mI <= mLimit - 1 Then
                btGroupCk1(mI).Enabled = True
            Else
                btGroupCk1(mI).Enabled = False
            End If
        Next
    End Sub
    Private Sub btGrCkClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mnTagValue As String = CType(sender, PictureBox).Tag
        btGroupCkSet(mnTagValue)
        ' Any count click enables OK, and cList_MouseParentClick turns it off again on each row
        ' change.
        OkButtonEnabled = True
    End Sub
    Private Sub btStoneClassSet(ByVal inPosition As Integer)
        For mI = 0 To 3
            btClassCk1(mI).ShowPressedImage = False
        Next
        btClassCk1(inPosition).ShowPressedImage = True
    End Sub
    Private Function btStoneClassClear() As Integer
        Dim mResult As Integer = 0
        For mI = 0 To 3
            If btClassCk1(mI).ShowPressedImage Then
                mResult = mI
                Exit For
            End If
        Next
        Return mResult
    End Function
    Private Sub btStoneClassClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mnTagValue As Integer = CType(sender, PictureBox).Tag
        btStoneClassSet(mnTagValue)
    End Sub

    Private Sub cList_MouseParentClick(ByVal Number As Integer, ByVal LineNumber As Integer) Handles cList.SelectRow
        ' A checked row stores its ID and opens count buttons up to that companion's count, while
        ' an unchecked row disables all of them.
        If cList.IsRowChecked(Number) Then
            mnSelectID = cList.GetCellText(Number, "ID")
            setEnableGroupCheckButton(Globals.Monsters.GetCompanionValue(mnSelectID, ItemState.StatKind.Count))
        Else
            For mI = 0 To 9
                btGroupCk1(mI).ShowPressedImage = False
                btGroupCk1(mI).Enabled = False
            Next
        End If
        ' OK is turned off in both branches, so a count must be chosen again after every row
        ' change.
        OkButtonEnabled = False
    End Sub

    Private Sub materialSet() Handles MyBase.Confirmed
        ' The pressed count is read twice, here and on the next line, and nothing between the
        ' reads changes it. For example, ID 12 with the third count and the third method adds 3
        ' experience and stores "12:3:2".
        Globals.Monsters.AddCompanionExp(mnSelectID, btGroupCkClear())
        Me.mcsEnterStone = mnSelectID & ":" & btGroupCkClear() & ":" & btStoneClassClear()
    End Sub
    Public Function GetResult() As String
        Return mcsEnterStone
    End Function
End Class
