''' <summary>
''' グラフィカルなボタンを表すユーザーコントロールです。
''' </summary>
Public Class GraphicalLabelControl
    ''' <summary>SEを鳴らすためのデリゲートです。</summary>
    ''' <param name="SoundName">鳴らすSEの名前です。</param>
    Public Delegate Sub SoundRequestHandler(ByVal SoundName As String)
    ''' <summary>
    ''' Raised with "move" when the pointer first enters the control and with "click" on a left or
    ''' right mouse-up, and only while SoundEnabledFlag is True; the listener decides what to play
    ''' for each name.
    ''' </summary>
    Public Event SoundRequested As SoundRequestHandler

    ''' <summary>マウスポインタがアイテムに移動した場合に発生します。</summary>
    Public Delegate Sub EnterHandler()
    ''' <summary>
    ''' Raised once per entry, when MouseMove finds Hovered still False; further moves inside the
    ''' control do not raise it again.
    ''' </summary>
    Public Event Entered As EnterHandler

    ''' <summary>マウスがクリックされた場合に発生します。</summary>
    Public Delegate Sub LeftClickHandler()
    ''' <summary>
    ''' Raised on a left mouse-up before IsActiveFlag is updated, so a handler that reads IsActive
    ''' sees the state from before this click.
    ''' </summary>
    Public Event LeftClicked As LeftClickHandler

    ''' <summary>マウスポインタがアイテムから離れた場合に発生します。</summary>
    Public Delegate Sub MouseLeaveHandler()
    ''' <summary>
    ''' Raised from MouseLeave only; ClearHover resets the hover look without raising it.
    ''' </summary>
    Public Event MouseLeft As MouseLeaveHandler

    ''' <summary>マウスが右クリックされた場合に発生します。</summary>
    Public Delegate Sub RightClickHandler()
    ''' <summary>
    ''' A right click raises this event but never changes IsActiveFlag, even when ToggleOnClickFlag
    ''' is set.
    ''' </summary>
    Public Event RightClicked As RightClickHandler

#Region "このユーザーコントロールの設定"
    Private Structure ActiveLayerSettings
        Public Tint As Color                        '色
        ''' <summary>
        ''' Filled by CreateActiveImage once Source is set, and redrawn whenever ActiveTint or
        ''' ActiveOpacity changes.
        ''' </summary>
        Public Image As Bitmap                      'このボタンの領域が見える形にコピーする時に、コピー元としても使われる、
        '「オルタネートボタンとしてONになっている時に前面表示する」画像
        Public Opacity As Integer                   '透過度[%]
    End Structure

    Private Structure HoverLayerSettings
        Public HoverTint As Color                   '色
        Public HoverImage As Bitmap                 'このボタンの領域が見える形にコピーする時に、コピー元としても使われる、
        '「マウスカーソルが乗っかっている時に前面表示する」画像
        Public HoverOpacity As Integer              '透過度[%]
    End Structure


    Private Structure BaseLayerSettings
        Public BaseTint As Color                    '色
        Public BaseImage As Bitmap                  'このボタンの領域が見える形にコピーする時に、コピー元としても使われる、
        '背面表示する画像
        Public BaseOpacity As Integer               '透過度[%]
    End Structure

    Private Structure BorderSettings
        Public BorderColor As Color                 '枠の線の色
        Public BorderWidth As Integer               '枠の大きさ
    End Structure

    ''' <summary>
    ''' Background is the image drawn instead of any layer while InteractiveFlag is False; the other
    ''' members only affect DrawCaption.
    ''' </summary>
    Private Structure CaptionSettings
        Public Content As String                    'ボタンに表示する文字列
        Public TextColor As Color                   '色
        Public FontSize As Integer                  'フォントのサイズ
        Public Bold As Boolean                      'ボールドにするか
        Public Format As StringFormat               '文字列の書式
        ''' <summary>
        ''' ボタンとして機能しない時に表示する画像
        ''' </summary>
        Public Background As Bitmap
    End Structure

    ''' <summary>
    ''' Holds every setting and flag, so the property setters, the drawing routines and the mouse
    ''' handlers all read and write this one value.
    ''' </summary>
    Private Structure LabelState
        Public ActiveLayer As ActiveLayerSettings        'オルタネートボタンとしてONになっている時に前面表示する画像
        Public BaseLayer As BaseLayerSettings            '背面表示する画像
        Public Border As BorderSettings                  '枠の線の色と大きさ
        Public HoverLayer As HoverLayerSettings          'マウスカーソルが乗っかっている時に前面表示する画像
        Public Caption As CaptionSettings                'このボタンに表示する文字列
        ''' <summary>
        ''' Stays Nothing until SetSourceImage runs; every setter checks it to decide whether the
        ''' layer bitmaps exist yet and can be rebuilt and drawn.
        ''' </summary>
        Public Source As Image                           'このコントロールの土台になる「描画用グラフィックス生成時にコピーされるもの」

        Public IsActiveFlag As Boolean          'オルタネートボタンとしてONになっているかどうか
        Public StickyToggleFlag As Boolean      'オルタネートボタンの場合一度ONにすると押さないと戻らないかどうか
        Public ToggleOnClickFlag As Boolean     'オルタネートボタンの場合、左クリックで機能するかどうか
        Public SoundEnabledFlag As Boolean      'SEを鳴らすかどうか
        Public InteractiveFlag As Boolean       'ボタンとして機能するか
        ''' <summary>
        ''' Set by MouseMove and cleared by MouseLeave or ClearHover; while True, DrawBody shows the
        ''' hover layer whatever IsActiveFlag says.
        ''' </summary>
        Public Hovered As Boolean               'フォーカスキャッチ中かどうか
    End Structure

    ''' <summary>
    ''' Being a Structure, its nested members are changed in place through Me.std; copying a member
    ''' out to a local and editing the copy would leave the control's state unchanged.
    ''' </summary>
    Private std As LabelState                   '各プロパティを格納する内部変数

    '各プロパティをデフォルト状態にする
    Private Sub InitializeProperties()
        '背面表示用の初期色: 青
        Me.std.BaseLayer.BaseTint = Color.Blue
        '背面表示用の初期透明度: 50%
        Me.std.BaseLayer.BaseOpacity = 50

        '前面「通常時」表示用の初期色: オレンジ
        Me.std.ActiveLayer.Tint = Color.Orange
        '前面「通常時」表示用の初期透明度: 50%
        Me.std.ActiveLayer.Opacity = 50

        '前画面反転表示用の初期色: 緑
        Me.std.HoverLayer.HoverTint = Color.Green
        '前画面反転表示用の初期透明度: 50%
        Me.std.HoverLayer.HoverOpacity = 50

        '文字列描画用書式指定子を初期化、作成する
        Me.std.Caption.Format = New StringFormat
        '文字列の縦、横での整列位置をコントロールの中に入るようにする
        '縦詰め位置
        Me.std.Caption.Format.LineAlignment = StringAlignment.Center
        '横詰め位置
        Me.std.Caption.Format.Alignment = StringAlignment.Center

        '文字列の大きさ: 9
        Me.std.Caption.FontSize = 9
        'ボールドにするかどうか: しない(False)
        Me.std.Caption.Bold = False
        '文字色: ゴールド
        Me.std.Caption.TextColor = Color.Gold

        '枠の線の幅: 1
        Me.std.Border.BorderWidth = 1
        '枠の線の色: ゴールド
        Me.std.Border.BorderColor = Color.Gold

        'オルタネートボタンとしてONか: しない
        Me.std.IsActiveFlag = False
        'ボタンとして機能するか。初期値: する
        Me.std.InteractiveFlag = True
        '左クリックで切り替えるか: しない
        Me.std.ToggleOnClickFlag = False
        'SEを鳴らすかどうか: する
        Me.std.SoundEnabledFlag = True
        '１度押したら戻らないボタンか: しない
        Me.std.StickyToggleFlag = False
        '初期値: フォーカスキャッチ中ではない
        Me.std.Hovered = False
    End Sub

