' Plays two scrolling text scenes over a copy of the main background: an opening story and an
' ending followed by credits and an epilogue. RunScene shows the panel, builds the chosen scene's
' text and passes it to cMovie.PlayText. It then disables the panel, raises StoryFinished or
' EndingFinished, and hides both the panel and the text view. The ending text takes the player's
' save name from Globals.Trophies.
Partial Public Class StoryScreen

	Private WithEvents Disp As PictureBox
	Private WithEvents cMovie As GraphicalMovieView

	Public Delegate Sub StoryFinishedHandler()
	Public Delegate Sub EndingFinishedHandler()

	Public Event StoryFinished As StoryFinishedHandler
	Public Event EndingFinished As EndingFinishedHandler

	Private Sub setEndTitle()
		Dim s As String = ""

		s &= "名もない村の少年は夢を持っていた" & vbNewLine
		s &= "とてつもなく壮大な夢を" & vbNewLine
		s &= "少年の祖父が叶えられなかった夢を" & vbNewLine & vbNewLine

		s &= "少年の祖父は、コアとマテリアルからモンスターを生み出す魔術師だった" & vbNewLine & vbNewLine
		s &= "モンスターはＥ級からＳ級に分かれ、昇段試験で優勝することでランクアップする" & vbNewLine
		s &= "しかし勝てないモンスター、資金難、進捗のない研究などなど、" & vbNewLine
		s &= "さまざまな理由で、魔術師になっても五年以内に半分は魔術師を辞めていく" & vbNewLine
		s &= "Ｓ級のモンスターを育てられる魔術師は１００人に一人といわれ、" & vbNewLine
		s &= "一つのＳ級大会に優勝するのでさえ至難の業である" & vbNewLine & vbNewLine
		s &= "いまだ誰も達成したことのない、Ｓ級大会の春夏秋冬のオリンピアを制す" & vbNewLine
		s &= "<color=#ffd700>『四冠王』</color>モンスターを育てること" & vbNewLine & vbNewLine
		s &= "これが祖父の夢だった" & vbNewLine
		s &= "しかし彼はそのＳ級モンスターを育てることなく、生涯を閉じた" & vbNewLine
		s &= "その夢は少年に、いま引き継がれた"

		' The text view is made visible again because RunScene hides it after every scene.
		cMovie.Visible = True
		cMovie.PlayText(s, 100, 2000)
	End Sub
	Private Sub setEnding()
		Dim s As String = ""



		' Music starts before the text is built, so it is already playing when the scroll begins.
		Call Globals.Sounds.Play("エンディング")
		s &= "その瞬間が訪れると、闘技場は盛大な拍手と歓声に沸いた" & vbNewLine
		s &= "今まで誰も達成したことがない<color=#ffd700>『四冠王』</color>" & vbNewLine
		s &= "祖父が叶えられなかった壮大な夢" & vbNewLine
		' The save name appears three times in the ending, each time inside the same gold colour
		' tag used for the title.
		s &= "それを引き継いだ<color=#ffd700>" & Globals.Trophies.SaveName & "</color>の夢" & vbNewLine
		s &= "闘技場にいる観客たちが待ち望んだ瞬間でもある" & vbNewLine & vbNewLine

		s &= "しばらくして、拍手と歓声が静まると、魔術師の長老が言った" & vbNewLine
		s &= "<color=#ffd700>" & Globals.Trophies.SaveName & "</color>の名前は永遠に刻まれるだろう" & vbNewLine & vbNewLine & vbNewLine

		s &= "　スタッフロール" & vbNewLine & vbNewLine
		s &= "　≪魔術師の塔≫" & vbNewLine & vbNewLine
		s &= "　§製作" & vbNewLine & vbNewLine
		s &= "　ほしぞら工房" & vbNewLine & vbNewLine
		s &= "　§企画" & vbNewLine & vbNewLine
		s &= "　kazemi" & vbNewLine & vbNewLine
		s &= "　§プログラム" & vbNewLine & vbNewLine
		s &= "　kazemi" & vbNewLine & vbNewLine
		s &= "　§素材提供" & vbNewLine & vbNewLine
		s &= "　＜背景＞" & vbNewLine & vbNewLine
		s &= "　誰そ彼亭様" & vbNewLine & vbNewLine
		s &= "　＜戦闘エフェクト＞" & vbNewLine & vbNewLine
		s &= "　ぴぽや様" & vbNewLine & vbNewLine
		s &= "　＜ＢＧＭ＞" & vbNewLine & vbNewLine
		s &= "　MusMus様" & vbNewLine & vbNewLine
		s &= "　＜ＳＥ＞" & vbNewLine & vbNewLine
		s &= "　ザ･マッチメイカァズ2nd様" & vbNewLine & vbNewLine
		s &= vbNewLine & vbNewLine


		s &= "ロンデール王国暦2XX年" & vbNewLine
		s &= "王国領ウーリーの森に点在する塔を研究していた学者が発表したニュースは世界を駆け巡った" & vbNewLine & vbNewLine
		s &= "『かつて魔術師と呼ばれる人びとがいた" & vbNewLine
		s &= "　彼らはモンスターを作り出し、使役していたが、次第に強さを競い、" & vbNewLine
		s &= "　より強いモンスターを作り出し、戦わせることに力を注ぎだした" & vbNewLine & vbNewLine

		s &= "　秘密保持のため塔を建設し、彼らはそこでモンスターを育てていた" & vbNewLine
		s &= "　現在『魔術師の塔』と呼ばれる、完全な形で現存する塔は1つだけだが、" & vbNewLine
		s &= "　この周辺には100近い塔の痕跡が認められた" & vbNewLine & vbNewLine
		s &= "　崩れた塔と散らばる瓦礫の量などから計算すると、" & vbNewLine
		s &= "　現存する『魔術師の塔』がもっとも高くそびえ立っていた" & vbNewLine & vbNewLine
		s &= "　塔に記された、その魔術師の名は・・・<color=#ffd700>" & Globals.Trophies.SaveName & "</color>』"

		cMovie.Visible = True
		cMovie.PlayText(s, 100, 2000)
	End Sub

	''' <summary>
	''' Type 0 plays the opening only if the confirmation is accepted, and type 1 plays the ending
	''' unconditionally. Any other value shows and hides the panel and raises no event.
	''' </summary>
	Public Sub RunScene(ByVal pType As Integer)
		Disp.Enabled = True
		Disp.Visible = True
		Disp.BringToFront()
		If pType = 0 Then
			If ConfirmDialog.ShowMessage(Disp, "", True) Then
				' Pending window messages are processed so the form can repaint after the dialog
				' closes, before the text starts.
				Application.DoEvents()
				Call setEndTitle()
			End If
		ElseIf pType = 1 Then
			Call setEnding()
		End If
		Disp.Enabled = False

		If pType = 0 Then
			' StoryFinished is raised for type 0 even when the player declined the dialog and no
			' text was played.
			RaiseEvent StoryFinished()
		ElseIf pType = 1 Then
			RaiseEvent EndingFinished()
		End If
		Disp.Visible = False
		cMovie.Visible = False
	End Sub

	Sub New(ByVal frmMain As MainForm)

		' Unlike SaveLoadScreen, the canvas is a fixed 1056 by 594 pixels, whatever the size of
		' the form.
		Dim pBase As New Bitmap(1056, 594)
		pBase.SetResolution(96.012, 96.012)
		Dim g As Graphics = Drawing.Graphics.FromImage(pBase)
		g.DrawImage(Globals.Images.GetImage("メイン"), 0, 0, New Drawing.Rectangle(0, 0, 1056, 594), Drawing.GraphicsUnit.Pixel)
		g.Dispose()


		Disp = New PictureBox
		With Disp
			.Location = New System.Drawing.Point(0, 0)
			.Size = New System.Drawing.Size(1056, 594)
			.Image = pBase
			.Visible = False
			.Enabled = False
		End With
		frmMain.Controls.Add(Disp)

		' The 700-pixel view is centred horizontally: (1056 − 700) / 2 = 178.
		cMovie = New GraphicalMovieView(New Point(178, 37), New Size(700, 500))
		With cMovie
			.FontSize = 12
			.IsBold = True
			.OutlineWidth = 0
			.TextAlpha = 0
			.ShowImage(Disp.Image)
			.Visible = True
		End With

		Disp.Controls.Add(cMovie)
		' Disp_Click has no Handles clause, so it is wired up here by hand.
		AddHandler Disp.Click, AddressOf Disp_Click
	End Sub

	''' <summary>
	''' Clicks on the background around the text do nothing, as on the title screen; a click on the
	''' text itself reaches cMovie, which skips the scroll.
	''' </summary>
	Private Sub Disp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
	End Sub

End Class
