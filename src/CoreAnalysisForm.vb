' Lets the player pick one core from a grid and either analyse it or sell it. Hovering a row draws
' a sale-price caption, which ListLeave erases. Checking a row stores its ID in selsctCore and
' turns the OK and sell controls on or off. The Confirmed and sell-click handlers both act on that
' stored ID. Analysing enables the core and spends tickets by its rank, while selling pays rank
' squared times 1000 and removes the core; each shows a modal message form over a 480x320
' backdrop.
Partial Public Class CoreAnalysisForm

    ''' <summary>
    ''' ID of the last checked row; coreD and coreSell both act on it, and their controls are
    ''' enabled only while a row is checked.
    ''' </summary>
    Private selsctCore As Integer
    Public Sub New(ByVal p As Point, ByVal s As Size, ByRef list As ArrayList, Optional ByVal canseltext As String = "閉じる")
        MyBase.New(p, s, canseltext)
        ' Stays off until a checked core passes the ticket check in coreSelect.
        Me.OkButtonEnabled = False
        Me.cList = New GridControl(New Point(50, 50), Me.DisplayPicture.Image, False)
        With Me.cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("コア"), list)
            .Enabled = True
            .Visible = True
        End With
        Me.DisplayPicture.Controls.Add(Me.cList)
        ' Placed 100 px in from the right and 70 px up from the bottom; it stays non-interactive
        ' until a core of rank 2 or more is checked.
        Me.cSell = New GraphicalLabelControl(New Point(Me.Size.Width - 100, Me.Size.Height - 70), New Size(80, 25))
        With Me.cSell
            .Caption = "売却"
            .CaptionSize = 14
            .SetSourceImage(Me.DisplayPicture.Image)
            .Interactive = False
        End With
        Me.DisplayPicture.Controls.Add(Me.cSell)

        Dim m As String = "分析したコアは情報のコアの項目で見ることができます" & vbNewLine & _
        "一度モンスターに埋め込むと、再び分析する必要があります" & vbNewLine & _
        "レベル2以上のコアは売却できます"
        Me.DrawCaption(m, 50, 500, 600, 40, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        ' Without this, the hover caption drawn by coreList would stay on screen after the pointer
        ' leaves the grid.
        AddHandler Me.cList.MouseLeft, AddressOf ListLeave
    End Sub
    Private Sub coreList(ByVal n As Integer, ByVal t As Integer) Handles cList.MouseRowChanged
        Dim id As Integer = Me.cList.GetCellText(n, "ID")
        Dim s As Integer = Globals.Monsters.GetFacilityValue(id, CoreData.CoreAttribute.Rank)

        If s = 1 Then
            ' Drawn in the same 200x100 box at (600, 50) that ListLeave restores, so either
            ' caption can be erased there.
            Me.DrawCaption("売却できません", 600, 50, 200, 100, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            Exit Sub
        End If
        ' The price is rank squared times 1000, so rank 3 gives 9 * 1000 = 9000; the ^ result is a
        ' Double converted back to Integer.
        Dim sellP As Integer = s ^ 2 * 1000
        Me.DrawCaption(sellP & "で売却できます ", 600, 50, 200, 100, Color.White, StringAlignment.Near, StringAlignment.Center, True)
    End Sub
    ''' <summary>
    ''' Erases the sale-price caption that coreList draws when the mouse leaves the list.
    ''' </summary>
    Private Sub ListLeave()
        Me.CopyBackground(600, 50, 200, 100)
        Me.DisplayPicture.Refresh()
    End Sub
    Private Sub coreSelect(ByVal n As Integer, ByVal t As Integer) Handles cList.SelectRow
        If Me.cList.IsRowChecked(n) = True Then
            ' Kept after this handler returns so the confirm and sell handlers know which core to
            ' act on.
            Me.selsctCore = Me.cList.GetCellText(n, "ID")

            ' OK needs enough tickets for this core's rank; the count 1 matches the single ticket
            ' AdjustTicket takes in coreD.
            If Globals.Trophies.HasEnoughTickets(Globals.Monsters.GetFacilityValue(Me.selsctCore, CoreData.CoreAttribute.Rank), 1) = True Then
                Me.OkButtonEnabled = True
            Else
                Me.OkButtonEnabled = False
            End If

            ' Rank 1 cores cannot be sold, the same rule behind the caption coreList shows for
            ' them.
            If Globals.Monsters.GetFacilityValue(Me.selsctCore, CoreData.CoreAttribute.Rank) > 1 Then
                Me.cSell.Interactive = True
            Else
                Me.cSell.Interactive = False
            End If
        Else
            ' Unchecking disables both actions but leaves selsctCore holding the previous ID.
            Me.OkButtonEnabled = False
            Me.cSell.Interactive = False
        End If
    End Sub
    Private Sub coreD() Handles MyBase.Confirmed
        Globals.Monsters.EnableFacility(Me.selsctCore)
        Globals.Trophies.AdjustTicket(Globals.Monsters.GetFacilityValue(Me.selsctCore, CoreData.CoreAttribute.Rank), 1)
        Dim id As Integer = Globals.Effects("messageform")
        Dim ib As New Bitmap(480, 320)
        Dim g As Graphics = Graphics.FromImage(ib)
        ' Effect values 1 to 5 pick a stock backdrop image; any other value builds one from a
        ' darkened snapshot of the form with a gold border.
        If id < 1 OrElse id > 5 Then
            Dim b As Bitmap = Helpers.CaptureControl(Me.DisplayPicture)
            ' The region at (160, 137) is the same offset used below to place the dialog, so the
            ' darkened patch sits under it.
            Helpers.OverlayColorMatrix(b, ib, New Point(160, 137), New Size(480, 320), Color.Black, 50)
            Helpers.DrawBorder(g, ib.Width, ib.Height, 1, Color.Gold)
            b.Dispose()
        Else
            g.DrawImage(Globals.Images.GetImage("メッセージ画面" & id), 0, 0, New Rectangle(0, 0, 480, 320), GraphicsUnit.Pixel)
        End If
        ' The Graphics is released before MessageForm gets the bitmap; the bitmap itself is
        ' disposed only after the dialog closes.
        g.Dispose()

        Dim lo As Point = Me.DisplayPicture.PointToScreen(Me.DisplayPicture.Bounds.Location)
        Dim lp As New Point(160 + lo.X, 137 + lo.Y)

        Dim f As New MessageForm(lp, ib, "はい", "いいえ")
        f.ShowMessage("コアの解析が終わりました", 40, Globals.Monsters.GetFacilityDescription(Me.selsctCore, 0), Globals.Monsters.GetFacilityDescription(Me.selsctCore, 1), "結果は情報のコアの一覧でも見ることができます")
        f.ShowDialog()
        f.Dispose()

        ib.Dispose()
    End Sub
    Private Sub coreSell() Handles cSell.LeftClicked
        Dim id As Integer = Globals.Effects("messageform")
        Dim ib As New Bitmap(480, 320)
        Dim g As Graphics = Graphics.FromImage(ib)
        If id < 1 OrElse id > 5 Then
            Dim b As Bitmap = Helpers.CaptureControl(Me.DisplayPicture)
            Helpers.OverlayColorMatrix(b, ib, New Point(160, 137), New Size(480, 320), Color.Black, 50)
            Helpers.DrawBorder(g, ib.Width, ib.Height, 1, Color.Gold)
            b.Dispose()
        Else
            g.DrawImage(Globals.Images.GetImage("メッセージ画面" & id), 0, 0, New Rectangle(0, 0, 480, 320), GraphicsUnit.Pixel)
        End If
        g.Dispose()

        Dim lo As Point = Me.DisplayPicture.PointToScreen(Me.DisplayPicture.Bounds.Location)
        Dim s As Integer = Globals.Monsters.GetFacilityValue(Me.selsctCore, CoreData.CoreAttribute.Rank)
        ' Same rank-squared price as the hover caption, so a rank 2 core sells for 4000.
        Dim sellP As Integer = s ^ 2 * 1000
        Dim lp As New Point(160 + lo.X, 137 + lo.Y)

        Dim f As New MessageForm(lp, ib, "はい", "いいえ")
        f.ShowMessage("コアを売却しますか?" & vbNewLine & "売却値段 " & sellP, True, False, 10, "")
        ' Money is paid, the core removed and the form closed only on OK; any other result changes
        ' nothing.
        If f.ShowDialog() = DialogResult.OK Then
            Globals.Trophies.SetMoney(sellP)
            Globals.Monsters.RemoveFacility(Me.selsctCore)
            Me.Close()
        End If
        f.Dispose()

        ib.Dispose()
    End Sub
End Class
