''' <summary>
''' Shows a grid of entries on the dialog's picture, and enables OK for a checked row only when its
''' rank-derived tier needs no ticket or enough tickets are held. Hovering or moving across rows
''' draws two description captions, or a fallback caption, in the area at x 600. Confirming opens a
''' CraftingForm with the checked row's ID. The ID that form reports is stored for
''' GetSelectedQuantity.
''' </summary>
Public Class AppraisalForm
    Inherits MessageDialog

    Private WithEvents cList As GridControl

    ''' <summary>
    ''' Set only when a row is checked in the SelectRow handler. It is the ID passed to CraftingForm
    ''' on confirm.
    ''' </summary>
    Private selectedId As Integer
    Private Lf As Integer
    ''' <summary>
    ''' Returns the ID reported by CraftingForm. It stays 0 until a crafting dialog returns OK.
    ''' </summary>
    Public Function GetSelectedQuantity() As Integer
        Return Lf
    End Function

    ''' <summary>
    ''' ClosesWithOk becomes True only when the crafting dialog returns OK. Otherwise it keeps the
    ''' False set by the constructor.
    ''' </summary>
    Private Sub AppraisalForm_Confirmed() Handles MyBase.Confirmed

        Dim mf As New CraftingForm(Me.Location, Me.Size, selectedId, "作成")

        If mf.ShowDialog = Windows.Forms.DialogResult.OK Then
            Lf = mf.GetCreatedMonsterId
            ClosesWithOk = True
        End If

        ' Disposed on both paths, after the created ID has been read.
        mf.Dispose()

    End Sub

    Public Sub New(ByVal lc As Point, ByVal rs As Size, ByRef sref As ArrayList, Optional sButtonStr As String = "閉じる")

        MyBase.New(lc, rs, sButtonStr)

        ' OK stays off until a checked row passes the ticket test in the SelectRow handler.
        OkButtonEnabled = False

        cList = New GridControl(New Point(50, 50), DisplayPicture.Image, False)
        With cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("コア"), sref)
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)

        ClosesWithOk = False
    End Sub
    Private Sub pICHext() Handles cList.MouseLeft
        ' With OK off, the 200x400 caption area is cleared by copying the background over it.
        ' Otherwise the captions for the currently selected row are redrawn.
        If OkButtonEnabled = False Then

            '説明文設定
            CopyBackground(600, 50, 200, 400)

            '画面を再描画
            DisplayPicture.Refresh()

        Else
            Dim mt As Integer = cList.GetCellText(cList.SelectedIndex, "ID")

            If Globals.Monsters.IsFacilityEnabled(mt) = True Then
                '説明文設定
                DrawCaption(Globals.Monsters.GetFacilityDescription(mt, 0), 600, 50, 200, 140, Color.White, StringAlignment.Near, StringAlignment.Near, True)
                DrawCaption(Globals.Monsters.GetFacilityDescription(mt, 1), 600, 190, 200, 140, Color.White, StringAlignment.Near, StringAlignment.Near, True)
            Else
                '説明文設定
                DrawCaption("未鑑定", 600, 50, 200, 400, Color.White, StringAlignment.Near, StringAlignment.Near, True)

            End If

            '画面を再描画
            DisplayPicture.Refresh()
        End If

    End Sub

    Private Sub pIDLClick(ByVal index As Integer, ByVal Button As Integer) Handles cList.MouseRowChanged
        Dim mt As Integer = cList.GetCellText(index, "ID")
        ' IDs of 0 or less draw nothing and leave the previous caption in place.
        If mt > 0 Then
            If Globals.Monsters.IsFacilityEnabled(mt) = True Then
                '説明文設定
                DrawCaption(Globals.Monsters.GetFacilityDescription(mt, 0), 600, 50, 200, 140, Color.White, StringAlignment.Near, StringAlignment.Near, True)
                DrawCaption(Globals.Monsters.GetFacilityDescription(mt, 1), 600, 190, 200, 140, Color.White, StringAlignment.Near, StringAlignment.Near, True)
            Else
                '説明文設定
                DrawCaption("未鑑定", 600, 50, 200, 400, Color.White, StringAlignment.Near, StringAlignment.Near, True)

            End If

            '画面を再描画
            DisplayPicture.Refresh()
        End If

    End Sub

    Private Sub pIDDMClick(ByVal index As Integer, ByVal Button As Integer) Handles cList.SelectRow
        If cList.IsRowChecked(index) Then
            selectedId = cList.GetCellText(index, "ID")

            '鑑定する
            Dim rsk As Integer = Globals.Monsters.MapRequirementToTier(Globals.Monsters.GetFacilityValue(selectedId, CoreData.CoreAttribute.Rank))
            If rsk > 0 Then

                If Globals.Trophies.HasEnoughTickets(rsk, 1) = True Then
                    OkButtonEnabled = True
                Else
                    OkButtonEnabled = False
                End If

            Else
                ' A tier of 0 or below needs no ticket.
                OkButtonEnabled = True
            End If

        Else
            ' Unchecking disables OK, but selectedId keeps the last checked ID.
            OkButtonEnabled = False

        End If
    End Sub

End Class
