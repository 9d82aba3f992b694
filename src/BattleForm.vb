' Builds a battle setup screen on a PictureBox that the constructor adds to the given MainForm,
' then keeps hidden until ShowCanvas is called. The constructor paints a background bitmap and
' places the controls on the picture box: player and enemy pickers, nine stat rows per side, six
' slot rows and a start button. Picking an enemy or a player redraws that side's portrait straight
' into the shared bitmap (Disp.Image) and refreshes the control. An enemy pick fills the enemy
' stats and slot labels; a player pick fills the speed box and reloads all six slot pickers from
' StartCD.
Option Strict On
Option Explicit On

Partial Public Class BattleForm

    ''' <summary>
    ''' Parent of every other control here; its Image is the bitmap that both selection handlers
    ''' draw on.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' Index 0 is the level row and 1 to 8 are the stats, matching the label strings built in the
    ''' constructor; ReadCrafts writes only index 8 (speed).
    ''' </summary>
    Private tbStats(8) As TextBox
    Private lblStats(8) As Label
    Private pbEnemyStats(8) As Label
    Private lblEnemyStats(8) As Label
    Private WithEvents cmbEnemy As ComboBox
    Private WithEvents cmbPlayer As ComboBox
    ''' <summary>
    ''' Six slot rows, index 0 to 5, with a picker, a label and a text box at the same index.
    ''' </summary>
    Private cmbSCD(5) As ComboBox
    Private lblSCD(5) As Label
    Private tbSCD(5) As TextBox
    ''' <summary>
    ''' Rebuilt from BuildEntryList on each player pick; every item is read as a SortableRow.
    ''' </summary>
    Private StartCD As Collection
    Private lblName As Label
    Private WithEvents BattleStart As Button

    ''' <summary>
    ''' The list holds ids 1 to 80 in order, so index+1 is the id (index 4 gives id 5); a cleared
    ''' selection (-1) would pass 0.
    ''' </summary>
    Private Sub ReadEnemy(ByVal Sender As Object, ByVal e As System.EventArgs) Handles cmbEnemy.SelectedIndexChanged
        Dim enemy As Formation, id As Integer, HPrate As Integer
        id = cmbEnemy.SelectedIndex + 1
        enemy = Globals.Items.BuildSkill(id)
        pbEnemyStats(0).Text = CStr(enemy.GetRank())
        ' k runs 1 to 8 and is cast directly to StatKind, so the enum values must line up with
        ' rows 1 to 8.
        For k As Integer = 1 To 8
            pbEnemyStats(k).Text = CStr(enemy.ComputeStat(CType(k, CharacterStats2.StatKind)))
        Next
        HPrate = 760 : Dim sizer As Integer = 70
        Using non As Graphics = Graphics.FromImage(Disp.Image)
            Dim HeroSize = Globals.Images.GetImageSize(Globals.Items.GetCreatureName(enemy.Tier))
            ' Repaints a 200x200 background patch at (760,70) from the same spot in the
            ' background, so the previous portrait does not show around or through the new one.
            non.DrawImage(Globals.Images.GetImage("メイン"), HPrate, sizer, New Rectangle(HPrate, sizer, 200, 200), GraphicsUnit.Pixel)
            ' Draws the whole portrait at its own size, so an image wider or taller than 200
            ' extends beyond the patch cleared above.
            non.DrawImage(Globals.Images.GetImage(Globals.Items.GetCreatureName(enemy.Tier)), HPrate, sizer, New Rectangle(0, 0, HeroSize.Width, HeroSize.Height), GraphicsUnit.Pixel)
            ' Drawing into the bitmap does not invalidate the control, so without Refresh the new
            ' portrait would not appear.
            Disp.Refresh()
        End Using
        lblName.Text = Globals.Items.GetCreatureName(enemy.Tier)
        Dim i As Integer
        For i = 0 To 5
            ' Inactive slots are blanked so text from the previously picked enemy does not linger;
            ' an active slot shows e.g. "note / 3".
            If enemy.IsSlotActive(i) Then
                lblSCD(i).Text = Globals.Items.GetSkillNote(enemy.GetUnitId(i)) & " / " & CStr(enemy.GetCharges(i))
            Else
                lblSCD(i).Text = ""
            End If
        Next
    End Sub
    ''' <summary>
    ''' The constructor leaves Disp hidden and disabled; this shows it and brings it above the
    ''' form's other controls.
    ''' </summary>
    Public Sub ShowCanvas()
        With Me.Disp
            .Visible = True
            .Enabled = True
            .BringToFront()
        End With
    End Sub

    Public Sub New(ByVal frmMessage As MainForm)
        ' Same size as the picture box, so pixel coordinates in the handlers map one to one onto
        ' the screen.
        Dim non As New Bitmap(1056, 594)
        non.SetResolution(96.012F, 96.012F)
        Dim gr As Graphics = Graphics.FromImage(non)
        gr.DrawImage(Globals.Images.GetImage("メイン"), 0, 0, New Rectangle(0, 0, 1056, 594), GraphicsUnit.Pixel)
        gr.Dispose()
        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1056, 594)
            .Image = non
            .Visible = False
            .Enabled = False
        End With
        ' The canvas belongs to the passed form's control collection, not to this class.
        frmMessage.Controls.Add(Disp)
        Me.cmbPlayer = New ComboBox
        With Me.cmbPlayer
            'Location
            .Location = New Point(50, 50)

            'width
            .Size = New Size(200, 25)

            .DropDownStyle = ComboBoxStyle.DropDownList

            Dim i As Integer
            ' Creature names for ids 1 to 80, so ReadCrafts recovers the id as index+1.
            For i = 1 To 80
                .Items.Add(Globals.Items.GetCreatureName(i))
            Next
            .Visible = True
            .Enabled = True
        End With
        Disp.Controls.Add(Me.cmbPlayer)

        Me.cmbEnemy = New ComboBox
        With Me.cmbEnemy
            'Location
            .Location = New Point(550, 50)

            'width
            .Size = New Size(200, 25)

            .DropDownStyle = ComboBoxStyle.DropDownList

            Dim i As Integer
            For i = 1 To 80
                ' Lists skill names for ids 1 to 80; ReadEnemy passes index+1 to BuildSkill.
                .Items.Add(Globals.Items.GetSkillName(i))
            Next
            .Visible = True
            .Enabled = True
        End With
        Disp.Controls.Add(Me.cmbEnemy)

        'Mid:stats
        Dim s() As String = New String() {"Lv", "体力", "攻撃", "命中", "防御", "回避", "魔攻", "魔防", "敏捷"}

        ' Rows are 25 px apart from y=80, so row 8 sits at y=280, above the name label at y=310.
        For k As Integer = 0 To 8
            pbEnemyStats(k) = New Label
            With pbEnemyStats(k)
                .Location = New Point(620, 80 + k * 25)
                .Size = New Size(100, 20)
                .Visible = True
            End With
            Disp.Controls.Add(pbEnemyStats(k))

            lblEnemyStats(k) = New Label
            With lblEnemyStats(k)
                .Location = New Point(550, 80 + k * 25)
                .Size = New Size(50, 20)
                .Text = s(k)
                .Visible = True
            End With
            Disp.Controls.Add(lblEnemyStats(k))

            lblStats(k) = New Label
            With lblStats(k)
                .Location = New Point(50, 80 + k * 25)
                .Size = New Size(50, 20)
                .Text = s(k)
                .Visible = True
            End With
            Disp.Controls.Add(lblStats(k))

            tbStats(k) = New TextBox
            With tbStats(k)
                .Location = New Point(120, 80 + k * 25)
                .Size = New Size(100, 20)
                .Visible = True
                .Enabled = True
                .ImeMode = Windows.Forms.ImeMode.Off
            End With
            Disp.Controls.Add(tbStats(k))
        Next
        ' Slot rows start at y=350, so row 5 sits at y=475.
        For j As Integer = 0 To 5
            lblSCD(j) = New Label
            With lblSCD(j)
                .Location = New Point(550, 350 + j * 25)
                .Size = New Size(200, 20)
                .Visible = True
            End With
            Disp.Controls.Add(lblSCD(j))

            cmbSCD(j) = New ComboBox
            With cmbSCD(j)
                .Location = New Point(50, 350 + j * 25)
                .Size = New Size(200, 20)
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Visible = True
            End With
            Disp.Controls.Add(cmbSCD(j))

            tbSCD(j) = New TextBox
            With tbSCD(j)
                .Location = New Point(260, 350 + j * 25)
                .Size = New Size(50, 20)
                .Visible = True
                .Enabled = True
                ' Each slot starts with the value 5.
                .Text = CStr(5)
                .ImeMode = Windows.Forms.ImeMode.Off
            End With
            Disp.Controls.Add(tbSCD(j))
        Next

        lblName = New Label
        With lblName
            .Location = New Point(550, 310)
            .Size = New Size(200, 25)
            .Visible = True
        End With
        Disp.Controls.Add(lblName)

        BattleStart = New Button
        With BattleStart
            .Location = New Point(850, 550)
            .Size = New Size(100, 25)
            .Text = "戦闘開始"
            .Visible = True
            .Enabled = True
        End With
        Disp.Controls.Add(BattleStart)
    End Sub

    ''' <summary>
    ''' Fires only when the pointer is over the picture box itself, not over its child controls, and
    ''' gives the box the focus.
    ''' </summary>
    Private Sub MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseMove
        Disp.Focus()
    End Sub

    Private Sub Disp_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseClick

    End Sub

    Private Sub ReadCrafts(ByVal Sender As Object, ByVal e As System.EventArgs) Handles cmbPlayer.SelectedIndexChanged

        Dim idPlayer As Integer = cmbPlayer.SelectedIndex + 1
        Dim SizerX As Integer = 260 : Dim sizery As Integer = 70
        ' Same repaint-then-draw order as ReadEnemy, with the patch at (260,70).
        Using non As Graphics = Graphics.FromImage(Disp.Image)
            non.DrawImage(Globals.Images.GetImage("メイン"), SizerX, sizery, New Rectangle(SizerX, sizery, 200, 200), GraphicsUnit.Pixel)
            Dim HeroSize = Globals.Images.GetImageSize(Globals.Items.GetCreatureName(idPlayer))
            non.DrawImage(Globals.Images.GetImage(Globals.Items.GetCreatureName(idPlayer)), SizerX, sizery, New Rectangle(0, 0, HeroSize.Width, HeroSize.Height), GraphicsUnit.Pixel)
            Disp.Refresh()
        End Using
        Me.tbStats(8).Text = CStr(Globals.Items.GetCreatureStat(idPlayer, CharacterStats3.StatKind.Speed))

        StartCD = Globals.Items.BuildEntryList(idPlayer)
        Dim i As Integer
        For i = 0 To 5
            ' Clearing first stops entries from piling up across picks; all six pickers get the
            ' same list, using column 0 of each row.
            cmbSCD(i).Items.Clear()
            For Each s As SortableRow In StartCD
                cmbSCD(i).Items.Add(s.GetText(0))
            Next
        Next
    End Sub
End Class
