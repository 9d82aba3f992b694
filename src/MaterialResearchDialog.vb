''' <summary>
''' Shows ten reservation slots for one production facility and lets the user fill or cancel them,
''' paying for each from a per-element material gauge. The constructor creates one label per slot
''' and then calls UpdateForm, which rewrites every label from Globals.Monsters and redraws the
''' gauge count. Each click path also ends in UpdateForm. A left click on an empty slot opens
''' MaterialSelectForm, subtracts the chosen entry's completion cost and reserves it. A right click
''' on a filled slot asks for confirmation, returns that cost and removes the reservation. The click
''' handler treats a label reading なし as an empty slot.
''' </summary>
Public Class MaterialResearchDialog
    Inherits MessageDialog
    ''' <summary>
    ''' This is the highest slot index, so the label array holds MAX_MonsterInfo + 1 = 10 labels.
    ''' </summary>
    Private Const MAX_MonsterInfo As Integer = 9
    Private mProduceID As Integer
    ''' <summary>
    ''' The element used for both the gauge and the candidate list. It is resolved once in the
    ''' constructor.
    ''' </summary>
    Private mMaterialID As Integer
    Private mlblMonsterInfo(MAX_MonsterInfo) As Label

    ''' <summary>
    ''' Writes into the labels, so it must run after they are created; the constructor calls it only
    ''' after the label loop. A filled slot reads as the name plus progress, so a progress of 40
    ''' shows name(40%).
    ''' </summary>
    Private Sub UpdateForm()
        Dim ID As Integer
        For Index = 0 To 9
            ID = Globals.Monsters.GetProductionSlot(mProduceID, Index)
            If ID > 0 Then
                Dim strMonsterName As String = Globals.Monsters.GetCompanionName(ID)
                Dim intPercent As Integer = Globals.Monsters.GetProductionProgress(mProduceID, Index)
                mlblMonsterInfo(Index).Text = strMonsterName + "(" + CType(intPercent, String) + "%)"
            Else
                ' The click handler compares against this exact text to tell empty slots from
                ' filled ones, so both places must change together.
                mlblMonsterInfo(Index).Text = "なし"
            End If
        Next

        DrawCaption(Globals.Monsters.GetElementName(mMaterialID) + "素材数 = " + CType(Globals.Monsters.GetGaugeValue(CType(mMaterialID, GameDataStore.Element)), String), 50, 540, 600, 20, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        DisplayPicture.Refresh()
    End Sub

    '===================================================
    '　マテリアル製造画面
    '---------------------------------------------------
    Public Sub New(ByVal pos As Point, ByVal sz As Size, ByVal ProduceID As Integer, Optional ByVal str As String = "閉じる")
        MyBase.New(pos, sz, str)
        OkButtonEnabled = True
        mProduceID = ProduceID

        ' Derived once from the facility's stat. Every gauge and candidate call in this dialog
        ' uses this value.
        mMaterialID = Globals.Trophies.GetMaterialStat(Globals.Trophies.GetFacilityStat(mProduceID, SessionData.ActionType.Combat), MaterialInfo.Element.Fire)

        For Index = 0 To MAX_MonsterInfo
            ' Captions number slots from 1, so slot 0 shows 予約1. Labels sit 5 pixels lower, at y =
            ' 55 + Index * 40, to line up with them.
            DrawCaption("予約" & CType(Index + 1, String), 50, 50 + Index * 40, 65, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

            mlblMonsterInfo(Index) = New Label()
            With mlblMonsterInfo(Index)
                .Location = New Point(120, 55 + Index * 40)
                .Size = New Size(160, 25)
                .Font = New Font("MS UI Gothic", 12)
                .Visible = True
                .Enabled = True
                ' The three mouse handlers read Tag to find the slot index.
                .Tag = Index
                .ForeColor = Color.White
                .BackColor = Color.Transparent
                AddHandler mlblMonsterInfo(Index).MouseEnter, AddressOf Event_SelectItemMouseEnter
                AddHandler mlblMonsterInfo(Index).MouseLeave, AddressOf Event_SelectItemMouseLeave
                AddHandler mlblMonsterInfo(Index).MouseClick, AddressOf Event_SelectItemMouseClick

            End With
            DisplayPicture.Controls.Add(mlblMonsterInfo(Index))

        Next

        UpdateForm()

        DrawCaption("研究が100％になったマテリアルを作ることができます" + vbNewLine + _
               "作成には同属性の素材が必要です" + vbNewLine + _
               "予約は右クリックで解除できます", 50, 480, 600, 60, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        DisplayPicture.Refresh()

    End Sub

    Private Sub Event_SelectItemMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lbl As Label = CType(sender, Label)
        Dim i As Integer = CType(lbl.Tag, Integer)
        ' Highlights the label under the pointer; the leave handler restores white.
        mlblMonsterInfo(i).ForeColor = Color.Gold
    End Sub
    Private Sub Event_SelectItemMouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lbl As Label = CType(sender, Label)
        Dim i As Integer = CType(lbl.Tag, Integer)
        mlblMonsterInfo(i).ForeColor = Color.White
    End Sub
    Private Sub Event_SelectItemMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim lbl As Label = CType(sender, Label)
        Dim i As Integer = CType(lbl.Tag, Integer)

        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            '左クリック
            If mlblMonsterInfo(i).Text <> "なし" Then
                Exit Sub
            End If

            ' These are the candidate entries for this element. If the list is empty, a message is
            ' shown instead of the picker.
            Dim col As ArrayList = Globals.Monsters.GetMaxedCompanionRows(mMaterialID)
            If col.Count > 0 Then
                Dim clsSelect As New MaterialSelectForm(Me.Location, Me.Size, col, "選択", "加工装置")

                If clsSelect.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' The chosen entry's completion cost is taken from the gauge before the slot is
                    ' filled. The right-click path gives that cost back through AddGauge.
                    Globals.Monsters.ReduceGauge(CType(mMaterialID, GameDataStore.Element), Globals.Monsters.GetCompanionCompletionCost(clsSelect.GetSelectedId()))

                    ' The reservation goes into slot i, the slot of the clicked label.
                    Globals.Monsters.AddProduction(mProduceID, clsSelect.GetSelectedId(), i, False)


                    UpdateForm()
                End If
                ' The picker is disposed whether or not the user confirmed.
                clsSelect.Dispose()

            ElseIf col.Count = 0 Then
                ConfirmDialog.ShowMessage(DisplayPicture, "作れるマテリアルがありません", "", "", 50)
            End If

        ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
            '右クリック
            If mlblMonsterInfo(i).Text = "なし" Then
                Exit Sub
            End If

            Dim MessageNo As Integer = Globals.Effects("messageform")

            Dim bmp As New Bitmap(480, 320)
            Dim g As Graphics
            g = Graphics.FromImage(bmp)
            ' Values 1 to 5 select a prepared background image. Any other value, including 0,
            ' builds a darkened copy of the dialog area with a gold border instead.
            If MessageNo < 1 OrElse MessageNo > 5 Then
                'フォーム背景
                Dim bmpBack As Bitmap = Helpers.CaptureControl(DisplayPicture)
                Helpers.OverlayColorMatrix(bmpBack, bmp, New Point(160, 137), New Size(480, 320), Color.Black, 50)
                Helpers.DrawBorder(g, bmp.Width, bmp.Height, 1, Color.Gold)
                bmpBack.Dispose()
            Else
                '画像。
                g.DrawImage(Globals.Images.GetImage("メッセージ画面" & CType(MessageNo, String)), 0, 0, New Rectangle(0, 0, 480, 320), GraphicsUnit.Pixel)
            End If
            g.Dispose()


            '文字列とYES/NOボタン
            Dim ptSystem As Drawing.Point = DisplayPicture.PointToScreen(DisplayPicture.Bounds.Location)
            ' Places the 480 x 320 message at offset (160, 137), the same offset used for the
            ' darkened background capture.
            Dim frmMsg = New MessageForm(New Point(160 + ptSystem.X, 137 + ptSystem.Y), bmp, "はい", "いいえ")
            frmMsg.ShowMessage("予約" & CType(i + 1, String) & "の「" & Globals.Monsters.GetCompanionName(Globals.Monsters.GetProductionSlot(mProduceID, i)) & "」を取り消します", True, False, 10, "")
            If frmMsg.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' The refund reads the slot's entry before RemoveProduction clears it, so these
                ' two calls must stay in this order.
                Globals.Monsters.AddGauge(CType(mMaterialID, GameDataStore.Element), Globals.Monsters.GetCompanionCompletionCost(Globals.Monsters.GetProductionSlot(mProduceID, i)))

                Globals.Monsters.RemoveProduction(mProduceID, i)
                UpdateForm()
            End If
            frmMsg.Dispose()

            ' The bitmap is disposed only after the message form that shows it.
            bmp.Dispose()

        End If
    End Sub
End Class