#Region "プロパティ（実装ソースコード中で変更できる設定情報）"
    ''' <summary>現在描画されている画像を返します。</summary>
    ReadOnly Property CurrentImage() As Bitmap
        Get
            ' Returns the PictureBox's own bitmap, which Redraw keeps drawing into, so a caller
            ' holding it sees later redraws.
            Return Me.DisplayPicture.Image
        End Get
    End Property

    ''' <summary>"通常時前面表示" に使う画像レイヤーの透過度[%] を返す／設定します。</summary>
    Public Property ActiveOpacity() As Integer
        Get
            Return Me.std.ActiveLayer.Opacity
        End Get
        Set(value As Integer)
            ' Opacity is stored as a percentage; while Source is still Nothing, the value is only
            ' kept and gets used when SetSourceImage builds the layers.
            Me.std.ActiveLayer.Opacity = value
            'ImageSourceデータがセットされていない時にプロパティが変更された場合、すぐに再描画する必要は無い
            If Not Me.std.Source Is Nothing Then
                '色が変わってしまった、再度色を透過度に合わせて設定しないといけない
                CreateActiveImage()
                '再描画
                Redraw()
                ' The layer must be rebuilt before Redraw, because DrawBody only copies the
                ' prepared bitmap and never reapplies tint or opacity itself.
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"通常時前面表示" に使う画像レイヤーの色を返す／設定します。</summary>
    Public Property ActiveTint() As Color
        Get
            Return Me.std.ActiveLayer.Tint
        End Get
        Set(value As Color)
            Me.std.ActiveLayer.Tint = value
            'ImageSourceデータがセットされていない時にプロパティが変更された場合、すぐに再描画する必要は無い
            If Not Me.std.Source Is Nothing Then
                ' Same order as ActiveOpacity: rebuild the active layer from Source, then compose
                ' it again.
                CreateActiveImage()
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"反転時前面表示" に使う画像レイヤーの透過度[%] を返す／設定します。</summary>
    Public Property HoverOpacity() As Integer
        Get
            Return Me.std.HoverLayer.HoverOpacity
        End Get
        Set(value As Integer)
            Me.std.HoverLayer.HoverOpacity = value
            '色データさえセットされていればすぐに再描画してよし。
            If Not Me.std.Source Is Nothing Then
                ' Only the hover layer is rebuilt; the base and active bitmaps keep their earlier
                ' tint.
                CreateHoverImage()
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"反転時前面表示" に使う画像レイヤーの色を返す／設定します。</summary>
    Public Property HoverTint() As Color
        Get
            Return Me.std.HoverLayer.HoverTint
        End Get
        Set(value As Color)
            Me.std.HoverLayer.HoverTint = value
            If Not Me.std.Source Is Nothing Then
                ' Rebuilding is needed even while the pointer is away, so that the next hover
                ' shows the new color.
                CreateHoverImage()
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"背面表示" に使う画像レイヤーの透過度[%] を返す／設定します。</summary>
    Public Property BaseOpacity() As Integer
        Get
            Return Me.std.BaseLayer.BaseOpacity
        End Get
        Set(value As Integer)
            Me.std.BaseLayer.BaseOpacity = value
            If Not Me.std.Source Is Nothing Then
                ' Only the base layer is rebuilt from Source with the new percentage.
                CreateBaseImage()
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"背面表示" に使う画像レイヤーの色を返す／設定します。</summary>
    Public Property BaseTint() As Color
        Get
            Return Me.std.BaseLayer.BaseTint
        End Get
        Set(value As Color)
            Me.std.BaseLayer.BaseTint = value
            If Not Me.std.Source Is Nothing Then
                ' Same path as BaseOpacity: rebuild the base layer, then compose it again.
                CreateBaseImage()
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"枠の色" を返す／設定します。</summary>
    Public Property BorderColor() As Color
        Get
            Return Me.std.Border.BorderColor
        End Get
        Set(value As Color)
            Me.std.Border.BorderColor = value
            If Not Me.std.Source Is Nothing Then
                ' The border is drawn straight onto the composed image, so no layer needs
                ' rebuilding.
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"枠の大きさ" を返す／設定します。</summary>
    Public Property BorderWidth() As Integer
        Get
            Return Me.std.Border.BorderWidth
        End Get
        Set(value As Integer)
            Me.std.Border.BorderWidth = value
            If Not Me.std.Source Is Nothing Then
                ' A width of 0 or less makes DrawBorder skip the frame; the width also moves the
                ' caption's rectangle inward.
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"表示文字列" を返す／設定します。</summary>
    Public Property Caption() As String
        Get
            Return Me.std.Caption.Content
        End Get
        Set(value As String)
            Me.std.Caption.Content = value
            If Not Me.std.Source Is Nothing Then
                ' An empty caption, or Nothing (which VB's "=" treats as equal to ""), makes
                ' DrawCaption draw no text.
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"文章の横での整列位置"を返す／設定します。</summary>
    Public Property CaptionAlignment() As StringAlignment
        Get
            Return Me.std.Caption.Format.Alignment
        End Get
        Set(value As StringAlignment)
            ' This changes the StringFormat created in InitializeProperties in place; vertical
            ' centering set there is kept.
            Me.std.Caption.Format.Alignment = value

            If Not Me.std.Source Is Nothing Then
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"表示文字列の大きさ" を返す／設定します。</summary>
    Public Property CaptionSize() As Integer
        Get
            Return Me.std.Caption.FontSize
        End Get
        Set(value As Integer)
            ' The size goes into a new Font on every DrawCaption call, so no cached font needs
            ' replacing.
            Me.std.Caption.FontSize = value
            If Not Me.std.Source Is Nothing Then
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"表示文字列はボールドか" を返す／設定します。</summary>
    Public Property CaptionBold() As Boolean
        Get
            Return Me.std.Caption.Bold
        End Get
        Set(value As Boolean)
            ' Picked up the next time DrawCaption builds its Font, which is bold only while this
            ' flag is True.
            Me.std.Caption.Bold = value
            If Not Me.std.Source Is Nothing Then
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"表示文字列の色" を返す／設定します。</summary>
    Public Property CaptionColor() As Color
        Get
            Return Me.std.Caption.TextColor
        End Get
        Set(value As Color)
            ' A new SolidBrush is made from this color on each DrawCaption call.
            Me.std.Caption.TextColor = value
            If Not Me.std.Source Is Nothing Then
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"オルタネートボタンとしてONか" を返す／設定します。</summary>
    Public Property IsActive() As Boolean
        Get
            Return Me.std.IsActiveFlag
        End Get
        Set(value As Boolean)
            ' Setting this from code raises no click events and plays no sound; it only changes
            ' which layer DrawBody picks.
            Me.std.IsActiveFlag = value

            '再描画
            If Not Me.std.Source Is Nothing Then
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"ボタンとして機能するか" を返す／設定します。</summary>
    Public Property Interactive() As Boolean
        Get
            Return Me.std.InteractiveFlag
        End Get
        Set(value As Boolean)
            ' While False, DrawBody shows Caption.Background, and the mouse handlers return at
            ' once, so no events or sounds fire.
            Me.std.InteractiveFlag = value
            '再描画
            If Not Me.std.Source Is Nothing Then
                Redraw()
                DisplayPicture.Refresh()
            End If
        End Set
    End Property

    ''' <summary>"オルタネートボタンの場合、一度ONにすると押すまで戻らないか" を返す／設定します。</summary>
    Public Property StickyToggle() As Boolean
        Get
            Return Me.std.StickyToggleFlag
        End Get
        Set(value As Boolean)
            ' Changes click behavior only, so nothing is redrawn.
            Me.std.StickyToggleFlag = value
        End Set
    End Property

    ''' <summary>"オルタネートボタンの場合、左クリックに反応するか" を返す／設定します。</summary>
    Public Property ToggleOnClick() As Boolean
        Get
            Return Me.std.ToggleOnClickFlag
        End Get
        Set(value As Boolean)
            ' Only MouseUp reads this flag; without it, left clicks never change IsActiveFlag.
            Me.std.ToggleOnClickFlag = value
        End Set
    End Property

    ''' <summary>"SEを鳴らすかどうか" を返す／設定します。</summary>
    Public Property SoundEnabled() As Boolean
        Get
            Return Me.std.SoundEnabledFlag
        End Get
        Set(value As Boolean)
            ' Events other than SoundRequested are still raised while this is False.
            Me.std.SoundEnabledFlag = value
        End Set
    End Property
#End Region
#End Region

#Region "初期化"
    'コンストラクタ
    Public Sub New()
        '初期化
        InitializeComponent()
        ' The bitmaps take the control's size as set by InitializeComponent; if Size changes
        ' later, they are not reallocated.
        DisplayPicture.Image = New Bitmap(Size.Width, Size.Height)
        std.BaseLayer.BaseImage = New Bitmap(Size.Width, Size.Height)
        std.HoverLayer.HoverImage = New Bitmap(Size.Width, Size.Height)
        std.ActiveLayer.Image = New Bitmap(Size.Width, Size.Height)
        std.Caption.Background = New Bitmap(Size.Width, Size.Height)
        ' Runs last so the default tints, opacities and flags are in place before any
        ' SetSourceImage call.
        InitializeProperties()
    End Sub

    '    @param  point座標
    '    @param  ボタンの大きさ
    Public Sub New(ByVal p As Point, ByVal s As Size)
        '初期化
        InitializeComponent()

        '座標とサイズを決定する
        Location = p
        ' Location and Size are set before the bitmaps are made, so every layer matches the
        ' requested size, and Location is what later passes to Helpers.OverlayColorMatrix.
        Size = s

        'グラフィックパネルを作成する
        DisplayPicture.Image = New Bitmap(Size.Width, Size.Height)
        '変数にも代入しておく（ピクチャーボックスのイメージは処理に時間がかかるので）
        std.BaseLayer.BaseImage = New Bitmap(Size.Width, Size.Height)
        ' Each state gets its own prepared bitmap, so switching state while drawing only needs a
        ' copy, not a recolor.
        std.HoverLayer.HoverImage = New Bitmap(Size.Width, Size.Height)
        std.ActiveLayer.Image = New Bitmap(Size.Width, Size.Height)
        ' 文字列表示用イメージも用意しておく
        std.Caption.Background = New Bitmap(Size.Width, Size.Height)

        'プロパティを初期化する
        InitializeProperties()
    End Sub
#End Region

#Region "外部から実行できる関数"
    '#     proc    スキン作成（srcを設定した後に使う）
    '#     @param  イメージソース
    Public Sub SetSourceImage(ByRef src As Image)
        '     初回実行時に描画データを設定する
        If Me.std.Source Is Nothing Then

            ' Only the first call gets here; once Source is set, any later call to this method
            ' does nothing, so the layers cannot be rebuilt from a new source this way.
            Me.std.Source = src

            '     グラフィック画像を作成する
            CreateBaseImage()
            ' All three layers are built from the same Source, with the control's current Location
            ' and Size and the tint and opacity stored for each layer.
            CreateHoverImage()
            CreateActiveImage()

            ' The non-interactive background uses a fixed black at 50, not a property, so no
            ' setter rebuilds it.
            Helpers.OverlayColorMatrix(Me.std.Source, Me.std.Caption.Background, Me.Location, Me.Size, Color.Black, 50) '文字列表示用イメージを作成する

            ' 本体を作成する

            Dim ag As Graphics = Graphics.FromImage(Me.DisplayPicture.Image)
            ' Here the caption is drawn before the border, while Redraw draws the border first and
            ' the caption on top; this matters only where they overlap.
            Call DrawBody(ag)
            Call DrawCaption(ag)
            Call DrawBorder(ag)

            ' No Refresh is called here, unlike Redraw.
            ag.Dispose()
        End If
    End Sub

    '     proc    マウスが乗っている状態の表示を解除する
    Public Sub ClearHover()
        ' The hover look is dropped without raising MouseLeft or playing a sound.
        Me.std.Hovered = False
        Redraw()
    End Sub

#End Region

#Region "スキン作成"
    ''' <summary>
    ''' 本体、枠、文字列を描画します。
    ''' </summary>
    Public Sub Redraw()
        ' Each call paints the whole chosen layer over the full area first, so earlier text and
        ' frame are fully covered before they are drawn again.
        Dim g As Graphics = Graphics.FromImage(DisplayPicture.Image)
        Call DrawBody(g)
        Call DrawBorder(g)
        Call DrawCaption(g)
        g.Dispose()
        ' Redraw refreshes the PictureBox itself, so the mouse handlers need no separate Refresh.
        DisplayPicture.Refresh()
    End Sub

    '#     proc    背景（背面表示）画像を作成する
    Private Sub CreateBaseImage()
        ' The result is written into the existing BaseImage bitmap, so its size stays what the
        ' constructor allocated.
        Helpers.OverlayColorMatrix(Me.std.Source, Me.std.BaseLayer.BaseImage, Me.Location, Me.Size, Me.std.BaseLayer.BaseTint, Me.std.BaseLayer.BaseOpacity)
    End Sub

    '#     proc    ActiveMouseOver時に表示する画像を作成する
    Private Sub CreateHoverImage()
        ' Same call as CreateBaseImage, but writing into HoverImage with the hover tint and
        ' opacity.
        Helpers.OverlayColorMatrix(Me.std.Source, Me.std.HoverLayer.HoverImage, Me.Location, Me.Size, Me.std.HoverLayer.HoverTint, Me.std.HoverLayer.HoverOpacity)
    End Sub
    '#     proc    Active時に表示する画像を作成する
    Private Sub CreateActiveImage()
        ' Writes into ActiveLayer.Image, the bitmap DrawBody shows for an active button when the
        ' pointer is away.
        Helpers.OverlayColorMatrix(Me.std.Source, Me.std.ActiveLayer.Image, Me.Location, Me.Size, Me.std.ActiveLayer.Tint, Me.std.ActiveLayer.Opacity)
    End Sub

    '#     proc    枠（線）を描画する
    '#     @param  ImageSource書き込み先グラフィック
    Private Sub DrawBorder(ByRef g As Graphics)
        '枠の線が描画される場合
        If Me.std.Border.BorderWidth > 0 Then
            ' A Pen draws centered on its line; for example, a width of 2 on a 100x30 control
            ' gives a rectangle 98 wide and 28 high from (0,0).
            Dim p As New Pen(Me.std.Border.BorderColor, Me.std.Border.BorderWidth)

            ' Subtracting the width from both sizes pulls the right and bottom edges in.
            g.DrawRectangle(p, 0, 0, Me.Size.Width - Me.std.Border.BorderWidth, Me.Size.Height - Me.std.Border.BorderWidth)
            p.Dispose()
        End If
    End Sub

    '#     proc    文字列を描画する
    '#     @param  ImageSource書き込み先グラフィック
    Private Sub DrawCaption(ByRef g As Graphics)

        '文字列が無ければ終わり
        If Me.std.Caption.Content = "" Then Exit Sub

        ' Uses the control's own Font family, with size and bold taken from Caption settings.
        Dim f As Font

        If Me.std.Caption.Bold Then
            ' FontSize is in the Font constructor's default unit, so it follows that unit rather
            ' than pixels.
            f = New Font(Me.Font.Name, Me.std.Caption.FontSize, FontStyle.Bold)
        Else
            f = New Font(Me.Font.Name, Me.std.Caption.FontSize)
        End If

        ' The text area is inset by twice the border width at the top-left but loses only one
        ' border width in size; for example, with width 1 on a 100x30 control it is (2,2,98,28).
        Dim dr As New RectangleF(Me.std.Border.BorderWidth * 2, Me.std.Border.BorderWidth * 2, Me.Size.Width - Me.std.Border.BorderWidth * 2, Me.Size.Height - Me.std.Border.BorderWidth * 2)
        Dim b As New SolidBrush(Me.std.Caption.TextColor)
        g.DrawString(Me.std.Caption.Content, f, b, dr, Me.std.Caption.Format)

        '後始末
        f.Dispose()
        ' Both the font and the brush are made per call and freed here, so repeated redraws leave
        ' no GDI objects behind.
        b.Dispose()
    End Sub

    '#     proc    ボタン本体描画
    '#     @param  ImageSource書き込み先グラフィック
    Private Sub DrawBody(ByRef g As Graphics)
        '描画する画像データを準備する
        Dim rc As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)

        ' Checked in this order: non-interactive first, then active and not hovered, then neither,
        ' then hovered. For example, Interactive True, Hovered False and IsActive True draws the
        ' active layer. Hovered True draws the hover layer whatever IsActive is.
        If Me.std.InteractiveFlag = False Then
            'ボタンとして機能しない時
            g.DrawImage(Me.std.Caption.Background, 0, 0, rc, GraphicsUnit.Pixel)
        ElseIf Not Me.std.Hovered AndAlso Me.std.IsActiveFlag Then
            'マウスが乗っかってなくて、オルタネートボタンとしてONになっている時
            g.DrawImage(Me.std.ActiveLayer.Image, 0, 0, rc, GraphicsUnit.Pixel)
        ElseIf Not Me.std.Hovered AndAlso Not Me.std.IsActiveFlag Then
            'マウスが乗っかってなくて、オルタネートボタンでもないか、オフの時
            g.DrawImage(Me.std.BaseLayer.BaseImage, 0, 0, rc, GraphicsUnit.Pixel)
        ElseIf Me.std.Hovered Then
            'マウスが乗っかってる時
            g.DrawImage(Me.std.HoverLayer.HoverImage, 0, 0, rc, GraphicsUnit.Pixel)
        End If
    End Sub

