' Draws multi-line report text over a background image inside a user control, in one of two modes.
' SetImage builds the background buffer and works out how many rows fit for the font size. SetText
' then splits the message on CRLF into the lines array and does one of two things: in Paged mode
' it shows the text from the top with a draggable thumb and wheel scrolling; otherwise it animates
' the text upward one row per Delay, appending later messages. Text repaints go through 描画, which
' restores the background with 消去 and then draws the rows, honouring inline color markup. All
' drawing and scroll math read the shared state structure, so SetImage must run before SetText for
' any row to appear.
Option Strict Off
Imports System.Threading.Thread

Public Class GraphicalReportControl
    ''' <summary>
    ''' state is a structure held in a field, so nested members such as state.Text.Padding are
    ''' assigned in place by the property setters below.
    ''' </summary>
    Dim state As ReportState
    ''' <summary>
    ''' Holds every report line currently kept. It is replaced by Paged and first Scrolling calls
    ''' and grown by later Scrolling calls; LineCount gives its logical length.
    ''' </summary>
    Dim lines As String()
    Public Delegate Sub ClickHandler()
    ''' <summary>
    ''' Raised only when DisplayBox is clicked while Mode is Paged.
    ''' </summary>
    Public Event Clicked As ClickHandler

    ''' <summary>
    ''' Sets the default styles, with a 50 pixel padding and a 500 ms animation delay, and hides the
    ''' thumb until Paged text overflows.
    ''' </summary>
    Private Sub 初期設定()
        state.Text.TextColor = Color.White
        state.Text.FontSize = 12
        state.Text.BorderColor = Color.Black
        state.Text.Padding = 50
        state.Highlight.HighlightColor = Color.Gold
        state.Highlight.Margin = 1
        state.ScrollbarWidth = 10
        state.Delay = 500

        ScrollBox.Visible = False
    End Sub

    Public Enum ReportMode
        Paged = 1
        Scrolling = 2
    End Enum
    Private Structure HighlightStyle
        ''' <summary>
        ''' Margin is also the inset that the thumb keeps from the top and bottom edges.
        ''' </summary>
        Dim HighlightColor As Color '画面下描画ラインの色
        Dim Margin As Integer '下線の太さ
    End Structure
    Private Structure TextStyle
        Dim Buffer As Bitmap
        Dim BorderColor As Color
        Dim Padding As Integer
        Dim FontSize As Integer
        Dim TextColor As Color
    End Structure
    Private Structure ScrollState
        ''' <summary>
        ''' Index of the first line shown in Paged mode; the drag and wheel handlers keep it between
        ''' 0 and LineCount - VisibleLines.
        ''' </summary>
        Dim Position As Integer '在表示しているレポートの位置
        Dim LastPosition As Integer
        Dim IsDragging As Boolean
        Dim DragStartY As Single
    End Structure
    Private Structure ReportState
        Dim Highlight As HighlightStyle ' 下線の色太さ
        Dim Text As TextStyle
        Dim Scroll As ScrollState
        Dim LineCount As Integer '表示している行数
        ''' <summary>
        ''' Pixels of thumb travel per line of scrolling, set when Paged text overflows.
        ''' </summary>
        Dim ScrollStep As Single
        Dim IsScrollable As Boolean
        ''' <summary>
        ''' Computed only in SetImage, so a later FontSize change does not update it until SetImage
        ''' runs again.
        ''' </summary>
        Dim VisibleLines As Integer 'レポートの縦幅
        Dim MaxLines As Integer
        ''' <summary>
        ''' Number of lines in the most recent Scrolling append; it drives the length of the append
        ''' animation.
        ''' </summary>
        Dim AddedLines As Integer
        Dim ScrollbarWidth As Integer
        Dim Image As Image
        ''' <summary>
        ''' The parameterless constructor leaves this at 0, which SetText treats the same as
        ''' Scrolling.
        ''' </summary>
        Dim Mode As ReportMode
        Dim Delay As Integer
        Dim IsPressed As Boolean
    End Structure
    ''' <summary>
    ''' Composes a new bitmap from the current report image plus, when it is visible, the thumb
    ''' image at its location. The caller receives a fresh bitmap on each read.
    ''' </summary>
    Public ReadOnly Property Snapshot() As Bitmap
        Get
            Dim bitmap1 As New Bitmap(DisplayBox.ClientSize.Width, DisplayBox.ClientSize.Height)
            Using g As Graphics = Graphics.FromImage(bitmap1)
                g.DrawImage(DisplayBox.Image, 0, 0, New Rectangle(0, 0, bitmap1.Width, bitmap1.Height), GraphicsUnit.Pixel)
                If ScrollBox.Visible Then
                    g.DrawImage(ScrollBox.Image, ScrollBox.Location.X, ScrollBox.Location.Y, New Rectangle(0, 0, ScrollBox.ClientSize.Width, ScrollBox.ClientSize.Height), GraphicsUnit.Pixel)
                End If
            End Using
            Return bitmap1
        End Get

    End Property
    ''' <summary>
    ''' Pause in milliseconds between animation frames in Scrolling mode.
    ''' </summary>
    Public Property Delay() As Integer
        Get
            Return (state.Delay)
        End Get
        Set(ByVal value As Integer)
            state.Delay = value
        End Set
    End Property
    ''' <summary>
    ''' Takes effect on the next SetImage, where it is passed on to build the background buffer.
    ''' </summary>
    Public Shadows Property Padding() As Integer
        Get
            Return state.Text.Padding
        End Get
        Set(ByVal value As Integer)
            state.Text.Padding = value
        End Set
    End Property
    ''' <summary>
    ''' Maps onto the border color used when the background buffer is built in SetImage, not onto
    ''' the control's own BackColor.
    ''' </summary>
    Public Shadows Property BackColor() As Color
        Get
            Return state.Text.BorderColor
        End Get
        Set(ByVal value As Color)
            state.Text.BorderColor = value
        End Set
    End Property
    Public Property HighlightColor() As Color
        Get
            Return state.Highlight.HighlightColor
        End Get
        Set(ByVal value As Color)
            state.Highlight.HighlightColor = value
        End Set
    End Property
    Public Property TextColor() As Color
        Get
            Return state.Text.TextColor
        End Get
        Set(ByVal value As Color)
            state.Text.TextColor = value
        End Set
    End Property
    Public Property FontSize() As Integer
        Get
            Return state.Text.FontSize
        End Get
        Set(ByVal value As Integer)
            state.Text.FontSize = value
        End Set
    End Property

    ''' <summary>
    ''' Both bitmaps are sized from the control size at construction, so later resizes do not resize
    ''' them.
    ''' </summary>
    Public Sub New()

        ' ユーザー コントロール デザイナをサポートするために、この呼び出しが必要です。
        Call InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        DisplayBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Text.Buffer = New Bitmap(Me.Size.Width, Me.Size.Height)
        ' ScrollBox becomes a child of DisplayBox, so its Location is measured in DisplayBox
        ' coordinates, which the drag handler relies on.
        Me.DisplayBox.Controls.Add(Me.ScrollBox)
        Call 初期設定()
    End Sub
    ''' <summary>
    ''' Same setup as the parameterless constructor, but it applies location and size before the
    ''' bitmaps are created and stores the chosen mode.
    ''' </summary>
    Public Sub New(ByVal locate As Point, ByVal controlSize As Size, ByVal mode As ReportMode)
        Call InitializeComponent()
        Me.Location = locate
        Me.Size = controlSize
        DisplayBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Text.Buffer = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Mode = mode
        Me.DisplayBox.Controls.Add(Me.ScrollBox)
        Call 初期設定()
    End Sub
    Public Sub SetImage(ByRef source As Image)
        state.Image = source

        Dim buf As Font = New Font(Me.Font.Name, state.Text.FontSize)

        ' Each row is the font height plus 2 pixels, so a 200 pixel tall control with an 18 pixel
        ' font fits 200 \ 20 = 10 rows.
        state.VisibleLines = Me.Size.Height \ (buf.Height + 2)
        buf.Dispose()
        ' Builds state.Text.Buffer, which 消去 later copies in as the background, from the source
        ' image, control position, size, border color and padding.
        Helpers.OverlayColorMatrix(state.Image, state.Text.Buffer, Me.Location, Me.Size, state.Text.BorderColor, state.Text.Padding)
        ' Any text shown before is dropped, because the new buffer and row count no longer match
        ' it.
        Call Clear()
    End Sub

    'ポイントで与えられた座標に文字を表示
    Private Sub レポートの文字の描画(ByRef g As Graphics, ByRef layout As RectangleF, ByVal tex As String, ByVal temp As Color)
        Dim tempfont As Font = New Font(Me.Font.Name, state.Text.FontSize)
        Dim br = New SolidBrush(temp)

        Dim textFormat As New StringFormat
        textFormat.Alignment = StringAlignment.Near '文字を左寄せで描画
        textFormat.LineAlignment = StringAlignment.Center
        g.DrawString(tex, tempfont, br, layout, textFormat)

        tempfont.Dispose()
        br.Dispose()
    End Sub
    ''' <summary>
    ''' Repaints the background, then draws lines from startLine onward. Offset pushes the first
    ''' drawn line down by that many rows, and rows that would pass the bottom are skipped. Row i is
    ''' drawn at y = 1 + (fontHeight + 2) * (i + offset).
    ''' </summary>
    Private Sub 描画(ByRef g As Graphics, ByVal startLine As Integer, Optional ByVal offset As Integer = 0)
        Dim layout As RectangleF
        Dim c1 As String, backtemp As Color
        Dim reportFont As Font = New Font(Me.Font.Name, state.Text.FontSize)
        Dim gene As String = "<color=#"
        Dim texcolor As String
        Dim c2 As String = "</color>"
        Dim tera As Integer = 0
        Dim sik As Integer = 0
        Dim reparation As Double = 0.5 'なんだかわからないけど文字のレイアウトギズギスになった時幅を広げる。[均等割り付け線幅][距離]
        Dim alpha As Double = 0.5 'なんだかわからないけど文字のレイアウトギズギスになった時幅を広げる。[均等割り付け線幅][距離]
        Dim textFormat As New StringFormat
        textFormat.Alignment = StringAlignment.Near '文字を左寄せで描画
        textFormat.LineAlignment = StringAlignment.Center

        ' A negative offset is clamped to 0.
        If 0 > offset Then
            offset = 0
        End If
        消去()
        Dim i As Integer
        For i = 0 To state.VisibleLines - offset - 1
            If i + startLine < state.LineCount Then
                ' A line of the form text\hex draws the part before the backslash in the color "#"
                ' + hex.
                If lines(i + startLine).IndexOf("\") >= 0 Then
                    Dim zz As String() = lines(i + startLine).Split("\")
                    backtemp = ColorTranslator.FromHtml("#" + zz(1))
                    layout.Location = New PointF(2, 1 + (reportFont.Height + 2) * i + offset * (reportFont.Height + 2))
                    layout.Size = New Size(Me.Size.Width - 2, reportFont.Height + 2)
                    Call レポートの文字の描画(g, layout, zz(0), backtemp)
                Else
                    layout.Location = New PointF(2, 1 + (reportFont.Height + 2) * i + offset * (reportFont.Height + 2))
                    tera = 0
                    sik = 0
                    ' Markup lines look like ab<color=#00FF00>cd</color>ef. For that line, sik =
                    ' 2, the '>' is at 16, the hex is Substring(10, 6) and the closing tag is at
                    ' 19. So "ab" is drawn in TextColor, "cd" in the tag color, and after tera =
                    ' 27, "ef" in TextColor.
                    sik = lines(i + startLine).IndexOf(gene)
                    If sik >= 0 Then
                        While sik >= 0
                            Dim tempsuu As Integer = lines(i + startLine).IndexOf(">", sik)
                            texcolor = ""
                            If 0 <= tempsuu Then
                                ' The hex runs from just after "<color=#" up to the next '>'.
                                texcolor = lines(i + startLine).Substring(sik + gene.Length, tempsuu + -1 * (sik + gene.Length))
                            End If
                            Dim atto As Integer = lines(i + startLine).IndexOf(c2, sik)
                            If tera < sik Then
                                c1 = lines(i + startLine).Substring(tera, sik - tera)
                                ' Each segment is measured separately so that segments sit side by
                                ' side. The next x advances by the measured width plus reparation.
                                layout.Size = g.MeasureString(c1, reportFont, 1000, textFormat)
                                layout.Size = New SizeF(layout.Width + alpha, layout.Height)
                                Call レポートの文字の描画(g, layout, c1, state.Text.TextColor)
                                layout.Location = New PointF(layout.Left + Helpers.MeasureTextWidth(g, reportFont, c1) + reparation, layout.Top)
                            End If
                            ' Stops the line when the closing tag is missing or comes before the
                            ' '>', so only the plain prefix before the tag is drawn.
                            If tempsuu >= atto OrElse atto >= lines(i + startLine).Length Then
                                Exit While
                            End If
                            c1 = lines(i + startLine).Substring(tempsuu + 1, atto - tempsuu - 1)
                            backtemp = ColorTranslator.FromHtml("#" + texcolor)
                            layout.Size = g.MeasureString(c1, reportFont, 1000, textFormat)
                            layout.Size = New SizeF(layout.Width + alpha, layout.Height)
                            Call レポートの文字の描画(g, layout, c1, backtemp)
                            layout.Location = New PointF(layout.Left + Helpers.MeasureTextWidth(g, reportFont, c1) + reparation, layout.Top)
                            ' Looks for the next opening tag after the current closing tag; tera
                            ' marks where the following plain text starts.
                            sik = lines(i + startLine).IndexOf(gene, atto)
                            tera = atto + c2.Length
                            ' After the last tag, any trailing plain text is drawn and the loop
                            ' ends. Without a trailing part the While condition ends it.
                            If sik = -1 AndAlso tera < lines(i + startLine).Length Then
                                c1 = lines(i + startLine).Substring(tera, lines(i + startLine).Length - tera)
                                layout.Size = g.MeasureString(c1, reportFont, 1000, textFormat)
                                layout.Size = New SizeF(layout.Width + alpha, layout.Height)
                                Call レポートの文字の描画(g, layout, c1, state.Text.TextColor)
                                layout.Location = New PointF(layout.Left + Helpers.MeasureTextWidth(g, reportFont, c1) + reparation, layout.Top)
                                Exit While
                            End If
                        End While
                    Else
                        ' A line without markup gets a single full-width rectangle.
                        layout.Size = New Size(Me.Size.Width - 1, reportFont.Height + 2)
                        Call レポートの文字の描画(g, layout, lines(i + startLine), state.Text.TextColor)
                    End If
                End If
            End If
        Next i
        reportFont.Dispose()
        textFormat.Dispose()
        DisplayBox.Refresh()
    End Sub
    ''' <summary>
    ''' First message in Scrolling mode: replaces all lines, then either bottom-aligns a short
    ''' message or animates it up from the middle row. Sleep runs on the calling thread, so this
    ''' returns only after the animation ends.
    ''' </summary>
    Private Sub 自分でスクロール(ByRef message As String)
        ' CRLF is turned into a NUL character and split on it, so only CRLF pairs break lines; a
        ' lone LF stays inside a line.
        Dim j As Integer, e2 As String = message.Replace(vbCrLf, vbNullChar), elm() As String = e2.Split(vbNullChar)
        Dim b, i, c As Integer
        Dim zou As Graphics
        ReDim lines(elm.Length - 1)
        state.LineCount = elm.Length
        For j = 0 To elm.Length - 1
            lines(j) = elm(j)
        Next j
        zou = Graphics.FromImage(DisplayBox.Image)
        zou.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' With VisibleLines = 10, a 3-line message is below half the rows, so it draws once at
        ' offset 7 and fills rows 7 to 9.
        If state.VisibleLines \ 2 > elm.Length - 1 Then
            描画(zou, 0, state.VisibleLines - elm.Length)
        Else
            描画(zou, 0, state.VisibleLines \ 2)
            Call Sleep(state.Delay)
            For i = 1 To elm.Length - (state.VisibleLines \ 2)
                If (state.VisibleLines \ 2) + i < state.VisibleLines Then
                    c = 0
                Else
                    c = state.VisibleLines \ 2 + i - state.VisibleLines
                End If
                b = state.VisibleLines \ 2 - i
                If 0 > b Then
                    b = 0
                End If
                描画(zou, c, b)
                Call Sleep(state.Delay)
            Next i
        End If
        zou.Dispose()
    End Sub
    ''' <summary>
    ''' Later messages in Scrolling mode: appends the new lines and scrolls so that the new text
    ''' rises into view below the old text.
    ''' </summary>
    Private Sub 削除しながらスクロール(ByRef message As String)
        Dim j, su As Integer, e2 As String = message.Replace(vbCrLf, vbNullChar), elm() As String = e2.Split(vbNullChar)
        Dim b, i, c As Integer
        Dim zou As Graphics
        b = 0
        ' Preserve keeps the existing lines; the new ones go after index LineCount - 1.
        ReDim Preserve lines(state.LineCount + elm.Length - 1)
        For j = 0 To elm.Length - 1
            lines(j + state.LineCount) = elm(j)
        Next j
        zou = Graphics.FromImage(DisplayBox.Image)
        zou.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        state.LineCount = state.LineCount + elm.Length
        state.AddedLines = elm.Length
        ' When everything still fits in the top half, the lines are bottom-aligned with no
        ' animation.
        If state.VisibleLines \ 2 > state.LineCount - 1 Then
            描画(zou, 0, state.VisibleLines - state.LineCount)
        ElseIf state.VisibleLines \ 2 >= state.AddedLines Then
            If state.VisibleLines >= state.LineCount Then
                描画(zou, 0, state.VisibleLines - state.LineCount)
            Else
                描画(zou, state.LineCount - state.VisibleLines, 0)
            End If
        Else
            su = state.LineCount - state.AddedLines - state.VisibleLines \ 2
            If 0 > su Then
                su = 0
                b = state.VisibleLines \ 2 - (state.LineCount - state.AddedLines)
            End If
            描画(zou, su, b)
            Call Sleep(state.Delay)
            For i = 1 To state.AddedLines - state.VisibleLines \ 2
                If state.LineCount - state.AddedLines + state.VisibleLines \ 2 + i <= state.VisibleLines Then
                    c = 0
                Else
                    c = state.LineCount - state.AddedLines + state.VisibleLines \ 2 + i - state.VisibleLines
                End If
                b = state.VisibleLines - (state.LineCount - state.AddedLines) - state.VisibleLines \ 2 - i
                If b < 0 Then
                    b = 0
                End If
                描画(zou, c, b)
                Call Sleep(state.Delay)
            Next i
        End If
        zou.Dispose()
    End Sub
    ''' <summary>
    ''' Paged mode: replaces all lines, draws them from the top and sets up the thumb when they
    ''' overflow the rows.
    ''' </summary>
    Private Sub 自動で上に流していく(ByRef message As String)
        Dim j As Integer, e2 As String = message.Replace(vbCrLf, vbNullChar), elm() As String = e2.Split(vbNullChar)
        Dim i As Single
        Dim zou As Graphics
        ReDim lines(elm.Length - 1)
        state.LineCount = elm.Length
        zou = Graphics.FromImage(DisplayBox.Image)
        zou.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        For j = 0 To elm.Length - 1
            lines(j) = elm(j)
        Next j
        描画(zou, 0)
        state.Scroll.Position = 0
        state.Scroll.LastPosition = 0
        If state.VisibleLines < state.LineCount Then
            state.IsScrollable = True
            ' Thumb height is the usable height times the visible fraction. For a 200 pixel
            ' control with margin 1, 10 rows and 40 lines, 198 * 0.25 = 49.5 becomes 50, and
            ' ScrollStep = (200 - 50) / (40 + 1 - 10), about 4.84 pixels per line.
            i = state.VisibleLines / state.LineCount
            ScrollBox.Location = New Point(Me.Size.Width - state.ScrollbarWidth - 1, state.Highlight.Margin)
            ScrollBox.Size = New Size(state.ScrollbarWidth, (Me.Size.Height - state.Highlight.Margin * 2) * i)
            ' The thumb never gets shorter than 10 pixels; in that case the step spreads the
            ' remaining travel over LineCount - 1 lines.
            If ScrollBox.Size.Height < 10 Then
                ScrollBox.Size = New Size(ScrollBox.Size.Width, 10)
                state.ScrollStep = (Me.Size.Height - ScrollBox.Size.Height) / (state.LineCount - 1)
            Else
                state.ScrollStep = (Me.Size.Height - ScrollBox.Size.Height) / (state.LineCount + 1 - state.VisibleLines)
            End If
            ScrollBox.Visible = True
        Else
            state.IsScrollable = False
            Me.ScrollBox.Visible = False
        End If
        zou.Dispose()
    End Sub
    Public Sub SetText(ByVal message As String)
        ' Empty text is ignored and leaves the current display untouched.
        If "" = message Then Exit Sub
        If state.Mode = ReportMode.Paged Then
            Call 自動で上に流していく(message)
        Else
            ' LineCount is 0 after construction or Clear, which selects the replace-and-animate
            ' path over the append path.
            If 0 = state.LineCount Then
                Call 自分でスクロール(message)
            Else '2つめ以降のレポート文字が来た時処理
                Call 削除しながらスクロール(message)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Restores the background from the buffer and draws the border in the highlight color and
    ''' thickness over it.
    ''' </summary>
    Private Sub 消去()
        Dim g As Graphics = Graphics.FromImage(DisplayBox.Image)

        g.DrawImage(state.Text.Buffer, 0, 0, New Rectangle(0, 0, Size.Width, Size.Height), GraphicsUnit.Pixel)
        Helpers.DrawBorder(g, Size.Width, Size.Height, state.Highlight.Margin, state.Highlight.HighlightColor)
        g.Dispose()
    End Sub
    ''' <summary>
    ''' Resetting LineCount makes the next Scrolling SetText start fresh rather than append.
    ''' </summary>
    Public Sub Clear()
        state.AddedLines = 0
        state.LineCount = 0
        Call 消去()
        Me.ScrollBox.Visible = False
        DisplayBox.Refresh()
    End Sub
    Private Sub DisplayBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.Click
        If state.Mode = ReportMode.Paged Then
            RaiseEvent Clicked()
        End If
    End Sub

    Private Sub DisplayBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.MouseLeave
        state.IsPressed = False
    End Sub
    ''' <summary>
    ''' Hovering over overflowing text outside Scrolling mode gives DisplayBox focus so that it
    ''' receives wheel events; IsPressed gates the wheel handler.
    ''' </summary>
    Private Sub DisplayBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseMove
        If state.Mode <> ReportMode.Scrolling Then
            If state.IsScrollable Then
                DisplayBox.Focus()
                state.IsPressed = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Records where inside the thumb the drag began, so the thumb keeps that grip offset while it
    ''' moves.
    ''' </summary>
    Private Sub ScrollBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBox.MouseDown
        state.Scroll.IsDragging = True
        state.Scroll.DragStartY = e.Y
    End Sub
    Private Sub ScrollBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBox.MouseMove
        If state.Scroll.IsDragging Then
            Dim tempucP As Point = DisplayBox.PointToClient(Cursor.Position)
            ' The new thumb top must stay below the top margin and within the control height;
            ' moves outside that range are ignored.
            If tempucP.Y - state.Scroll.DragStartY > state.Highlight.Margin Then
                If tempucP.Y - state.Scroll.DragStartY <= Me.Size.Height - ScrollBox.Size.Height Then
                    ScrollBox.Location = New Point(ScrollBox.Location.X, tempucP.Y - state.Scroll.DragStartY)

                    ' Converts thumb travel into a line index: a top of 50 with margin 1 and step
                    ' 4.84 gives Fix(49 / 4.84) = 10, clamped so the last page is never passed.
                    state.Scroll.Position = Fix((ScrollBox.Location.Y - state.Highlight.Margin) / state.ScrollStep)
                    If state.LineCount < state.Scroll.Position + state.VisibleLines Then
                        state.Scroll.Position = state.LineCount - state.VisibleLines
                    End If
                    ' Redraws only when the line index actually changes, which avoids repainting
                    ' on every pixel of movement.
                    If state.Scroll.Position <> state.Scroll.LastPosition Then
                        Dim test As Graphics = Graphics.FromImage(DisplayBox.Image)
                        描画(test, state.Scroll.Position, 0)
                        DisplayBox.Refresh()
                        state.Scroll.LastPosition = state.Scroll.Position
                        test.Dispose()
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub ScrollBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBox.MouseUp
        'ボタンを離したことがわかるようにする
        state.Scroll.IsDragging = False
        ' Snaps the thumb flush to the top or bottom edge when the drag ended on the first or last
        ' page, since pixel rounding can leave it slightly off.
        If state.Scroll.Position = 0 Then
            ScrollBox.Location = New Point(ScrollBox.Location.X, state.Highlight.Margin)
        ElseIf state.Scroll.Position = state.LineCount - state.VisibleLines Then
            ScrollBox.Location = New Point(ScrollBox.Left, Me.Size.Height - ScrollBox.Height - state.Highlight.Margin)
        End If
    End Sub

    ''' <summary>
    ''' Each wheel notch scrolls one line: a negative delta moves down and a positive one moves up,
    ''' with the thumb placed at margin + ScrollStep * Position.
    ''' </summary>
    Private Sub DisplayBox_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseWheel
        If state.IsPressed = False Then Exit Sub
        If e.Delta < 0 Then
            If state.Scroll.Position = state.LineCount - state.VisibleLines Then
                Exit Sub
            End If
            ' Reaching the last page pins the thumb to the bottom edge instead of using the step
            ' formula.
            If state.LineCount <= state.VisibleLines + state.Scroll.Position + 1 Then
                state.Scroll.Position = state.LineCount - state.VisibleLines
                ScrollBox.Location = New Point(ScrollBox.Location.X, Me.Size.Height - ScrollBox.Size.Height - state.Highlight.Margin)
            Else
                state.Scroll.Position = state.Scroll.Position + 1
                ScrollBox.Location = New Point(ScrollBox.Location.X, state.Highlight.Margin + Fix(state.ScrollStep * state.Scroll.Position))
            End If
        Else
            If state.Scroll.Position = 0 Then
                Exit Sub
            End If
            If state.Scroll.Position - 1 <= 0 Then
                state.Scroll.Position = 0
                ScrollBox.Location = New Point(ScrollBox.Location.X, state.Highlight.Margin)
            Else
                state.Scroll.Position = state.Scroll.Position - 1
                ScrollBox.Location = New Point(ScrollBox.Location.X, state.Highlight.Margin + Fix(state.ScrollStep * state.Scroll.Position))
            End If
        End If
        ' Every wheel move that got past the end checks repaints from the new Position with no
        ' offset.
        Dim test As Graphics = Graphics.FromImage(DisplayBox.Image)
        描画(test, state.Scroll.Position, 0)
        test.Dispose()
        DisplayBox.Refresh()
    End Sub

End Class
