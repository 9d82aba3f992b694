''' <summary>
''' Shows a background composited from a caller-supplied image and scrolls multi-line text upward
''' through a bordered picture, like film credits. Text colour, size, boldness, shadow colour, alpha
''' and outline settings all live in the single GlobalMatrix value. The constructors reset
''' GlobalMatrix to defaults, and the properties read and write it. PlayText draws TextLayer behind
''' every frame, so whatever ShowImage last composited there appears behind the scrolling text.
''' PlayText blocks while it animates and pumps messages, so a click can clear ExecutePlay_flg and
''' end the scroll early; it raises Finished once at the end either way.
''' </summary>
Public Class GraphicalMovieView
    Public Delegate Sub MovieFinishedHandler()
    '枠線の設定を管理
    Private Structure OutlineSettings
        Public Color As Color
        Public Width As Integer
    End Structure
    'テキスト描画設定を管理
    Private Structure TextStyle
        Public TextLayer As Bitmap
        Public ShadowColor As Color
        Public Alpha As Integer
        Public Size As Integer
        Public Color As Color
        Public Bold As Boolean
    End Structure
    ''' <summary>
    ''' The members are structures, so the property setters change GlobalMatrix in place through the
    ''' field path; a copy taken into a local variable would not write back.
    ''' </summary>
    Private Structure RenderState
        Public Text As TextStyle 'このユーザーコントロールで描画するテキスト設定
        Public Outline As OutlineSettings
        Public Background As Image 'ビットマップの背景グラフィック
    End Structure
    Private GlobalMatrix As RenderState
    ''' <summary>
    ''' True only while PlayText's frame loop runs; Display_Click clears it to stop the loop, and
    ''' IsPlaying exposes it.
    ''' </summary>
    Private ExecutePlay_flg As Boolean
    Public Event Finished As MovieFinishedHandler
    Public Property TextColor As Color
        Get
            TextColor = GlobalMatrix.Text.Color
        End Get
        Set(value As Color)
            GlobalMatrix.Text.Color = value
        End Set
    End Property
    Public Property TextAlpha As Integer
        Get
            TextAlpha = GlobalMatrix.Text.Alpha
        End Get
        Set(value As Integer)
            GlobalMatrix.Text.Alpha = value
        End Set
    End Property
    Public Property ShadowColor As Color
        Get
            ShadowColor = GlobalMatrix.Text.ShadowColor
        End Get
        Set(value As Color)
            GlobalMatrix.Text.ShadowColor = value
        End Set
    End Property
    Public Property FontSize As Integer
        Get
            FontSize = GlobalMatrix.Text.Size
        End Get
        Set(value As Integer)
            GlobalMatrix.Text.Size = value
        End Set
    End Property
    Public Property IsBold As Boolean
        Get
            IsBold = GlobalMatrix.Text.Bold
        End Get
        Set(value As Boolean)
            GlobalMatrix.Text.Bold = value
        End Set
    End Property
    Public Property OutlineColor As Color
        Get
            OutlineColor = GlobalMatrix.Outline.Color
        End Get
        Set(value As Color)
            GlobalMatrix.Outline.Color = value
        End Set
    End Property
    Public Property OutlineWidth As Integer
        Get
            OutlineWidth = GlobalMatrix.Outline.Width
        End Get
        Set(value As Integer)
            GlobalMatrix.Outline.Width = value
        End Set
    End Property
    Public ReadOnly Property IsPlaying As Boolean
        Get
            IsPlaying = ExecutePlay_flg
        End Get
    End Property
    ''' <summary>
    ''' Defaults are white 12-point regular text, a black shadow at alpha 50 and a one-pixel gold
    ''' outline; both constructors call this, so properties set afterwards override these values.
    ''' </summary>
    Private Sub ClearGlobalMatrix()
        GlobalMatrix.Text.ShadowColor = Color.Black
        GlobalMatrix.Text.Alpha = 50
        GlobalMatrix.Text.Color = Color.White
        GlobalMatrix.Text.Size = 12
        GlobalMatrix.Text.Bold = False
        GlobalMatrix.Outline.Color = Color.Gold
        GlobalMatrix.Outline.Width = 1
    End Sub
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Display.Image = New Bitmap(Size.Width, Size.Height)
        ' Both bitmaps take the control's size at this moment, which for this constructor is the
        ' designer size.
        GlobalMatrix.Text.TextLayer = New Bitmap(Size.Width, Size.Height)
        Call ClearGlobalMatrix()
        AddHandler Display.Click, AddressOf Display_Click
    End Sub
    Public Sub New(tLocation As Point, tSize As Size)
        MyBase.New()
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Location = tLocation : Size = tSize
        ' Size is assigned just before these allocations, so the display and text-layer bitmaps
        ' match the requested tSize.
        Display.Image = New Bitmap(Size.Width, Size.Height)
        GlobalMatrix.Text.TextLayer = New Bitmap(Size.Width, Size.Height)
        Call ClearGlobalMatrix()
        AddHandler Display.Click, AddressOf Display_Click
    End Sub
    ''' <summary>
    ''' クリックで字幕のスクロールを飛ばします(再生中でなければ何もしません)
    ''' </summary>
    Private Sub Display_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only clears the flag; PlayText notices it after the current frame's DoEvents and leaves
        ' its loop, then still waits OpenAfter and raises Finished.
        ExecutePlay_flg = False
    End Sub
    ''' <summary>
    ''' 背景を再構成します
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowImage(BackGroundcach As Image)
        GlobalMatrix.Background = BackGroundcach
        ' The background is composited into TextLayer using the control's Location and Size and
        ' the shadow colour and alpha; TextLayer then serves as the redraw source for this method
        ' and for every PlayText frame.
        Call Helpers.OverlayColorMatrix(GlobalMatrix.Background, ''ソースグラフィック
                                        GlobalMatrix.Text.TextLayer,
                                        Location, Size, ''ターゲットグラフィック
                                        GlobalMatrix.Text.ShadowColor,
                                        GlobalMatrix.Text.Alpha)
        Dim gr As Graphics = Graphics.FromImage(Display.Image)
        gr.DrawImage(GlobalMatrix.Text.TextLayer, 0, 0, New Rectangle(0, 0, Size.Width, Size.Height), GraphicsUnit.Pixel) '背景描画
        ' The border is drawn last so it sits on top of the background.
        Call Helpers.DrawBorder(gr, Size.Width, Size.Height, GlobalMatrix.Outline.Width, GlobalMatrix.Outline.Color) 'ライン描画
        gr.Dispose()
        Display.Refresh()
    End Sub
    'テキスト描画、日本語指定対応済
    Private Sub DrawString(ByRef gr As Graphics, ByRef TextArea As RectangleF, FontText As String, FontColor As Color)
        ' Uses the control's inherited font family at the configured size and ignores the Bold
        ' setting; text is left-aligned and vertically centred in TextArea.
        Dim f As New Font(Font.Name, GlobalMatrix.Text.Size)
        Dim brush As New SolidBrush(FontColor)
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Near : sf.LineAlignment = StringAlignment.Center
        gr.DrawString(FontText, f, brush, TextArea, sf)

        f.Dispose() : brush.Dispose()
    End Sub
    '文字幅取得
    Private Function GetStringHorizonByte(ByRef gr As Graphics, ByRef f As Font, StrVal As String) As Single
        Dim r(0) As CharacterRange
        r(0) = New CharacterRange(0, StrVal.Length)
        Dim sf As New StringFormat
        Dim rect As New RectangleF() : rect = New RectangleF(0, 0, 500, 100)
        sf.SetMeasurableCharacterRanges(r)
        ' Width comes from the bounds of one character range spanning the whole string, laid out
        ' inside a fixed 500 by 100 rectangle rather than the control's own area.
        Dim regions() As Region = gr.MeasureCharacterRanges(StrVal, f, rect, sf)
        Dim bounds As RectangleF = regions(0).GetBounds(gr)
        GetStringHorizonByte = bounds.Width()
    End Function
    ''' <summary>
    ''' テキストを下から流れるように表示します
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PlayText(Texts As String, Optional ByVal Time_ms As Double = 100, Optional ByVal OpenAfter As Double = 0)
        ' Newlines are mapped to NUL and split only to count lines; the full Texts string, colour
        ' tags included, is what gets drawn.
        Dim LineFeed() As String = Texts.Replace(vbNewLine, vbNullChar).Split(ControlChars.NullChar) '指定改行数を取得
        Dim gr As Graphics : Dim f As Font : Dim TempGraphics As Bitmap
        Dim TempBrush As SolidBrush
        Dim SourceArea As RectangleF : SourceArea = Nothing
        If GlobalMatrix.Text.Bold Then
            f = New Font("MS UI Gothic", GlobalMatrix.Text.Size, FontStyle.Bold)
        Else
            f = New Font("MS UI Gothic", GlobalMatrix.Text.Size)
        End If

        ' Each line gets f.Height plus 2 pixels; for example, three lines at a font height of 16
        ' give a 54-pixel strip, so the loop below runs 55 frames, about 5.5 seconds at the
        ' default 100 ms.
        TempGraphics = New Bitmap(Me.Width, (2 + f.Height) * LineFeed.Count)
        gr = Graphics.FromImage(TempGraphics)
        TempBrush = New SolidBrush(Color.Black)
        ' A black fill followed by MakeTransparent(Color.Black) leaves only the drawn text opaque,
        ' so the background shows through when the strip is overlaid.
        gr.FillRectangle(Brushes.Black, New Rectangle(0, 0, TempGraphics.Width, TempGraphics.Height))
        TempBrush.Dispose()
        Call Helpers.DrawColorTaggedText(gr, Texts, f, GlobalMatrix.Text.Color, 2, 2)
        '黒バックを透過する
        TempGraphics.MakeTransparent(Color.Black)
        gr.Dispose()
        Display.BackColor = Color.Black
        gr = Graphics.FromImage(Display.Image)
        Dim SourceWidth As Integer = 0
        Dim SourceHeight As Integer = 0
        Dim DrawOriginY As Integer = 0 'ビットマップへの描画座標Y
        Dim LinePen As Pen = New Pen(GlobalMatrix.Outline.Color, GlobalMatrix.Outline.Width)
        ExecutePlay_flg = True
        For i = 0 To TempGraphics.Height
            '字幕描画
            gr.DrawImage(GlobalMatrix.Text.TextLayer, 0, 0, New Rectangle(0, 0, Me.Size.Width, Me.Size.Height), GraphicsUnit.Pixel) '背景描画
            ' While the strip is entering, SourceWidth holds the number of rows copied and
            ' SourceHeight the destination Y; the first i rows land with their top at height minus
            ' i, so with height 160 and i = 40, rows 0-39 are drawn at y 120-159 and the text
            ' rises from the bottom edge.
            If i <= Me.Size.Height Then
                SourceWidth = i : SourceHeight = Me.Size.Height - i : DrawOriginY = 0
            Else
                ' Once the text fills the view, a full view height of rows is drawn at y = 0,
                ' starting at source row i - height. For example, with height 160 and i = 200,
                ' rows start at 40.
                SourceWidth = Me.Size.Height : SourceHeight = 0 : DrawOriginY = i - SourceWidth
            End If
            gr.DrawImage(TempGraphics, 0, SourceHeight, New Rectangle(0, DrawOriginY, TempGraphics.Width, SourceWidth), GraphicsUnit.Pixel)
            Call Helpers.DrawBorder(gr, Me.Size.Width, Me.Size.Height, GlobalMatrix.Outline.Width, GlobalMatrix.Outline.Color) 'ライン描画

            Display.Refresh()
            ' Sleep blocks the UI thread, and DoEvents then processes pending input, which is the
            ' only point where Display_Click can run and end the loop early.
            System.Threading.Thread.Sleep(CInt(Time_ms)) '遅滞計測
            Application.DoEvents()
            If ExecutePlay_flg = False Then Exit For
        Next
        ' Cleared here so IsPlaying is False during the OpenAfter wait, whether or not the scroll
        ' was skipped.
        ExecutePlay_flg = False
        System.Threading.Thread.Sleep(CInt(OpenAfter)) '閉じるまでの遅滞
        LinePen.Dispose()
        gr.Dispose()
        TempGraphics.Dispose() : f.Dispose()
        ' Raised whether the scroll ran to the end or was clicked away.
        RaiseEvent Finished()
    End Sub
End Class
