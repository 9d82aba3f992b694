''' <summary>
''' Builds a fixed 480x320 dialog over a copy of the caller's bitmap, with graphical yes and no
''' buttons. One ShowMessage overload is called after construction to choose a mode: plain or text
''' input, a text layout, a slider quantity, or a grid list. Each mode's control handler writes the
''' answer into _r and switches whether OK can be clicked. The caller reads _r through GetResult
''' after the dialog closes. A clean background snapshot taken before any text is drawn lets the
''' slider's total line be erased and redrawn.
''' </summary>
Public Class MessageForm
    ''' <summary>
    ''' The answer string. It holds the slider value, the text entered, or IDs from the grid joined
    ''' by colons.
    ''' </summary>
    Private _r As String
    Private WithEvents cmdOK As GraphicalLabelControl
    Private WithEvents cmdCancel As GraphicalLabelControl
    Private WithEvents cList As GridControl
    Private WithEvents cSlider As GraphicalSlider
    Private WithEvents cText As TextBox
    Private picBack As PictureBox

    Const cPW As Integer = 480
    Const cPH As Integer = 320

    ''' <summary>
    ''' A copy of the background taken before any message text is drawn. DrawCalcText restores its
    ''' strip from here.
    ''' </summary>
    Private bgBackup As Bitmap

    ''' <summary>
    ''' Template whose "count" and "price" words are replaced in DrawCalcText.
    ''' </summary>
    Private calcFormat As String = ""
    Private unitPrice As Integer = 0
    Private itemIdKey As String = 0
    ''' <summary>
    ''' Upper length limit for text mode. It is overwritten by ShowMessage's maxC.
    ''' </summary>
    Private maxChars As Integer = 10
    Public Function GetResult() As String
        Return _r
    End Function

    Public Sub New(ByVal lc As Point, ByRef sInfo As Bitmap, Optional yesStr As String = "はい", Optional noStr As String = "いいえ")

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        Me.Location = lc
        Me.Size = New Size(cPW, cPH)
        picBack = New PictureBox
        Dim tbmp As Bitmap
        Dim gh As Graphics

        ' Only the top-left 480x320 of sInfo is copied, so later drawing never touches the
        ' caller's bitmap.
        tbmp = New Bitmap(cPW, cPH)
        gh = Graphics.FromImage(tbmp)
        gh.DrawImage(sInfo, 0, 0, New Rectangle(0, 0, cPW, cPH), GraphicsUnit.Pixel)
        gh.Dispose()

        With picBack
            .Location = New Point(0, 0)
            .Size = New Size(cPW, cPH)
            .Image = tbmp
            .Visible = True
        End With
        Me.Controls.Add(picBack)

        bgBackup = New Bitmap(cPW, cPH)
        gh = Graphics.FromImage(bgBackup)
        gh.DrawImage(picBack.Image, 0, 0, New Rectangle(0, 0, cPW, cPH), GraphicsUnit.Pixel)
        gh.Dispose()

        ' Buttons are placed from the bottom-right corner. For 480x320, OK sits at (300,285) and
        ' Cancel at (395,285).
        cmdOK = New GraphicalLabelControl(New Point(picBack.Width - 180, picBack.Height - 35), New Size(75, 25))
        cmdOK.CaptionSize = 14
        cmdOK.SetSourceImage(picBack.Image)
        cmdOK.Caption = yesStr
        cmdOK.ToggleOnClick = False
        picBack.Controls.Add(cmdOK)
        cmdCancel = New GraphicalLabelControl(New Point(picBack.Width - 85, picBack.Height - 35), New Size(75, 25))
        cmdCancel.CaptionSize = 14
        cmdCancel.SetSourceImage(picBack.Image)
        cmdCancel.Caption = noStr
        cmdCancel.ToggleOnClick = False
        picBack.Controls.Add(cmdCancel)
    End Sub
    ''' <summary>
    ''' Text input mode. OK is on only while the text (the default at first) has 1 to maxC characters.
    ''' </summary>
    Public Sub ShowMessage(ByVal msg As String, Optional hCancel As Boolean = False, Optional hinput As Boolean = False, Optional maxC As Integer = 10, Optional inputDef As String = "")

        Dim f As New Font("MS UI Gothic", 14)
        Dim gh As Graphics = Graphics.FromImage(picBack.Image)
        ' Text is drawn straight into the picture's image at (20,20), so it stays on top of
        ' whatever is already there.
        Helpers.DrawColorTaggedText(gh, msg, f, Color.White, 20, 20)
        f.Dispose()
        gh.Dispose()

        picBack.Refresh()

        cmdCancel.Visible = hCancel

        If hinput = True Then

            cText = New TextBox
            ' Must be set before Text is assigned below. Assigning Text raises TextChanged, which
            ' checks maxChars.
            maxChars = maxC

            With cText
                .Font = New Font(Me.Font.Name, 14)
                .Location = New Point(50, 220)
                .Size = New Size(380, 25)
                .Text = inputDef
                .ImeMode = ImeMode.[On]
                .Visible = True
            End With
            picBack.Controls.Add(cText)
            ' _r was filled by TextChanged from inputDef. For example, "abc" with maxC 10 makes OK
            ' clickable, while an empty default does not. Without input mode, OK keeps its current
            ' state.
            cmdOK.Interactive = (_r <> "")
        End If


    End Sub
    ''' <summary>
    ''' Layout mode draws the message at the top, then mt at x 10 and mv at half the width (240) on
    ''' row FR. mp goes 80 pixels above the bottom (y 240). _r is not set here.
    ''' </summary>
    Public Sub ShowMessage(ByVal msg As String, ByVal FR As Integer, ByVal mt As String, ByVal mv As String, ByVal mp As String)

        Dim f As New Font("MS UI Gothic", 14)
        Dim gh As Graphics = Graphics.FromImage(picBack.Image)
        Helpers.DrawColorTaggedText(gh, msg, f, Color.White, 20, 20)
        Helpers.DrawColorTaggedText(gh, mt, f, Color.White, 10, FR)
        Helpers.DrawColorTaggedText(gh, mv, f, Color.White, Me.Size.Width \ 2, FR)
        Helpers.DrawColorTaggedText(gh, mp, f, Color.White, 20, Me.Size.Height - 80)
        f.Dispose()
        gh.Dispose()

        picBack.Refresh()

        cmdCancel.Visible = False

    End Sub
    ''' <summary>
    ''' Slider mode uses FR as the starting value, both for the slider image and for the first total
    ''' line. _r is set only when the slider raises ValueChanging.
    ''' </summary>
    Public Sub ShowMessage(ByVal msg As String, ByVal FR As Integer, ByVal maxV As Integer, ByVal minV As Integer, ByVal mcalb As String, ByVal dprice As Integer)

        Dim f As New Font("MS UI Gothic", 14)
        Dim gh As Graphics = Graphics.FromImage(picBack.Image)
        Helpers.DrawColorTaggedText(gh, msg, f, Color.White, 20, 20)

        '入力スライダーを追加
        cSlider = New GraphicalSlider(New Point(50, 220), New Size(380, 20))

        With cSlider
            .ShowEndCaps = True
            .Maximum = maxV
            .Minimum = minV
            .Enabled = True
            .Visible = True
            .LoadImage(picBack.Image, FR)
        End With

        picBack.Controls.Add(cSlider)

        calcFormat = mcalb
        unitPrice = dprice
        f.Dispose()
        gh.Dispose()
        ' Called after calcFormat and unitPrice are assigned, because it reads both.
        DrawCalcText(FR)

        picBack.Refresh()

        If FR <= minV Then
            cmdOK.Interactive = False
        End If

    End Sub
    Public Sub ShowMessage(ByVal msg As String, ByVal sref As ArrayList, ByVal sItemKey As String, ByVal setItemID As String, Optional shideID As Boolean = False)

        itemIdKey = setItemID

        Dim f As New Font("MS UI Gothic", 14)
        Dim gh As Graphics = Graphics.FromImage(picBack.Image)
        Helpers.DrawColorTaggedText(gh, msg, f, Color.White, 20, 20)

        '入力スクロールリストを追加
        cList = New GridControl(New Point(50, 70), picBack.Image, False)
        With cList
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            ' A read-only grid switches the SelectRow handler to collecting every checked row.
            .[ReadOnly] = shideID
            .VisibleRows = 10
            .LoadData(Globals.Table.GetHeadersNamed(sItemKey), sref)
            .Visible = True
            .Enabled = True
        End With

        picBack.Controls.Add(cList)

        f.Dispose()
        gh.Dispose()

        picBack.Refresh()

        ' OK stays off until a row is checked.
        cmdOK.Interactive = False

    End Sub
    ''' <summary>
    ''' Fills in the template and right-aligns it in the 410x25 strip at (50,250), after restoring
    ''' that strip from bgBackup. For example, format "count = price" with FR 3 and unitPrice 50
    ''' gives "3 = 150".
    ''' </summary>
    Private Sub DrawCalcText(ByVal FR As Integer)
        Dim mStr As String = calcFormat
        mStr = mStr.Replace("count", FR)
        mStr = mStr.Replace("price", FR * unitPrice)

        Dim gh As Graphics = Graphics.FromImage(picBack.Image)
        Dim R As Rectangle = New Rectangle(50, 250, 410, 25)
        gh.DrawImage(bgBackup, 50, 250, R, GraphicsUnit.Pixel)

        '文字入力
        Dim rf As RectangleF = R
        Dim f As Font = New Font("MS UI Gothic", 14)

        Helpers.DrawAlignedText(gh, mStr, f, rf, Color.White, StringAlignment.Far, StringAlignment.Center, False)

        f.Dispose()
        gh.Dispose()

        picBack.Refresh()
    End Sub

    Private Sub cmdOK_Click() Handles cmdOK.LeftClicked
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click() Handles cmdCancel.LeftClicked

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' _r tracks the slider value as text. OK is clickable only strictly above Minimum, so with
    ''' minimum 0 a value of 0 disables it.
    ''' </summary>
    Private Sub cSlider_ValueChanged(ByRef vle As Integer, ByRef vlh As Boolean) Handles cSlider.ValueChanging
        _r = vle.ToString
        DrawCalcText(vle)
        '閾値を越えたら有効にする
        If vle > cSlider.Minimum Then
            cmdOK.Interactive = True
        Else
            cmdOK.Interactive = False
        End If
    End Sub

    Private Sub cList_LClick(ByVal index As Integer, ByVal Button As Integer) Handles cList.MouseRowChanged
    End Sub

    Private Sub cList_DMClick(ByVal index As Integer, ByVal Button As Integer) Handles cList.SelectRow
        ' Cleared on every selection, so an unchecked row leaves no stale answer.
        _r = ""

        ' An editable grid returns only the row just checked. A read-only grid returns all checked
        ' rows.
        If cList.[ReadOnly] = False Then
            If cList.IsRowChecked(index) Then
                _r = cList.GetCellText(index, itemIdKey)
                cmdOK.Interactive = True
            Else
                cmdOK.Interactive = False
            End If
        Else

            _r = ""
            For j As Integer = 0 To cList.LastRowIndex
                If cList.IsRowChecked(j) Then
                    _r += cList.GetCellText(j, itemIdKey) + ":"
                End If
            Next
            If _r <> "" Then
                ' Drops the trailing colon, so IDs 4 and 7 become "4:7".
                _r = _r.Substring(0, _r.Length - 1)
                cmdOK.Interactive = True
            Else
                cmdOK.Interactive = False

            End If


        End If
    End Sub

    Private Sub cText_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cText.KeyPress

        '「/」「:」「;」「.」「\」「,」は入力できないようにする
        Select Case e.KeyChar
            Case "/"c, ":"c, ";"c, "."c, "\"c, ","c
                e.Handled = True
        End Select

    End Sub

    Private Sub cText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cText.TextChanged

        ' Count is the number of characters. With maxChars 10, an 11-character entry clears _r and
        ' disables OK.
        If cText.Text <> "" AndAlso cText.Text.Count <= maxChars Then
            cmdOK.Interactive = True
            _r = cText.Text
        Else
            cmdOK.Interactive = False
            _r = ""
        End If

    End Sub

    Private Sub MessageForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
