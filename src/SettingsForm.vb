''' <summary>
''' Builds a settings dialog on the MessageDialog picture surface with sliders for music and
''' sound-effect volume, a button that plays a sample sound, six toggle buttons choosing a
''' message-window style and two toggle buttons for autosave. The constructor seeds every control
''' from string values in Globals.Effects, and the Confirmed handler writes the chosen values back
''' as strings. Moving a slider applies the volume to Globals.Sounds at once and repaints its
''' numeric readout, whereas Effects changes only on Confirmed. The button handlers clear the
''' sibling buttons in their group, so the saved choice comes from a single pressed button.
''' </summary>
Public Class SettingsForm
    Inherits MessageDialog

    Private WithEvents cBGM As GraphicalSlider
    Private WithEvents cSE As GraphicalSlider
    Private WithEvents cMSG1, cMSG2, cMSG3, cMSG4, cMSG5, cMSG6 As GraphicalButton
    Private WithEvents cBattle1, cBattle2 As GraphicalButton
    Private WithEvents cPlay As GraphicalLabelControl
    Private WithEvents cAutoSave1, cAutoSave2 As GraphicalButton
    Public Sub New(tLocation As Point, tSize As Size, Optional tCloseName As String = "閉じる")
        MyBase.New(tLocation, tSize, tCloseName)
        OkButtonEnabled = True

        '音量設定
        DrawCaption("BGM", 50, 50, 100, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        cBGM = New GraphicalSlider(New Point(50, 80), New Size(250, 20))
        With cBGM
            .ShowEndCaps = True
            .SetThumbImage(Globals.Images.GetImage("スクロール"))
            ' Effects stores strings, so the stored volume is converted with CInt here and written
            ' back with CStr in Setting.
            .LoadImage(DisplayPicture.Image, CInt(Globals.Effects("bgm")))
        End With
        DisplayPicture.Controls.Add(cBGM)

        DrawCaption("SE", 50, 120, 100, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        cSE = New GraphicalSlider(New Point(50, 150), New Size(250, 20))
        With cSE
            .ShowEndCaps = True
            .SetThumbImage(Globals.Images.GetImage("スクロール"))
            .LoadImage(DisplayPicture.Image, CInt(Globals.Effects("se")))
        End With
        DisplayPicture.Controls.Add(cSE)

        ' The ♪ label sits beside the SE slider; clicking it plays a sample through Globals.Sounds
        ' so the effect level can be heard.
        cPlay = New GraphicalLabelControl(New Point(350, 150), New Size(25, 25))
        With cPlay
            .CaptionSize = 14
            .Caption = "♪"
            .SetSourceImage(DisplayPicture.Image)
        End With
        DisplayPicture.Controls.Add(cPlay)

        ' mw is the button width and my the gap between buttons; each button advances mx by 80,
        ' placing the six buttons at x = 50, 130, 210, 290, 370 and 450 on row y = 230.
        Dim mw As Integer = 60
        Dim mx As Integer = 50
        Dim my As Integer = 20
        DrawCaption("メッセージ画面", 50, 200, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        cMSG1 = New GraphicalButton(New Point(mx, 230), New Size(mw, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMSG1
            .FontSize = 14
            .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), "無地", False, True)
        End With
        DisplayPicture.Controls.Add(cMSG1)
        mx += (mw + my)
        cMSG2 = New GraphicalButton(New Point(mx, 230), New Size(mw, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMSG2
            .FontSize = 14
            .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), "柄物", False, True)
        End With
        DisplayPicture.Controls.Add(cMSG2)
        mx += (mw + my)
        cMSG3 = New GraphicalButton(New Point(mx, 230), New Size(mw, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMSG3
            .FontSize = 14
            .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), "キルト", False, True)
        End With
        DisplayPicture.Controls.Add(cMSG3)
        mx += (mw + my)
        cMSG4 = New GraphicalButton(New Point(mx, 230), New Size(mw, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMSG4
            .FontSize = 14
            .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), "木目", False, True)
        End With
        DisplayPicture.Controls.Add(cMSG4)
        mx += (mw + my)
        cMSG5 = New GraphicalButton(New Point(mx, 230), New Size(mw, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMSG5
            .FontSize = 14
            .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), "アート", False, True)
        End With
        DisplayPicture.Controls.Add(cMSG5)
        mx += (mw + my)
        cMSG6 = New GraphicalButton(New Point(mx, 230), New Size(mw, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cMSG6
            .FontSize = 14
            .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), "半透明", False, True)
        End With
        DisplayPicture.Controls.Add(cMSG6)
        ' Stored values 1 to 5 select the matching button, and any other value, including 6,
        ' selects the sixth, the same mapping SelectBoxBack uses.
        Select Case CInt(Globals.Effects("messageform"))
            Case 1 : cMSG1.ShowPressedImage = True
            Case 2 : cMSG2.ShowPressedImage = True
            Case 3 : cMSG3.ShowPressedImage = True
            Case 4 : cMSG4.ShowPressedImage = True
            Case 5 : cMSG5.ShowPressedImage = True
            Case Else : cMSG6.ShowPressedImage = True
        End Select

        DrawCaption("オートセーブ", 50, 360, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        ' The two autosave buttons reuse mw and sit at x 50 and 130, the same columns as the first
        ' two message-style buttons.
        cAutoSave1 = New GraphicalButton(New Point(50, 390), New Size(mw, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cAutoSave1
            .FontSize = 14
            .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), "する", False, True)
        End With
        DisplayPicture.Controls.Add(cAutoSave1)
        cAutoSave2 = New GraphicalButton(New Point(130, 390), New Size(mw, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cAutoSave2
            .FontSize = 14
            .SetCaption(DisplayPicture.Image, Globals.Images.GetImage("check"), "しない", False, True)
        End With
        DisplayPicture.Controls.Add(cAutoSave2)
        ' Effects holds the autosave flag as text produced by CStr(True) or CStr(False), which
        ' CBool converts back.
        If CBool(Globals.Effects("autosave")) Then
            cAutoSave1.ShowPressedImage = True
        Else
            cAutoSave2.ShowPressedImage = True
        End If
    End Sub
    Private Sub SelectBoxBack(no As Integer)
        ' All six are cleared first, so exactly one ends up pressed, with any value outside 1 to 5
        ' falling to the sixth button.
        cMSG1.ShowPressedImage = False : cMSG2.ShowPressedImage = False : cMSG3.ShowPressedImage = False
        cMSG4.ShowPressedImage = False : cMSG5.ShowPressedImage = False : cMSG6.ShowPressedImage = False
        Select Case no
            Case 1 : cMSG1.ShowPressedImage = True
            Case 2 : cMSG2.ShowPressedImage = True
            Case 3 : cMSG3.ShowPressedImage = True
            Case 4 : cMSG4.ShowPressedImage = True
            Case 5 : cMSG5.ShowPressedImage = True
            Case Else : cMSG6.ShowPressedImage = True
        End Select
    End Sub
    Private Function GetBoxNumber() As Integer
        ' Buttons are checked in order and the first pressed one wins; if none is pressed, the
        ' Else branch returns 6, so this initial 1 never survives. SelectBoxBack(n) followed by
        ' GetBoxNumber returns n for 1 to 6.
        GetBoxNumber = 1
        If cMSG1.ShowPressedImage Then
            GetBoxNumber = 1
        ElseIf cMSG2.ShowPressedImage Then
            GetBoxNumber = 2
        ElseIf cMSG3.ShowPressedImage Then
            GetBoxNumber = 3
        ElseIf cMSG4.ShowPressedImage Then
            GetBoxNumber = 4
        ElseIf cMSG5.ShowPressedImage Then
            GetBoxNumber = 5
        Else
            GetBoxNumber = 6
        End If
    End Function
    ''' <summary>
    ''' Only this handler writes to Effects, so stored values change only when Confirmed is raised;
    ''' the volumes in Globals.Sounds were already set while the sliders moved.
    ''' </summary>
    Private Sub Setting() Handles MyBase.Confirmed
        With Globals.Effects
            !bgm = CStr(cBGM.Value)
            !se = CStr(cSE.Value)
            !messageform = CStr(GetBoxNumber())
            ' If neither autosave button is pressed, False is stored.
            If cAutoSave1.ShowPressedImage Then
                !autosave = CStr(True)
            Else
                !autosave = CStr(False)
            End If
        End With
    End Sub
    'クリック動作群
    Private Sub msg1() Handles cMSG1.Pressed
        ' Each style handler passes its own button number so that SelectBoxBack clears the others.
        SelectBoxBack(1)
    End Sub
    Private Sub msg2() Handles cMSG2.Pressed
        SelectBoxBack(2)
    End Sub
    Private Sub msg3() Handles cMSG3.Pressed
        SelectBoxBack(3)
    End Sub
    Private Sub msg4() Handles cMSG4.Pressed
        SelectBoxBack(4)
    End Sub
    Private Sub msg5() Handles cMSG5.Pressed
        SelectBoxBack(5)
    End Sub
    Private Sub msg6() Handles cMSG6.Pressed
        SelectBoxBack(6)
    End Sub
    ''' <summary>
    ''' The new value is drawn right-aligned in a 50-pixel box at x 300, just past the slider's
    ''' right end (50 + 250), and applied to MusicVolume at once; MovedMouse is not used.
    ''' </summary>
    Private Sub SetBGM(ByRef Vol As Integer, ByRef MovedMouse As Boolean) Handles cBGM.ValueChanging
        DrawCaption(CStr(Vol), 300, 80, 50, 20, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        DisplayPicture.Refresh()
        Globals.Sounds.MusicVolume = Vol
    End Sub
    ''' <summary>
    ''' Works like SetBGM, with the readout on the SE slider's row at y 150 and the value applied to
    ''' EffectVolume.
    ''' </summary>
    Private Sub SetSE(ByRef Vol As Integer, ByRef MovedMouse As Boolean) Handles cSE.ValueChanging
        DrawCaption(CStr(Vol), 300, 150, 50, 20, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        DisplayPicture.Refresh()
        Globals.Sounds.EffectVolume = Vol
    End Sub
    Private Sub play() Handles cPlay.LeftClicked
        Globals.Sounds.Play("お金")
    End Sub
    Private Sub __AutoSaveOn() Handles cAutoSave1.Pressed
        ' Pressing one autosave button clears the other, so Setting reads a single choice from
        ' cAutoSave1.
        cAutoSave2.ShowPressedImage = False
    End Sub
    Private Sub __AutoSaveOff() Handles cAutoSave2.Pressed
        cAutoSave1.ShowPressedImage = False
    End Sub
End Class
