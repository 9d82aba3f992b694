''' <summary>
''' Builds the title screen from an image file under Data, sets the form's client area to the
''' image's size, and places two menu labels and a progress label on top. LoadTitleScreen must run
''' first, because it creates Disp and all three labels. SetProgressText then updates the progress
''' line during startup, and ShowMenu replaces that line with the menu. Clicking a menu label raises
''' NewGameSelected or ContinueSelected and disables the panel, and hovering turns a label gold.
''' </summary>
Public Class TitleScreen

	Public Delegate Sub NewGameHandler()
	Public Delegate Sub ContinueHandler()
	Public Delegate Sub ExtraHandler()

	Public Event NewGameSelected As NewGameHandler
	Public Event ContinueSelected As ContinueHandler
	Public Event ExtraSelected As ExtraHandler


	Private WithEvents Disp As PictureBox
	Private WithEvents lblStart As Label, lblContinue As Label, lblProgress As Label

	''' <summary>タイトル画像の描画</summary>
	Public Function LoadTitleScreen(ByRef frm As Form) As Boolean
		Dim psName As String = System.Windows.Forms.Application.StartupPath + "\Data" _
			+ "\title.yrt"

		' If the file is missing, a message box is shown and False is returned, and none of the
		' controls are created.
		If Globals.Files.FileExists(psName) = True Then
			'ファイル読み込み
			Dim pBytes() As Byte = Globals.Files.ReadAllBytes(psName)
			Dim byt() As Byte = Helpers.ExtractBytes(pBytes, 0, pBytes.Length - 1)

			Dim pImage As Bitmap = Helpers.BytesToBitmap(byt)

			' The client area is set to the image's size, so the window fits the title picture
			' exactly.
			frm.ClientSize = New System.Drawing.Size(pImage.Width, pImage.Height)

			Disp = New System.Windows.Forms.PictureBox
			With Disp
				.Location = New System.Drawing.Point(0, 0)
				.Size = New System.Drawing.Size(pImage.Width, pImage.Height)
				.Image = pImage
				.Visible = True
				' A disabled parent disables its child labels, so the menu cannot be clicked until
				' ShowMenu enables Disp.
				.Enabled = False
			End With
			frm.Controls.Add(Disp)
			Disp.BringToFront()

			Dim tmpFont As New System.Drawing.Font("MS UI Gothic", 16, FontStyle.Bold)
			lblStart = New System.Windows.Forms.Label
			With lblStart
				.Location = New System.Drawing.Point(550, 410)
				.Size = New System.Drawing.Size(150, 25)
				.Font = tmpFont
				.TextAlign = ContentAlignment.TopLeft
				.BackColor = System.Drawing.Color.Transparent
				.ForeColor = Color.White
				.Text = "始めから"
				.Enabled = True
				' The menu labels stay hidden while loading; only the progress label is shown.
				.Visible = False

			End With
			Disp.Controls.Add(lblStart)

			lblContinue = New Label
			With lblContinue
				.Location = New System.Drawing.Point(lblStart.Left, 450)
				.Size = New System.Drawing.Size(150, 25)
				.Font = tmpFont
				.TextAlign = ContentAlignment.TopLeft
				.BackColor = System.Drawing.Color.Transparent
				.ForeColor = Color.White
				.Text = "続きから"
				.Enabled = True
				.Visible = False

			End With
			Disp.Controls.Add(lblContinue)

			lblProgress = New Label
			With lblProgress
				.Location = New System.Drawing.Point(800, 550)
				.Size = New System.Drawing.Size(256, 25)
				.Font = tmpFont
				.TextAlign = ContentAlignment.TopCenter
				.BackColor = System.Drawing.Color.Transparent
				.ForeColor = Color.White
				.Text = "タイトル読み込み"
				.Enabled = True
				.Visible = True

			End With
			Disp.Controls.Add(lblProgress)


			' Refresh and DoEvents make the title paint before control returns to the caller,
			' which keeps loading synchronously.
			Disp.Refresh()
			frm.Show()

			Application.DoEvents()

			Return True
		Else
			MsgBox("タイトル画像が見つかりません")
			Return False
		End If
	End Function
	Private Sub lblStart_MouseClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStart.Click
		' The event is raised before the panel is disabled, so handlers run while the title is
		' still enabled.
		RaiseEvent NewGameSelected()
		Disp.Enabled = False
	End Sub
	Private Sub lblStart_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStart.MouseEnter
		' Gold marks the hovered item, and MouseLeave turns it back to white.
		lblStart.ForeColor = Color.Gold
	End Sub
	Private Sub lblStart_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStart.MouseLeave
		lblStart.ForeColor = Color.White
	End Sub
	Private Sub lblContinue_MouseClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblContinue.Click
		RaiseEvent ContinueSelected()
		Disp.Enabled = False
	End Sub
	Private Sub lblContinue_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblContinue.MouseEnter
		lblContinue.ForeColor = Color.Gold
	End Sub
	Private Sub lblContinue_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblContinue.MouseLeave
		lblContinue.ForeColor = Color.White
	End Sub

	Private Sub Disp_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseClick


	End Sub
	Public Sub ShowMenu()
		lblStart.Visible = True
		lblContinue.Visible = True
		' The progress label is hidden as the menu labels appear, because both share the lower
		' part of the title.
		lblProgress.Visible = False
		Disp.Enabled = True
		Disp.BringToFront()
	End Sub

	Public Sub SetProgressText(ByVal line As String)
		lblProgress.Text = line
		' DoEvents lets the new text repaint while the caller's loading keeps the UI thread busy.
		Application.DoEvents()

	End Sub

End Class
