''' <summary>
''' Saves and loads game state in numbered slot files under the Save folder, and lists the slots in
''' a grid for the player to pick from. Each file starts with a fixed 150-byte block holding a
''' UTF-16 status summary, which SetList reads for display. After it comes the trophy, monster and
''' item state, joined with commas, encoded as UTF-16 and passed through EncodeWithKey with a fixed
''' key. Open sets the mode and fills the list; choosing a row sets curIndex, and the command button
''' then saves or loads after a confirmation dialog.
''' </summary>
Public Class SaveLoadScreen

	Private WithEvents Disp As PictureBox
	Private WithEvents cList As GridControl
	Private WithEvents cTitle As GraphicalLabelControl
	Private WithEvents cBack As GraphicalLabelControl
	Private WithEvents cCmd As GraphicalLabelControl

	Public Delegate Sub TitleHandler()
	Public Delegate Sub BackHandler()
	Public Delegate Sub LoadCompletedHandler()

	Public Event TitleRequested As TitleHandler
	Public Event BackRequested As BackHandler
	Public Event LoadCompleted As LoadCompletedHandler


	''' <summary>
	''' Mode given to Open. cCmd_Click saves only when this is exactly "save" and loads for every
	''' other value.
	''' </summary>
	Private MyType As String = ""
	''' <summary>
	''' Slot number of the selected row, counted from 1 because grid row 0 is slot 1; it is 0 when
	''' nothing usable is selected.
	''' </summary>
	Private curIndex As Integer


	Private Sub ReadData(ByVal pIndex As Integer)

		Dim pIP As String = System.Windows.Forms.Application.StartupPath + "\Save" _
			+ "\mgct_" & pIndex & ".sav"

		Dim byt() As Byte = Globals.Files.ReadAllBytes(pIP)
		' Body size is the file length minus the 150-byte header; a 1150-byte file gives a
		' 1000-byte array.
		Dim bytNew(byt.Length - 150 - 1) As Byte
		Helpers.MoveMemory(bytNew(0), byt(150), byt.Length - 150)

		Dim bytWork As Byte() = Helpers.DecodeWithKey(bytNew, "魔術師の塔")

		Dim s As String = System.Text.Encoding.Unicode.GetString(bytWork)
		Dim ss() As String = s.Split(",")
		' Only exactly three comma-separated parts are applied. Otherwise nothing is loaded,
		' though cCmd_Click still raises LoadCompleted.
		If UBound(ss) = 2 Then
			Globals.Trophies.LoadSaveData(ss(0))
			Globals.Monsters.DeserializeState(ss(1))
			Globals.Items.Deserialize(ss(2))
		End If

	End Sub
	Private Sub SaveData(ByVal pIndex As Integer)
		Dim pIP As String = System.Windows.Forms.Application.StartupPath + "\Save" _
			+ "\mgct_" & pIndex & ".sav"

		' This summary fills the first 150 bytes of the file; if it is shorter, the rest of the
		' header stays zero.
		Dim bSave As Byte() = System.Text.Encoding.Unicode.GetBytes(Globals.Trophies.GetStatusSummary())

		Dim ssArr(2) As String
		ssArr(0) = Globals.Trophies.GetSaveData()
		ssArr(1) = Globals.Monsters.SerializeState()
		ssArr(2) = Globals.Items.Serialize()

		Dim ss As String = String.Join(",", ssArr)
		Dim bsource() As Byte = System.Text.Encoding.Unicode.GetBytes(ss)
		Dim bDest() As Byte = Helpers.EncodeWithKey(bsource, "魔術師の塔")


		' Array length is 150 plus the encoded body length, so a 400-byte body gives a 550-byte
		' file.
		Dim b(150 + UBound(bDest)) As Byte

		Helpers.MoveMemory(b(0), bSave(0), bSave.Length)
		Helpers.MoveMemory(b(150), bDest(0), UBound(bDest) + 1)

		Globals.Files.DeleteFile(pIP)
		Globals.Files.WriteAllBytes(pIP, b)
	End Sub

	''' <summary>
	''' 週送り後のオートセーブ。画面もイベントも出さずに、決まったスロット(20番)に記録する
	''' </summary>
	Public Sub AutoSave()
		' Slot 20 is also the last row SetList shows, so an autosave overwrites that slot and can
		' be loaded like any other.
		Call SaveData(20)
	End Sub

	Private Sub SetList()

		Dim fol As SortableRow

		Const fCNT As Integer = 8

		Dim tmpArr As New ArrayList
		Dim tmpPath As String
		Dim line As String
		For i = 1 To 20	'    - 保存数字
			tmpPath = System.Windows.Forms.Application.StartupPath + "\Save" _
				+ "\mgct_" & i & ".sav"

			' Column 0 gets 0 and column 1 gets the slot number; the remaining columns come from
			' the header.
			fol = New SortableRow(fCNT)
			With fol
				.SetText(0, 0)
				.SetText(1, i)
				'データの取得
				If Globals.Files.FileExists(tmpPath) = True Then
					' Only the 150-byte header is read, so the encoded body is never decoded just
					' to build the list.
					Dim bf() As Byte = Globals.Files.ReadBytesRange(tmpPath, 150)

					line = System.Text.Encoding.Unicode.GetString(bf, 0, bf.Length)
					Dim lineArr() As String = line.Split("\")

					' A valid header has exactly eight backslash-separated fields. Fields 0 to 5
					' go to columns 2 to 7 and field 6 is shown as hours and minutes. For any
					' other count, the highest field index goes into column 8 as an error marker.
					If UBound(lineArr) = 7 Then
						.SetText(2, lineArr(0))
						.SetText(3, lineArr(1))
						.SetText(4, lineArr(2))
						.SetText(5, lineArr(3))
						.SetText(6, lineArr(4))
						.SetText(7, lineArr(5))
						.SetText(8, Helpers.FormatHoursMinutes(lineArr(6), True))

					Else
						' "No DATA" in column 2 is the value cList_Click checks before it will
						' allow loading a slot.
						.SetText(2, "No DATA")
						.SetText(7, "SaveData Error")
						.SetText(8, UBound(lineArr))
					End If
				Else
					.SetText(2, "No DATA")
				End If
			End With

			tmpArr.Add(fol)
		Next

		'一覧の更新
		With cList
			' With sorting off, rows stay in slot order, which cList_Click relies on when it turns
			' a row index into a slot number.
			.SortEnabled = False
			.LoadData(Globals.Table.GetHeadersNamed("ゲームデータ"), tmpArr)
		End With
	End Sub

	''' <summary>
	''' 初期処理
	''' </summary>
	''' <remarks></remarks>
	Public Sub Open(ByVal psType As String)
		MyType = psType

		''セーブ画面のメッセージを操作
		If MyType = "title" Then   'タイトル画面からきているなら
			' When opened from the title screen, there is no earlier screen to return to, so Back
			' is disabled.
			cBack.Interactive = False
			cCmd.Caption = "ロード"
		Else
			cBack.Interactive = True
			If MyType = "load" Then
				cCmd.Caption = "ロード"
			Else
				cCmd.Caption = "セーブ"
			End If
		End If

		SetList()

		' The command stays disabled until cList_Click accepts a selected row.
		cCmd.Interactive = False
		Disp.Enabled = True
		Disp.Visible = True
		Disp.BringToFront()
	End Sub

	Public Sub New(ByVal frmMain As Form)

		Disp = New PictureBox

		' The background is a copy of the main image, cut to the form's size; the grid and all
		' labels draw over this same bitmap.
		Dim pBase As New Bitmap(frmMain.Width, frmMain.Height)

		Dim g As Graphics = Drawing.Graphics.FromImage(pBase)
		g.DrawImage(Globals.Images.GetImage("メイン"), 0, 0, New Drawing.Rectangle(0, 0, pBase.Width, pBase.Height), Drawing.GraphicsUnit.Pixel)
		g.Dispose()

		With Disp
			.Location = New System.Drawing.Point(0, 0)
			.Size = New System.Drawing.Size(frmMain.Width, frmMain.Height)
			.Image = pBase
			.Enabled = False
			.Visible = True
		End With
		frmMain.Controls.Add(Disp)


		'一覧表示
		cList = New GridControl(New Point(50, 50), Disp.Image, False)
		With cList
			.[ReadOnly] = False
			.VisibleRows = 21
			.SetScrollImage(Globals.Images.GetImage("スクロール"))
		End With
		Disp.Controls.Add(cList)

		cBack = New GraphicalLabelControl(New System.Drawing.Point(850, 550), New System.Drawing.Size(150, 25))
		With cBack
			.CaptionSize = 14
			.SetSourceImage(Disp.Image)
			.Caption = "戻る"
		End With
		Disp.Controls.Add(cBack)


		cTitle = New GraphicalLabelControl(New System.Drawing.Point(50, 550), New System.Drawing.Size(150, 25))
		With cTitle
			.CaptionSize = 14
			.SetSourceImage(Disp.Image)
			.Caption = "タイトルへ"
		End With
		Disp.Controls.Add(cTitle)

		cCmd = New GraphicalLabelControl(New System.Drawing.Point(425, 550), New System.Drawing.Size(200, 25))
		With cCmd
			.CaptionSize = 14
			.SetSourceImage(Disp.Image)
		End With
		Disp.Controls.Add(cCmd)


	End Sub

	Private Sub cBack_Click() Handles cBack.LeftClicked
		Disp.Enabled = False
		RaiseEvent BackRequested()
	End Sub

	Private Sub cTitle_Click() Handles cTitle.LeftClicked
		' An empty confirmation message is shown; music stops and the event is raised only if the
		' player accepts.
		If ConfirmDialog.ShowMessage(Disp, "", True) Then
			Disp.Enabled = False
			Globals.Sounds.StopMusic()
			RaiseEvent TitleRequested()
		End If
	End Sub

	''' <summary>
	''' In load and title modes, only slots with data can be chosen. In save mode, any slot can be
	''' chosen, including empty ones. Unchecking a row clears the selection.
	''' </summary>
	Private Sub cList_Click(ByVal pIndex As Integer, ByVal pIndexY As Integer) Handles cList.SelectRow
		If cList.IsRowChecked(pIndex) = True Then
			If MyType = "load" OrElse MyType = "title" Then   'タイトル画面からきているなら
				If cList(pIndex, 2) <> "No DATA" Then
					curIndex = pIndex + 1
					cCmd.Interactive = True
				Else
					curIndex = 0
					cCmd.Interactive = False
				End If
			Else
				curIndex = pIndex + 1
				cCmd.Interactive = True
			End If
		Else
			curIndex = 0
			cCmd.Interactive = False
		End If

	End Sub

	Private Sub cList_SoundRequested(ByVal pIndex As String) Handles cList.SoundRequested
	End Sub

	Private Sub cBack_SoundRequested(ByVal pIndex As String) Handles cBack.SoundRequested
	End Sub

	Private Sub cTitle_SoundRequested(ByVal pIndex As String) Handles cTitle.SoundRequested
	End Sub

	Private Sub cCmd_Click() Handles cCmd.LeftClicked
		' The panel is disabled while the dialog is open. A successful load leaves it disabled, so
		' the owner takes over through LoadCompleted.
		Disp.Enabled = False
		If MyType = "save" Then
			If ConfirmDialog.ShowMessage(Disp, curIndex & "番にデータを記録します", True) = True Then
				Call SaveData(curIndex)
				' The list is refilled so the new header appears in the slot just written.
				Call SetList()
			End If
			Disp.Enabled = True
		Else
			If ConfirmDialog.ShowMessage(Disp, curIndex & "番のデータを読み込みます", True) = True Then
				Call ReadData(curIndex)
				RaiseEvent LoadCompleted()
			Else
				Disp.Enabled = True
			End If
		End If
	End Sub
End Class
