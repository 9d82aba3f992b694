''' <summary>
''' A slider control that paints its whole face into the bitmap held by Display: a background built
''' from a loaded image, a frame, a thumb, optional end-cap buttons and a hover outline. All values
''' and layout live in the single state structure. The Value, Minimum and Maximum setters clamp and
''' then repaint, while the style properties only store. LoadImage has to run first, because it
''' builds the background and computes LeftBound, RightBound and TrackLength, which every draw uses.
''' Mouse handlers sort the pointer into a HitZone, drag the thumb through UpdateFromPointer, and
''' step by SmallChange from the wheel or from AnimationTimer while an end cap is held. Redraw and
''' UpdateFromPointer raise ValueChanging only when the value differs from PreviousValue, and the
''' handler can rewrite or veto the change.
''' </summary>
Public Class GraphicalSlider
    ''' <summary>
    ''' The handler gets both arguments by reference: it can replace the new value, or set ValueFLG
    ''' to False so the control restores PreviousValue and skips drawing.
    ''' </summary>
    Public Delegate Sub ValueChangingHandler(ByRef Value As Integer, ByRef ValueFLG As Boolean)
    Public Delegate Sub DragEndedHandler()
    Public Event ValueChanging As ValueChangingHandler
    ''' <summary>
    ''' Raised from Display_MouseLeave on every leave, whether or not a drag was in progress.
    ''' </summary>
    Public Event DragEnded As DragEndedHandler
    ''' <summary>
    ''' Position
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum HitZone
        ''' <summary>
        ''' Numbering starts at 1, so a fresh LayoutState holds CurrentZone 0. That matches no
        ''' member and acts like None in every comparison until Display_MouseMove sets a zone.
        ''' </summary>
        None = 1
        DecreaseArea = 2 ' ←
        IncreaseArea = 3 ' →
        ''' <summary>
        ''' Display_MouseMove also assigns Thumb to the whole middle region between the end caps.
        ''' Display_MouseDown and AnimationTimer_Tick treat that zone as a track click that jumps
        ''' the value to the pointer.
        ''' </summary>
        Thumb = 4 ' スライダ
        Track = 5
    End Enum
    ''' <summary>
    ''' Background is the bitmap copied whole at the start of each repaint; TrackColor and
    ''' TrackWidth are read only when CreateBackground rebuilds it.
    ''' </summary>
    Private Structure TrackStyle
        ''' <summary>
        ''' max:flatBckg min:spritBckg
        ''' </summary>
        ''' <remarks></remarks>
        Dim Background As Bitmap
        Dim TrackColor As Color
        Dim TrackWidth As Integer
    End Structure
    Private Structure BorderStyle2
        ''' <summary>
        ''' 境界線の色
        ''' </summary>
        Dim BorderColor As Color
        ''' <summary>
        ''' 境界線幅
        ''' </summary>
        ''' <remarks></remarks>
        Dim BorderWidth As Integer
    End Structure
    ''' <summary>
    ''' The property setters and Redraw keep Value within Minimum..Maximum; PreviousValue is the
    ''' last value actually drawn and decides whether ValueChanging fires.
    ''' </summary>
    Private Structure RangeState
        ''' <summary>
        ''' 現在の地点
        ''' </summary>
        Dim Value As Integer
        ''' <summary>
        ''' 最小数値
        ''' </summary>
        ''' <remarks></remarks>
        Dim Minimum As Integer
        ''' <summary>
        ''' 最大数値
        ''' </summary>
        ''' <remarks></remarks>
        Dim Maximum As Integer
        ''' <summary>
        ''' 前回の数値
        ''' </summary>
        ''' <remarks></remarks>
        Dim PreviousValue As Integer
        ''' <summary>
        ''' 大きな変更
        ''' </summary>
        ''' <remarks></remarks>
        Dim LargeChange As Integer
        ''' <summary>
        ''' 微細な変更（ホイールやボタンによる増減など）
        ''' </summary>
        ''' <remarks></remarks>
        Dim SmallChange As Integer
    End Structure
    Private Structure EndCapStyle
        ''' <summary>
        ''' 端ボタン画像
        ''' </summary>
        ''' <remarks></remarks>
        Dim EndCapImage As Bitmap
        ''' <summary>
        ''' 端ボタン幅
        ''' </summary>
        ''' <remarks></remarks>
        Dim EndCapWidth As Integer
    End Structure
    ''' <summary>
    ''' ThumbPosition is the thumb's left edge in control pixels, running from LeftBound at Minimum
    ''' to RightBound at Maximum; DragOffset is the pointer's distance from that edge, captured at
    ''' MouseDown.
    ''' </summary>
    Private Structure LayoutState
        ''' <summary>
        ''' スライダー画像
        ''' </summary>
        ''' <remarks></remarks>
        Dim ThumbImage As Bitmap
        ''' <summary>
        ''' 背景開始座標x
        ''' </summary>
        ''' <remarks></remarks>
        Dim LeftBound As Integer
        ''' <summary>
        ''' 背景終端座標x
        ''' </summary>
        ''' <remarks></remarks>
        Dim RightBound As Integer
        ''' <summary>
        ''' スライダー幅
        ''' </summary>
        ''' <remarks></remarks>
        Dim ThumbWidth As Integer
        ''' <summary>
        ''' スライダーx座標
        ''' </summary>
        ''' <remarks></remarks>
        Dim ThumbPosition As Integer
        ''' <summary>
        ''' マウスポインタとスライダーx座標の差分
        ''' </summary>
        ''' <remarks></remarks>
        Dim DragOffset As Integer
        ''' <summary>
        ''' スライダー可動範囲
        ''' </summary>
        ''' <remarks></remarks>
        Dim TrackLength As Integer
        ''' <summary>
        ''' 現在ポインタ配置位置
        ''' </summary>
        ''' <remarks></remarks>
        Dim CurrentZone As HitZone
    End Structure
    Private Structure SliderState
        ''' <summary>
        ''' フラットな背景画像(できあがったもの)
        ''' </summary>
        ''' <remarks></remarks>
        Dim Track As TrackStyle
        ''' <summary>
        ''' 境界線パーツ
        ''' </summary>
        ''' <remarks></remarks>
        Dim Border As BorderStyle2
        ''' <summary>
        ''' 値と表示位置
        ''' </summary>
        ''' <remarks></remarks>
        Dim Range As RangeState
        ''' <summary>
        ''' 端ボタン画像、幅
        ''' </summary>
        ''' <remarks></remarks>
        Dim EndCaps As EndCapStyle
        ''' <summary>
        ''' スライダ→配置、範囲
        ''' </summary>
        ''' <remarks></remarks>
        Dim Layout As LayoutState
        ''' <summary>
        ''' Stays Nothing until LoadImage, and the Value, Minimum and Maximum setters skip
        ''' repainting while it is Nothing.
        ''' </summary>
        Dim SourceImage As Image
        ''' <summary>
        ''' Enable/Disable
        ''' </summary>
        ''' <remarks></remarks>
        Dim IsInteractive As Boolean
        ''' <summary>
        ''' addtionalEdge Enable/Disable
        ''' </summary>
        ''' <remarks></remarks>
        Dim ShowEndCaps As Boolean
        ''' <summary>
        ''' Set by MouseDown on the thumb and cleared by Display_Click or Display_MouseLeave, not by
        ''' Display_MouseUp.
        ''' </summary>
        Dim IsDragging As Boolean
        ''' <summary>
        ''' Only Display_MouseMove sets this, after its IsInteractive check; Display_MouseWheel
        ''' ignores the wheel while it is False.
        ''' </summary>
        Dim IsHovered As Boolean
    End Structure
    ''' <summary>
    ''' A single nested structure value: every method writes through state.X.Y in place, so the
    ''' field itself is updated rather than a copy of a member.
    ''' </summary>
    Dim state As SliderState

    Public ReadOnly Property SliderImage As Bitmap
        Get
            ' CType only casts, so callers get the same bitmap object that later repaints draw
            ' into.
            Return CType(Display.Image, Bitmap)
        End Get
    End Property
    Public Property Value As Integer
        Get
            Return state.Range.Value
        End Get
        Set(value As Integer)
            ' With Minimum 0 and Maximum 100, assigning 150 stores 100 and assigning -5 stores 0.
            state.Range.Value = value
            If state.Range.Maximum < state.Range.Value Then
                state.Range.Value = state.Range.Maximum
            ElseIf state.Range.Minimum > state.Range.Value Then
                state.Range.Value = state.Range.Minimum
            End If
            ' Before LoadImage there is no background or layout to draw with, so only the number
            ' is kept.
            If state.SourceImage IsNot Nothing Then
                Call Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property Maximum As Integer
        Get
            Return state.Range.Maximum
        End Get
        Set(value As Integer)
            state.Range.Maximum = value
            ' A maximum below Minimum becomes Minimum + 1; for example, Minimum 10 with Maximum
            ' set to 5 yields 11, and Value is then pulled down to fit.
            If state.Range.Minimum > state.Range.Maximum Then
                state.Range.Maximum = state.Range.Minimum + 1
            End If
            If state.Range.Maximum < state.Range.Value Then
                state.Range.Value = state.Range.Maximum
            End If
            If state.SourceImage IsNot Nothing Then
                Call Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property Minimum As Integer
        Get
            Return state.Range.Minimum
        End Get
        Set(value As Integer)
            state.Range.Minimum = value
            ' Mirrors the Maximum rule: Maximum 100 with Minimum set to 120 yields 99.
            If state.Range.Maximum < state.Range.Minimum Then
                state.Range.Minimum = state.Range.Maximum - 1
            End If
            If state.Range.Minimum > state.Range.Value Then
                state.Range.Value = state.Range.Minimum
            End If
            If state.SourceImage IsNot Nothing Then
                Call Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property LargeChange As Integer
        Get
            Return state.Range.LargeChange
        End Get
        Set(value As Integer)
            state.Range.LargeChange = value
        End Set
    End Property
    Public Property SmallChange As Integer
        Get
            Return state.Range.SmallChange
        End Get
        Set(value As Integer)
            ' The step used by the mouse wheel and by a held end cap on each timer tick.
            state.Range.SmallChange = value
        End Set
    End Property
    ''' <summary>
    ''' This and the style setters below only store the value. Layout and background are recomputed
    ''' only inside LoadImage, so changes show after the next load.
    ''' </summary>
    Public Property ThumbBorderWidth As Integer
        Get
            Return state.Border.BorderWidth
        End Get
        Set(value As Integer)
            state.Border.BorderWidth = value
        End Set
    End Property
    Public Property ThumbBorderColor As Color
        Get
            Return state.Border.BorderColor
        End Get
        Set(value As Color)
            state.Border.BorderColor = value
        End Set
    End Property
    Public Property TrackColor As Color
        Get
            Return state.Track.TrackColor
        End Get
        Set(value As Color)
            state.Track.TrackColor = value
        End Set
    End Property
    Public Property TrackWidth As Integer
        Get
            Return state.Track.TrackWidth
        End Get
        Set(value As Integer)
            state.Track.TrackWidth = value
        End Set
    End Property
    Public Property EndCapWidth As Integer
        Get
            Return state.EndCaps.EndCapWidth
        End Get
        Set(value As Integer)
            state.EndCaps.EndCapWidth = value
        End Set
    End Property
    Public Property ThumbWidth As Integer
        Get
            Return state.Layout.ThumbWidth
        End Get
        Set(value As Integer)
            state.Layout.ThumbWidth = value
        End Set
    End Property
    Public Property IsInteractive As Boolean
        Get
            Return state.IsInteractive
        End Get
        Set(value As Boolean)
            state.IsInteractive = value
        End Set
    End Property
    Public Property ShowEndCaps As Boolean
        Get
            Return state.ShowEndCaps
        End Get
        Set(value As Boolean)
            state.ShowEndCaps = value
        End Set
    End Property

    ''' <summary>
    ''' Values applied after the constructors have allocated the bitmaps; the 20-pixel end caps and
    ''' thumb match the layout example in CalculateLayout.
    ''' </summary>
    Private Sub InitializeDefaults()
        '値に関する初期設定
        state.Range.Maximum = 100
        state.Range.Minimum = 0
        state.Range.Value = 0
        state.Range.PreviousValue = 0
        state.Range.LargeChange = 10
        state.Range.SmallChange = 1
        'パーツ线に関する初期設定
        state.Border.BorderColor = Drawing.Color.Gold
        state.Border.BorderWidth = 1
        '背景作成に関する初期設定
        state.Track.TrackColor = Drawing.Color.Black
        state.Track.TrackWidth = 50
        '背景スプライトに関する初期設定
        state.EndCaps.EndCapWidth = 20
        state.Layout.ThumbWidth = 20
        'Enable/Disable
        state.IsInteractive = True
        state.ShowEndCaps = True
    End Sub



    Public Sub New()
        InitializeComponent()
        ' Both bitmaps take the control's size at construction and are not reallocated when Size
        ' changes later.
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Track.Background = New Bitmap(Me.Size.Width, Me.Size.Height)
        Call InitializeDefaults()
    End Sub
    ''' <summary>
    ''' スライダ作成に必要な設定（ｸﾗｯｼｭ等で利用可）
    ''' </summary>
    ''' <param name="Point"></param>
    ''' <param name="Size"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Point As Point, ByVal Size As Size)
        InitializeComponent()
        Me.Location = Point
        ' Size is applied before the bitmaps are created, so they match the requested size rather
        ' than the designer size.
        Me.Size = Size
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Track.Background = New Bitmap(Me.Size.Width, Me.Size.Height)
        Call InitializeDefaults()
    End Sub
    ''' <summary>
    ''' The order matters: Redraw copies Track.Background and positions the thumb from LeftBound and
    ''' TrackLength, so the background and layout must be built first.
    ''' </summary>
    Public Sub LoadImage(ByRef Image As Image)
        state.SourceImage = Image
        Call CreateBackground()
        Call CalculateLayout()
        Call Redraw()
        Display.Refresh()
    End Sub
    Public Sub LoadImage(ByRef Image As Image, ByVal Value As Integer)
        ' Stored unclamped; Redraw clamps it and raises ValueChanging if it differs from
        ' PreviousValue.
        state.Range.Value = Value
        state.SourceImage = Image
        Call CreateBackground()
        Call CalculateLayout()
        Call Redraw()
        Display.Refresh()
    End Sub
    Public Sub SetThumbImage(ByRef Image As Bitmap)
        ' Drawn by DrawThumb at the next repaint, cropped to ThumbWidth by the control height
        ' minus the border width; when Nothing, a plain gray block is drawn instead.
        state.Layout.ThumbImage = Image
    End Sub
    ''' <summary>
    ''' 背景を作成
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateBackground()
        ' Hands the loaded image, the control's location and size, and the track colour and width
        ' to Helpers.OverlayColorMatrix together with Track.Background, the bitmap each repaint
        ' starts from.
        Helpers.OverlayColorMatrix(state.SourceImage, state.Track.Background, Me.Location, Me.Size, state.Track.TrackColor, state.Track.TrackWidth)

    End Sub
    ''' <summary>
    ''' スライダー背景作成に必要な設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CalculateLayout()
        '背景横幅、及びpositionの算出
        'エンドエッジの有無によって計算方法が異なる
        If state.ShowEndCaps Then
            ' The left limit of the thumb sits after the end cap and border; with EndCapWidth 20
            ' and BorderWidth 1 that is 21, or 1 with end caps off.
            state.Layout.LeftBound = state.EndCaps.EndCapWidth + state.Border.BorderWidth
        Else
            state.Layout.LeftBound = state.Border.BorderWidth
        End If
        'ここからエンドエッジはない
        state.Layout.RightBound = Me.Size.Width - state.Layout.LeftBound - state.Layout.ThumbWidth - state.Border.BorderWidth '最大数字でのスライダーＸ座標に相当
        '全体⇒端と端の差分
        state.Layout.TrackLength = Me.Size.Width - state.Layout.LeftBound * 2 - state.Layout.ThumbWidth
        'スライダーX座標を最低地点に移動
        state.Layout.ThumbPosition = state.Layout.LeftBound
    End Sub

    ''' <summary>
    ''' マウスポインタ座標からスライダー位置を！！マウスによる解析！！
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Private Sub UpdateFromPointer(ByVal value As Integer)
        ' Stays True unless a ValueChanging handler clears it.
        Dim iCgFlg As Boolean = True
        'スライダーxから値を算出
        value -= state.Layout.LeftBound + state.Layout.DragOffset
        ' Each value gets TrackLength / (Maximum - Minimum + 1) pixels; with 138 and 0..100 that
        ' is about 1.366, so an edge offset of 74 gives Fix(54.2) = 54.
        state.Range.Value = CInt(Fix(value / (state.Layout.TrackLength / (state.Range.Maximum - state.Range.Minimum + 1))))
        state.Range.Value += state.Range.Minimum
        ' Back to control coordinates, giving the thumb's left edge, 95 in the example, which is
        ' drawn unchanged unless the value lands on an end.
        value += state.Layout.LeftBound
        '数値の範囲をはみ出している場合の補正
        If state.Range.Value < state.Range.Minimum Then state.Range.Value = state.Range.Minimum
        If state.Range.Value > state.Range.Maximum Then state.Range.Value = state.Range.Maximum

        '値が異なる場合に描画処理を行う
        If state.Range.PreviousValue <> state.Range.Value Then
            RaiseEvent ValueChanging(state.Range.Value, iCgFlg)
            '変更の確認
            If iCgFlg = False Then
                state.Range.Value = state.Range.PreviousValue
                Exit Sub
            End If
            '表示位置の補正
            If state.Range.Value <= state.Range.Minimum Then
                value = state.Layout.LeftBound
            ElseIf state.Range.Value >= state.Range.Maximum Then
                value = state.Layout.RightBound
            End If
            state.Layout.ThumbPosition = value
            ' Repaints in the same layer order as Redraw but without DrawHighlight, since no end
            ' cap is hovered while dragging.
            Dim g As Graphics = Graphics.FromImage(Display.Image)
            Dim rect As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
            g.DrawImage(state.Track.Background, 0, 0, rect, GraphicsUnit.Pixel)
            Call DrawFrame(g)
            Call DrawThumb(g, value)
            Call DrawEndCaps(g)
            g.Dispose()
            ' Recording the drawn value stops the event repeating on the next pointer move with
            ' the same value.
            state.Range.PreviousValue = state.Range.Value


        End If

    End Sub
    ''' <summary>
    ''' Clamps Value, gives ValueChanging its chance to rewrite or veto it, then places the thumb
    ''' from the value and repaints every layer into Display.Image; callers call Display.Refresh
    ''' afterwards to show it.
    ''' </summary>
    Private Sub Redraw()
        Dim value As Integer
        Dim iCgFlg As Boolean = True
        '値の補正
        If state.Range.Value < state.Range.Minimum Then state.Range.Value = state.Range.Minimum
        If state.Range.Value > state.Range.Maximum Then state.Range.Value = state.Range.Maximum


        Dim g As Graphics

        Dim rect As Rectangle

        ' With no change the flag stays True, so an unchanged value is simply repainted; this is
        ' how resizing or hover changes get redrawn.
        If state.Range.PreviousValue <> state.Range.Value Then

            RaiseEvent ValueChanging(state.Range.Value, iCgFlg)

        End If
        '変更の確認
        If iCgFlg = False Then
            ' Returns to the previous value without drawing anything.
            state.Range.Value = state.Range.PreviousValue
            Exit Sub
        End If


        '表示位置の補正→(総数字範囲/表示数)*(現在数字-[原点]表示開始数値) +スライダーX初期地点がスライダ現在座標
        value = CInt(Fix((state.Layout.TrackLength / (state.Range.Maximum - state.Range.Minimum + 1)) * (state.Range.Value - state.Range.Minimum) + state.Layout.LeftBound))
        ' The ends use the layout limits directly, so Maximum lands exactly on RightBound.
        If state.Range.Value = state.Range.Minimum Then
            value = state.Layout.LeftBound
        ElseIf state.Range.Value = state.Range.Maximum Then
            value = state.Layout.RightBound
        End If
        g = Graphics.FromImage(Display.Image)
        rect = New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        state.Layout.ThumbPosition = value
        ' Each later layer paints over the earlier ones: background, frame, thumb, end caps, then
        ' the hover outline.
        g.DrawImage(state.Track.Background, 0, 0, rect, GraphicsUnit.Pixel)
        Call DrawFrame(g)
        Call DrawThumb(g, value)
        Call DrawEndCaps(g)
        Call DrawHighlight(g)
        g.Dispose()
        state.Range.PreviousValue = state.Range.Value
    End Sub

    ''' <summary>
    ''' スライダー作成
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Private Sub DrawThumb(ByRef g As Graphics, ByVal value As Integer)
        ' Source rectangle for the thumb picture: ThumbWidth wide and the control height minus one
        ' border width tall.
        Dim rect As New Rectangle(0, 0, state.Layout.ThumbWidth, Me.Size.Height - state.Border.BorderWidth)
        'スライダーCap
        If state.Layout.ThumbImage Is Nothing Then
            ' Without a thumb image, a gray block the height of the control minus both borders is
            ' built, drawn, and disposed on every repaint.
            Dim atBit As New Bitmap(state.Layout.ThumbWidth, Me.Size.Height - state.Border.BorderWidth * 2)
            Dim atBrs As New SolidBrush(Drawing.Color.Gray)
            Dim atG As Graphics = Graphics.FromImage(atBit)
            Dim atRect As New Rectangle(0, 0, atBit.Width, atBit.Height)
            atG.FillRectangle(atBrs, atRect)
            atBrs.Dispose()
            atG.Dispose()
            ' The thumb's top sits one border width down, so the frame's top edge stays visible.
            g.DrawImage(atBit, value, state.Border.BorderWidth, rect, GraphicsUnit.Pixel)
            atBit.Dispose()
        Else
            g.DrawImage(state.Layout.ThumbImage, value, state.Border.BorderWidth, rect, GraphicsUnit.Pixel) 'スライダーcap描画
        End If


    End Sub
    ''' <summary>
    ''' スライダーボタン
    ''' </summary>
    ''' <param name="g"></param>
    ''' <remarks></remarks>
    Private Sub DrawEndCaps(ByRef g As Graphics)
        ' With end caps off, CalculateLayout has already given their space to the track.
        If state.ShowEndCaps = False Then Exit Sub
        If state.EndCaps.EndCapImage Is Nothing Then
            '-------------------------------------------------------------------
            'ボタンを自動描画する場合
            Dim atBm As New Bitmap(state.EndCaps.EndCapWidth, Me.Size.Height)
            Dim atB4 As New Bitmap(state.EndCaps.EndCapWidth, Me.Size.Height)
            Dim atBs As New SolidBrush(Drawing.Color.Black)
            Dim rect As New Rectangle(0, 0, atBm.Width, atBm.Height)
            Dim atG As Graphics = Graphics.FromImage(atBm)
            atG.FillRectangle(atBs, rect)
            Dim atP As Drawing.Point()

            ' The left arrow points left: with EndCapWidth 20 and height 30 the points are (4,15),
            ' (16,6) and (16,24).
            atP = New Drawing.Point() _
                    {
                        New Drawing.Point(state.EndCaps.EndCapWidth \ 5, Me.Size.Height \ 2),
                        New Drawing.Point((state.EndCaps.EndCapWidth \ 5) * 4, Me.Size.Height \ 5),
                        New Drawing.Point((state.EndCaps.EndCapWidth \ 5) * 4, (Me.Size.Height \ 5) * 4)
                    }
            atG.FillPolygon(Drawing.Brushes.White, atP, Drawing.Drawing2D.FillMode.Winding)
            atG.Dispose()
            ' Black becomes transparent, so only the white triangle covers the background.
            atBm.MakeTransparent(Drawing.Color.Black)
            g.DrawImage(atBm, 0, 0, rect, GraphicsUnit.Pixel)
            atBm.Dispose()
            ' The right arrow is the mirror, pointing right with its tip at 4/5 of the cap width.
            atP = New Drawing.Point() _
                    {
                        New Drawing.Point(state.EndCaps.EndCapWidth \ 5, Me.Size.Height \ 5),
                        New Drawing.Point(state.EndCaps.EndCapWidth \ 5, (Me.Size.Height \ 5) * 4),
                        New Drawing.Point((state.EndCaps.EndCapWidth \ 5) * 4, Me.Size.Height \ 2)
                    }

            atG = Graphics.FromImage(atB4)
            atG.FillRectangle(atBs, rect)
            atG.FillPolygon(Drawing.Brushes.White, atP, Drawing.Drawing2D.FillMode.Winding)
            atG.Dispose()
            atB4.MakeTransparent(Drawing.Color.Black)
            ' The right cap is drawn flush with the control's right edge.
            g.DrawImage(atB4, Me.Size.Width - state.EndCaps.EndCapWidth, 0, rect, GraphicsUnit.Pixel)
            atB4.Dispose()
            atBs.Dispose()
            '-------------------------------------------------------------------
        Else
            'ボタンを読込んで描画する場合
            Dim AtRct1, AtRct2 As Rectangle
            ' A loaded end-cap image holds both caps side by side: its left half is the left
            ' button and its right half the right button.
            AtRct1 = New Rectangle(0, 0, state.EndCaps.EndCapImage.Width \ 2, state.EndCaps.EndCapImage.Height)
            AtRct2 = New Rectangle(state.EndCaps.EndCapImage.Width \ 2, 0, state.EndCaps.EndCapImage.Width \ 2, state.EndCaps.EndCapImage.Height)
            '画像幅の半分がボタン幅以下の場合は、範囲指定したデータで貼り付け（通常の手順）
            If ((state.EndCaps.EndCapImage.Width \ 2) <= state.EndCaps.EndCapWidth) AndAlso (state.EndCaps.EndCapImage.Height <= Me.Size.Height) Then
                g.DrawImage(state.EndCaps.EndCapImage, (state.EndCaps.EndCapWidth - (state.EndCaps.EndCapImage.Width \ 2)) \ 2, (Me.Size.Height - state.EndCaps.EndCapImage.Height) \ 2, AtRct1, GraphicsUnit.Pixel)
                g.DrawImage(state.EndCaps.EndCapImage, state.Layout.RightBound + ((state.EndCaps.EndCapWidth - (state.EndCaps.EndCapWidth \ 2)) \ 2), (Me.Size.Height - state.EndCaps.EndCapImage.Height) \ 2, AtRct2, GraphicsUnit.Pixel)

            Else
                '画像幅がボタン幅よりも長い場合（画面の間から少しボタンがはみ出る）
                g.DrawImage(state.EndCaps.EndCapImage, 0, 0, AtRct1, GraphicsUnit.Pixel)
                g.DrawImage(state.EndCaps.EndCapImage, state.Layout.RightBound, 0, AtRct2, GraphicsUnit.Pixel)

            End If
        End If
    End Sub
    ''' <summary>
    ''' スライダーポイントから数値を取得
    ''' </summary>
    ''' <param name="ptr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PositionToValue(ByVal ptr As Integer) As Integer

        ' Same pixel-per-value step as Redraw but with no drag offset and no clamping, so a
        ' pointer outside the track can return values beyond the range; callers assign the result
        ' through Value, which clamps it.
        Return CInt(Fix((ptr - state.Layout.LeftBound) / (state.Layout.TrackLength / (state.Range.Maximum - state.Range.Minimum + 1))) + state.Range.Minimum)

    End Function
    ''' <summary>
    ''' フレーム画像
    ''' </summary>
    ''' <param name="g"></param>
    ''' <remarks></remarks>
    Private Sub DrawFrame(ByRef g As Graphics)
        ' A zero width draws no frame, and DrawThumb then starts the thumb at the top.
        If state.Border.BorderWidth > 0 Then
            Dim pen As New Pen(state.Border.BorderColor, state.Border.BorderWidth)
            ' The outline surrounds the track between the end caps: with LeftBound 21 and Width
            ' 200 it starts at x 20 and is 158 wide.
            g.DrawRectangle(pen, state.Layout.LeftBound - state.Border.BorderWidth, 0, Me.Size.Width - (state.Layout.LeftBound * 2), Me.Size.Height - state.Border.BorderWidth)
            pen.Dispose()
        End If
    End Sub

    Private Sub Display_Click(sender As Object, e As EventArgs) Handles Display.Click
        If state.IsInteractive = False Then Exit Sub
        ' Click follows the button release, so this ends a drag that Display_MouseUp left running.
        If state.IsDragging Then
            state.IsDragging = False
            Exit Sub
        End If
    End Sub

    Private Sub Display_MouseDown(sender As Object, e As MouseEventArgs) Handles Display.MouseDown
        If state.IsInteractive = False Then Exit Sub
        ' Both thumb edges count as hits; with ThumbPosition 94 and ThumbWidth 20, x 94 through
        ' 114 starts a drag.
        If (state.Layout.ThumbPosition <= e.X) AndAlso ((state.Layout.ThumbPosition + state.Layout.ThumbWidth) >= e.X) Then
            state.IsDragging = True
            ' Reduces to e.X - ThumbPosition; pressing at x 100 on a thumb at 94 stores 6, so the
            ' thumb does not jump under the pointer.
            state.Layout.DragOffset = e.X - state.Layout.LeftBound - (state.Layout.ThumbPosition - state.Layout.LeftBound)
        Else
            ' Not binds to the zone comparison only, and the zone comes from the last
            ' Display_MouseMove; holding a cap starts the repeat timer.
            If state.ShowEndCaps And Not state.Layout.CurrentZone = HitZone.Thumb Then
                If state.Layout.CurrentZone = HitZone.DecreaseArea OrElse state.Layout.CurrentZone = HitZone.IncreaseArea Then
                    AnimationTimer.Enabled = True
                End If

            End If
            ' A press on the track away from the thumb jumps straight to the value under the
            ' pointer.
            If state.Layout.CurrentZone = HitZone.Thumb Then
                Value = PositionToValue(e.X)
            End If
        End If


    End Sub
    Private Sub Display_MouseLeave(sender As Object, e As EventArgs) Handles Display.MouseLeave
        Dim refreshFLG As Boolean = False

        ' Only a hovered end cap has an outline to erase; Redraw with the zone at None paints
        ' none.
        If (state.Layout.CurrentZone = HitZone.IncreaseArea OrElse (state.Layout.CurrentZone = HitZone.DecreaseArea)) Then
            refreshFLG = True
        End If
        state.Layout.CurrentZone = HitZone.None
        If refreshFLG Then
            Call Redraw()
            Display.Refresh()
        End If
        ' Leaving ends any drag or held-button repeat, whether or not the button is still down.
        state.IsDragging = False
        AnimationTimer.Enabled = False
        state.Layout.DragOffset = 0
        state.IsHovered = False
        RaiseEvent DragEnded()
    End Sub

    Private Sub Display_MouseMove(sender As Object, e As MouseEventArgs) Handles Display.MouseMove
        ' Taking focus on every move lets the wheel reach Display, and this runs even when the
        ' control is not interactive.
        Display.Focus()
        If state.IsInteractive = False Then Exit Sub
        state.IsHovered = True
        ' While dragging, every move goes through UpdateFromPointer, which repaints only when the
        ' value changes.
        If state.IsDragging Then
            UpdateFromPointer(e.X)
            Display.Refresh()
        Else
            If state.ShowEndCaps Then
                ' Left of LeftBound is the decrease cap.
                If e.X < state.Layout.LeftBound Then

                    ' Staying over the same cap returns early, so the outline is not redrawn on
                    ' every pixel of movement.
                    If state.Layout.CurrentZone = HitZone.DecreaseArea Then
                        Exit Sub
                    Else
                        state.Layout.CurrentZone = HitZone.DecreaseArea
                        ' The outline is drawn straight onto the current face without a full
                        ' repaint.
                        Dim AtG As Graphics = Graphics.FromImage(Display.Image)
                        DrawHighlight(AtG)
                        AtG.Dispose()
                        Display.Refresh()
                    End If
                ElseIf (e.X > state.Layout.RightBound + state.Layout.ThumbWidth) Then
                    If state.Layout.CurrentZone = HitZone.IncreaseArea Then
                        Exit Sub
                    Else
                        state.Layout.CurrentZone = HitZone.IncreaseArea
                        Dim AtG As Graphics = Graphics.FromImage(Display.Image)
                        DrawHighlight(AtG)
                        AtG.Dispose()
                        Display.Refresh()
                    End If
                Else

                    ' A full repaint on every move over the track clears any outline left from a
                    ' cap.
                    state.Layout.CurrentZone = HitZone.Thumb
                    Call Redraw()
                    Display.Refresh()
                End If
                Display.Refresh()
            Else
                ' Without end caps, the whole face counts as track, so presses jump the value.
                state.Layout.CurrentZone = HitZone.Thumb
            End If
        End If
    End Sub

    Private Sub Display_MouseUp(sender As Object, e As MouseEventArgs) Handles Display.MouseUp
        If state.IsInteractive = False Then Exit Sub
        ' Stops the held-button repeat but leaves IsDragging for Display_Click to clear.
        AnimationTimer.Enabled = False
        state.Layout.DragOffset = 0
    End Sub
    Private Sub AnimationTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AnimationTimer.Tick
        ' Zone Thumb is reached when the pointer slides from a held cap onto the track; ticks then
        ' follow the cursor, converted from screen to control coordinates.
        If state.Layout.CurrentZone = HitZone.Thumb Then
            Dim pos As Point = Display.PointToClient(Cursor.Position)
            Value = PositionToValue(pos.X)
        ElseIf state.Layout.CurrentZone = HitZone.DecreaseArea Then
            ' Redraw clamps, so holding the cap at Minimum just repaints the same value.
            state.Range.Value -= state.Range.SmallChange
            Call Redraw()
        ElseIf state.Layout.CurrentZone = HitZone.IncreaseArea Then
            state.Range.Value += state.Range.SmallChange
            Call Redraw()
        End If
        Display.Refresh()
    End Sub
    ''' <summary>
    ''' マウスホイール移動の場合
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Display_MouseWheel(sender As Object, e As MouseEventArgs) Handles Display.MouseWheel
        ' The wheel is ignored mid-drag so it can't move the value away from under the pointer.
        If state.IsDragging Then Exit Sub
        If state.IsHovered = False Then
            Exit Sub
        Else

            ' Rolling toward the user gives a negative Delta and lowers the value by SmallChange;
            ' any other roll raises it, and Redraw clamps the result.
            If e.Delta < 0 Then
                state.Range.Value -= state.Range.SmallChange
                Call Redraw()
            Else
                state.Range.Value += state.Range.SmallChange
                Call Redraw()
            End If
            Display.Refresh()

        End If
    End Sub
    ''' <summary>
    ''' RWBボタンの描画
    ''' </summary>
    ''' <param name="G"></param>
    ''' <remarks></remarks>
    Private Sub DrawHighlight(ByRef G As Graphics)
        Dim rect As Rectangle
        Dim pen As Pen
        ' Only a hovered end cap gets the outline; every other zone draws nothing.
        If state.Layout.CurrentZone = HitZone.DecreaseArea Then
            ' Sizes are one less than the cap because DrawRectangle covers width + 1 pixels,
            ' keeping the outline inside the bitmap.
            rect = New Rectangle(0, 0, state.EndCaps.EndCapWidth - 1, Me.Size.Height - 1)
            pen = New Pen(Drawing.Color.Aqua, 1)
            G.DrawRectangle(pen, rect)
            pen.Dispose()
        ElseIf state.Layout.CurrentZone = HitZone.IncreaseArea Then
            ' With Width 200 and EndCapWidth 20 the outline spans x 179 to 199, the right cap plus
            ' one column.
            rect = New Rectangle(Me.Size.Width - state.EndCaps.EndCapWidth - 1, 0, state.EndCaps.EndCapWidth, Me.Size.Height - 1)
            pen = New Pen(Drawing.Color.Aqua, 1)
            G.DrawRectangle(pen, rect)
            pen.Dispose()
        End If

    End Sub
End Class