#End Region

#Region "マウスイベント："
    '#     proc    クリックされた時
    Private Sub DisplayPicture_Click(ByVal e As Object, ByVal s As System.EventArgs) Handles DisplayPicture.Click
    End Sub

    '#     proc    マウスカーソルが上に載った時
    Private Sub DisplayPicture_MouseMove(ByVal e As Object, ByVal s As System.Windows.Forms.MouseEventArgs) Handles DisplayPicture.MouseMove
        ' A non-interactive control ignores the pointer completely, so Hovered stays as it was.
        If Me.std.InteractiveFlag = False Then Exit Sub

        ' Focus is moved only while the picture is visible, because a hidden control cannot take
        ' focus.
        If DisplayPicture.Visible = True Then
            '表示されている時のみフォーカスする
            DisplayPicture.Focus()
        End If


        ' The Hovered check makes the redraw, sound and Entered event happen once per entry, not
        ' on every move event.
        If Me.std.Hovered = False Then
            '前画面反転表示を行う
            Me.std.Hovered = True
            Call Redraw()

            ' The sound request comes before Entered, so listeners get "move" first.
            If Me.std.SoundEnabledFlag Then RaiseEvent SoundRequested("move")
            RaiseEvent Entered()
        End If
    End Sub

    '#     proc    マウスがクリックされた時。
    Private Sub DisplayPicture_MouseUp(ByVal e As Object, ByVal s As System.Windows.Forms.MouseEventArgs) Handles DisplayPicture.MouseUp
        ' Non-interactive controls swallow both buttons: no sound, no events and no redraw.
        If Me.std.InteractiveFlag = False Then Exit Sub
        '１度押したら消えないタイプで、まだ消えていない時は押せない
        If Me.std.ToggleOnClickFlag Then
            ' With ToggleOnClick and StickyToggle both on and the button already active, a left
            ' click is dropped before any sound or event, while a right click still goes through.
            If Me.std.StickyToggleFlag AndAlso Me.std.IsActiveFlag Then
                ' For example: sticky, toggle and active are all True and Left is released, so the
                ' method returns here and IsActiveFlag stays True.
                If s.Button = MouseButtons.Left Then Exit Sub
            End If
        End If


        ' Buttons other than Left or Right raise nothing here but still reach the state update and
        ' Redraw below.
        If (s.Button = MouseButtons.Left) Then
            '左クリックの場合
            If Me.std.SoundEnabledFlag = True Then RaiseEvent SoundRequested("click")
            ' Raised before the state change below, so handlers see the old IsActiveFlag.
            RaiseEvent LeftClicked()
        ElseIf (s.Button = MouseButtons.Right) Then
            '右クリックの場合
            If Me.std.SoundEnabledFlag = True Then RaiseEvent SoundRequested("click")
            ' A right click plays the same "click" sound as a left one.
            RaiseEvent RightClicked()
        End If

        '1度ONにすると押さないと消えないタイプかどうか
        If (Me.std.ToggleOnClickFlag = True AndAlso Me.std.StickyToggleFlag = True AndAlso s.Button = MouseButtons.Left) Then
            ' Sticky mode only ever turns the button on; it can be turned off again only through
            ' the IsActive property.
            Me.std.IsActiveFlag = True
        ElseIf (Me.std.ToggleOnClickFlag = True AndAlso Me.std.StickyToggleFlag = False AndAlso s.Button = MouseButtons.Left) Then
            ' Non-sticky mode flips the state on each left release; for example, False then True
            ' then False over three clicks.
            Me.std.IsActiveFlag = Not (Me.std.IsActiveFlag)
        End If

        ' Redraw runs for every button that got past the early exits, so the composed image
        ' matches the current flags.
        Call Redraw()
    End Sub

    '#     proc    マウスがカーソルから離れた時
    Private Sub DisplayPicture_MouseLeave(ByVal e As Object, ByVal s As System.EventArgs) Handles DisplayPicture.MouseLeave
        ' Leaving clears Hovered even if no MouseMove set it, and MouseLeft is raised without a
        ' sound request.
        If Me.std.InteractiveFlag = False Then Exit Sub
        '前画面反転表示を解除する

        Me.std.Hovered = False
        ' Going back to the base or active layer depends on IsActiveFlag, through DrawBody's
        ' branch order.
        Call Redraw()

        ' Raised after the redraw, so handlers see the control already shown without the hover
        ' layer.
        RaiseEvent MouseLeft()
    End Sub
#End Region
End Class
