''' <summary>
''' Modal message box over a screen's picture, built on MessageForm. The 480x320 form is centred on
''' the owner, and its background is the "messageform" setting's image (1 to 5) or a dimmed copy
''' of the owner with a gold border, as the screens that build a MessageForm themselves do.
''' </summary>
Module ConfirmDialog

    ''' <summary>
    ''' はい/いいえ(withCancel = False ならOKのみ)のメッセージを表示する
    ''' </summary>
    ''' <returns>はい(OK)が押されたらTrue</returns>
    Public Function ShowMessage(ByVal owner As Control, ByVal message As String, ByVal withCancel As Boolean) As Boolean
        Dim f As MessageForm = CreateForm(owner)
        f.ShowMessage(message, withCancel)
        ShowMessage = (f.ShowDialog() = DialogResult.OK)
        f.Dispose()
    End Function

    ''' <summary>
    ''' 表示のみのメッセージ。rowTop の高さに leftText を左、rightText を中央から表示する
    ''' </summary>
    Public Sub ShowMessage(ByVal owner As Control, ByVal message As String, ByVal leftText As String, ByVal rightText As String, ByVal rowTop As Integer)
        Dim f As MessageForm = CreateForm(owner)
        f.ShowMessage(message, rowTop, leftText, rightText, "")
        f.ShowDialog()
        f.Dispose()
    End Sub

    ''' <summary>
    ''' 一覧から一行を選ばせる。OKなら選んだ行の idColumn の値を selectedId に入れる
    ''' </summary>
    ''' <returns>OKで閉じたらTrue</returns>
    Public Function ShowMessage(ByVal owner As Control, ByVal message As String, ByVal rows As ArrayList, ByVal tableName As String, ByRef selectedId As Integer, ByVal idColumn As String) As Boolean
        Dim f As MessageForm = CreateForm(owner)
        f.ShowMessage(message, rows, tableName, idColumn)
        ShowMessage = False
        If f.ShowDialog() = DialogResult.OK Then
            selectedId = CInt(f.GetResult())
            ShowMessage = True
        End If
        f.Dispose()
    End Function

    Private Function CreateForm(ByVal owner As Control) As MessageForm
        Dim id As Integer = CInt(Globals.Effects("messageform"))
        Dim offset As New Point((owner.Width - 480) \ 2, (owner.Height - 320) \ 2)
        Dim ib As New Bitmap(480, 320)
        Dim g As Graphics = Graphics.FromImage(ib)
        If id < 1 OrElse id > 5 Then
            Dim b As Bitmap = Helpers.CaptureControl(owner)
            Helpers.OverlayColorMatrix(b, ib, offset, New Size(480, 320), Color.Black, 50)
            Helpers.DrawBorder(g, ib.Width, ib.Height, 1, Color.Gold)
            b.Dispose()
        Else
            g.DrawImage(Globals.Images.GetImage("メッセージ画面" & id), 0, 0, New Rectangle(0, 0, 480, 320), GraphicsUnit.Pixel)
        End If
        g.Dispose()

        Dim lo As Point = owner.PointToScreen(owner.Bounds.Location)
        ' MessageForm copies the background, so the bitmap can go once the form is made.
        CreateForm = New MessageForm(New Point(offset.X + lo.X, offset.Y + lo.Y), ib, "はい", "いいえ")
        ib.Dispose()
    End Function

End Module
