''' <summary>
''' Draws an image button in one of three ButtonMode styles by putting a freshly composed bitmap
''' into Display. Each mode starts from the slice of a shared source picture that lies under the
''' control's Location, so the button blends with that picture. It then layers its own art on top:
''' blended frames stepped by AnimationTimer (Animated), a sprite cell swapped when the pointer is
''' over opaque pixels (PixelMask), or an icon half with caption text and a hover border (Toggle). A
''' caller builds the control and then runs the matching setup method, BuildAnimationFrames,
''' SetImages or SetCaption, before the pointer reaches it, because the Display handlers read the
''' buffers that method fills. All state sits in ste, and the handlers turn pointer activity into
''' the public events.
''' </summary>
Public Class GraphicalButton
    Inherits System.Windows.Forms.UserControl

#Region "type"
    Private Structure Backdrop
        Public Image As Bitmap
        Public Color As Color
        ''' <summary>
        ''' Set from the Height argument of BuildAnimationFrames as a percentage: 100 shows a frame
        ''' fully and 0 shows only the backdrop slice.
        ''' </summary>
        Public Opacity As Integer
    End Structure
    ''' <summary>
    ''' Frames holds FrameCount composed bitmaps, and frame 0 is the rest image. CurrentFrame is the
    ''' next frame the timer will show, and Forward is the direction of the bounce.
    ''' </summary>
    Private Structure AnimationState
        Public Frames As Bitmap()
        Public FrameCount As Integer
        Public CurrentFrame As Integer
        Public Forward As Boolean
        ''' <summary>
        ''' 0 bounces between frame 1 and frame FrameCount-1. Any other value loops upward from
        ''' frame 1.
        ''' </summary>
        Public PlaybackMode As Integer
        ''' <summary>
        ''' Copy of AnimationTimer.Interval as last set through FrameInterval.
        ''' </summary>
        Public Interval As Integer
    End Structure
    Private Structure CaptionSettings
        Public FontSize As Integer
        Public TextColor As Color
        Public Format As StringFormat
        Public Text As String
        Public Bold As Boolean
        Public ShowPressedImage As Boolean
        Public StayDown As Boolean
        ''' <summary>
        ''' Icon image made of two stacked halves, the top one normal and the bottom one pressed.
        ''' isMouseIn draws only one half.
        ''' </summary>
        Public SpriteSheet As Bitmap
        Public BorderColor As Color
        Public BorderWidth As Integer
        Public AutoSize As Boolean
        ''' <summary>
        ''' Width in pixels of the left column that holds the icon. The text starts here, and
        ''' auto-size adds it to the measured text width.
        ''' </summary>
        Public TextOffset As Integer
    End Structure
    Private Structure RenderBuffers
        Public NormalImage As Bitmap
        Public PressedImage As Bitmap
        ''' <summary>
        ''' In PixelMask this means the pointer is over an opaque mask pixel, which selects
        ''' PressedImage. In Toggle it only marks that this hover has already requested its sound.
        ''' Both modes clear it on leave.
        ''' </summary>
        Public Pressed As Boolean
        Public OffsetX As Integer
        Public OffsetY As Integer
        Public SpacingX As Integer
        Public SpacingY As Integer
        ''' <summary>
        ''' Message given to SetImages. It is sent with MessageRaised on enter and with Notified on
        ''' a PixelMask click.
        ''' </summary>
        Public SoundName As String
    End Structure
    Private Structure ControlState
        Public Backdrop As Backdrop
        Public Animation As AnimationState
        Public CaptionState As CaptionSettings
        Public Buffers As RenderBuffers
        Public Interactive As Boolean
        ''' <summary>
        ''' Larger picture that every redraw crops at the control's own Location and Size, so it
        ''' must cover that rectangle in the same coordinates.
        ''' </summary>
        Public SourceImage As Image
        Public Mode As ButtonMode
        Public Slot As Integer
    End Structure
#End Region

#Region "enum"
    Public Enum ButtonMode
        Animated = 1
        Toggle = 2
        PixelMask = 3
    End Enum
#End Region

#Region "delegate"
    Public Delegate Sub ActionHandler()
    Public Delegate Sub CompletedHandler()
    Public Delegate Sub ReleasedHandler()
    Public Delegate Sub StandardEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Delegate Sub SoundRequestHandler(ByVal SoundName As String)
    Public Delegate Sub MessageHandler(ByVal msg As String)
    Public Delegate Sub NotificationHandler(ByVal msg As String)
#End Region

#Region "Private"
    ''' <summary>
    ''' Structures are value types, so members are written in place through this field (ste.A.B =
    ''' x). Copying a member into a local and changing the local would leave the control unchanged.
    ''' </summary>
    Private ste As ControlState
#End Region

#Region "Public"

    ''' <summary>
    ''' Pressed comes from Animated and Toggle clicks, Released from pointer leave, Changed only
    ''' from Toggle clicks, and SoundRequested always carries the fixed text "mousemove".
    ''' </summary>
    Public Event Pressed As ActionHandler
    Public Event Finished As CompletedHandler
    Public Event Released As ReleasedHandler
    Public Event MessageRaised As MessageHandler
    Public Event Changed As StandardEventHandler
    Public Event SoundRequested As SoundRequestHandler
    Public Event Notified As NotificationHandler

#End Region

#Region "Property"
    Public ReadOnly Property CurrentImage As Bitmap
        Get
            ' Returns whatever Display shows now: a frame, or the last composed bitmap.
            Return CType(Display.Image, Bitmap)
        End Get
    End Property
    ''' <summary>
    ''' Setters that change the caption's look redraw through isMouseIn(False) once SourceImage
    ''' exists, so the hover border is dropped until the next MouseEnter.
    ''' </summary>
    Public Property FontSize() As Integer
        Get
            Return ste.CaptionState.FontSize
        End Get
        Set(ByVal value As Integer)
            ste.CaptionState.FontSize = value
            If Not ste.SourceImage Is Nothing Then
                isMouseIn(False)
            End If
        End Set
    End Property
    Public Property Caption() As String
        Get
            Return ste.CaptionState.Text
        End Get
        Set(ByVal value As String)
            ste.CaptionState.Text = value
            If Not ste.SourceImage Is Nothing Then
                ' Width becomes TextOffset plus the measured text width plus 1, rounded by CInt;
                ' with offset 14 and 60.4 measured, CInt(75.4) gives 75. Height is kept, and the
                ' 1000 pixel layout width caps the measure.
                If ste.CaptionState.AutoSize Then
                    Dim s As Integer
                    Dim pen1 As System.Drawing.Font
                    Dim Gr As Graphics
                    Gr = Display.CreateGraphics
                    pen1 = New System.Drawing.Font(Me.Font.Name, CSng(ste.CaptionState.FontSize))
                    Dim requestSize As SizeF
                    requestSize = Gr.MeasureString(ste.CaptionState.Text, pen1, 1000, ste.CaptionState.Format)
                    s = CInt(ste.CaptionState.TextOffset + requestSize.Width + 1.0F)
                    Me.Size = New System.Drawing.Size(s, Me.Size.Height)
                    Gr.Dispose()
                    pen1.Dispose()
                End If
                isMouseIn(False)
            End If
        End Set
    End Property
    ''' <summary>
    ''' True selects the bottom half of the sprite sheet. Toggle clicks flip this value through the
    ''' setter, which also redraws.
    ''' </summary>
    Public Property ShowPressedImage() As Boolean
        Get
            Return ste.CaptionState.ShowPressedImage
        End Get
        Set(ByVal value As Boolean)
            ste.CaptionState.ShowPressedImage = value
            If Not ste.SourceImage Is Nothing Then
                isMouseIn(False)
            End If
        End Set
    End Property
    Public Property BoldText() As Boolean
        Get
            Return ste.CaptionState.Bold
        End Get
        Set(ByVal value As Boolean)
            ste.CaptionState.Bold = value
            If Not ste.SourceImage Is Nothing Then
                isMouseIn(False)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read only by Toggle clicks and never triggers a redraw.
    ''' </summary>
    Public Property StayDown() As Boolean
        Get
            Return ste.CaptionState.StayDown
        End Get
        Set(ByVal value As Boolean)
            ste.CaptionState.StayDown = value
        End Set
    End Property
    ''' <summary>
    ''' No redraw here; BorderWidth and BorderColor show from the next Toggle MouseEnter.
    ''' </summary>
    Public Property BorderWidth() As Integer
        Get
            Return ste.CaptionState.BorderWidth
        End Get
        Set(ByVal value As Integer)
            ste.CaptionState.BorderWidth = value
        End Set
    End Property
    Public Property TextOffset() As Integer
        Get
            Return ste.CaptionState.TextOffset
        End Get
        Set(ByVal value As Integer)
            ste.CaptionState.TextOffset = value
            If Not ste.SourceImage Is Nothing Then
                isMouseIn(False)
            End If
        End Set
    End Property
    Public Property TextColor() As Color
        Get
            Return ste.CaptionState.TextColor
        End Get
        Set(ByVal value As Color)
            ste.CaptionState.TextColor = value
            If Not ste.SourceImage Is Nothing Then
                isMouseIn(False)
            End If
        End Set
    End Property
    Public Property BorderColor() As Color
        Get
            Return ste.CaptionState.BorderColor
        End Get
        Set(ByVal value As Color)
            ste.CaptionState.BorderColor = value
        End Set
    End Property
    ''' <summary>
    ''' Read on every tick, so a change applies from the next frame.
    ''' </summary>
    Public Property PlaybackMode() As Integer
        Get
            Return ste.Animation.PlaybackMode
        End Get
        Set(ByVal value As Integer)
            ste.Animation.PlaybackMode = value
        End Set
    End Property
    Public Property FrameInterval() As Integer
        Get
            Return ste.Animation.Interval
        End Get
        Set(ByVal value As Integer)
            ste.Animation.Interval = value
            ' Pushed to the timer too, so the new speed takes effect without restarting the
            ' animation.
            AnimationTimer.Interval = value
        End Set
    End Property
    ''' <summary>
    ''' When False, clicks, enter and move do nothing, and leave does nothing in PixelMask and
    ''' Toggle. An Animated leave still stops and rewinds.
    ''' </summary>
    Public Property InteractionEnabled() As Boolean
        Get
            Return ste.Interactive
        End Get
        Set(ByVal value As Boolean)
            ste.Interactive = value
        End Set
    End Property
#End Region

#Region "Common"
    ''' <summary>
    ''' Both constructors call this after InitializeComponent. It leaves Mode, Location and the
    ''' images untouched, so a mode set before it stays.
    ''' </summary>
    Private Sub initProperty()
        'Grapical Item
        ste.Backdrop.Color = Color.Black
        ste.Backdrop.Opacity = 50

        'font
        ste.CaptionState.FontSize = 11
        ste.CaptionState.TextColor = Color.White
        ste.CaptionState.Format = New StringFormat
        ste.CaptionState.Format.Alignment = StringAlignment.Near
        ' The same StringFormat is used for measuring and drawing, so text sits at the left of its
        ' box and is centered vertically.
        ste.CaptionState.Format.LineAlignment = StringAlignment.Center
        ste.CaptionState.Bold = False
        ste.CaptionState.StayDown = False
        ste.CaptionState.BorderColor = Color.Gold
        ste.CaptionState.BorderWidth = 1
        ste.CaptionState.AutoSize = True
        ste.CaptionState.ShowPressedImage = False
        ste.CaptionState.TextOffset = 14

        'Animation Item
        ste.Animation.CurrentFrame = 1
        ste.Animation.Forward = True
        ste.Animation.PlaybackMode = 0
        ste.Animation.Interval = 200

        'FrontImage
        ste.Buffers.Pressed = False

        'Enable
        ste.Interactive = True
        ste.Slot = 0
    End Sub
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Mode stays 0, which matches no ButtonMode, so the handlers only raise MessageRaised and
    ''' Released until a mode is given.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Call initProperty()
        ' Click is wired here instead of with Handles, so each constructor adds it exactly once.
        AddHandler Display.Click, AddressOf Display_Click
    End Sub
    ''' <summary>
    ''' Loc sets the control's Location, which also picks the slice of the source picture. ic goes
    ''' into Display.Tag, which this class never reads.
    ''' </summary>
    Public Sub New(ByVal Loc As Point, ByVal cSize As System.Drawing.Size, ByVal st As ButtonMode, Optional ByVal ic As Integer = 0)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Location = Loc
        Me.Size = cSize
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ste.Backdrop.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ste.Mode = st
        Display.Tag = ic

        Call initProperty()
        AddHandler Display.Click, AddressOf Display_Click
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Cuts one Width-by-Height cell at column posX and row posY from both sprite sheets. For
    ''' example, 40x30 with posX 2 and posY 1 reads the rectangle at (80,30). Both sheets must share
    ''' that grid.
    ''' </summary>
    Public Sub SetImages(ByRef bgImage As Image, ByRef bgAniBmp As Bitmap, ByRef bgAni2Bmp As Bitmap, ByVal Width As Integer, ByVal Height As Integer, ByVal posY As Integer, ByVal posX As Integer, ByVal message As String)
        ste.SourceImage = bgImage
        ste.Buffers.SoundName = message
        ste.Buffers.NormalImage = New Bitmap(Width, Height)

        Dim fgGraphic As Graphics = Graphics.FromImage(ste.Buffers.NormalImage)
        Dim spriteBG As New Bitmap(bgAniBmp)
        Dim spriteBGImage As New Bitmap(bgImage)
        fgGraphic.DrawImage(spriteBG, 0, 0, New Rectangle(posX * Width, posY * Height, Width, Height), GraphicsUnit.Pixel)
        fgGraphic.Dispose()
        spriteBG.Dispose()
        spriteBGImage.Dispose()

        ste.Buffers.PressedImage = New Bitmap(Width, Height)
        Dim fgGraphic2 As Graphics = Graphics.FromImage(ste.Buffers.PressedImage)
        Dim spriteBG2 As New Bitmap(bgAni2Bmp)
        fgGraphic2.DrawImage(spriteBG2, 0, 0, New Rectangle(posX * Width, posY * Height, Width, Height), GraphicsUnit.Pixel)
        fgGraphic2.Dispose()
        spriteBG2.Dispose()

        ' Composes the normal cell over the backdrop slice and shows it.
        graphicalBGCount()
    End Sub
    Public Sub SetCaption(ByRef bgImage As Image, ByRef bgTextBMP As Bitmap, ByVal message As String, Optional ByVal showPressed As Boolean = False, Optional ByVal Transform As Boolean = True)
        ste.SourceImage = bgImage
        ste.CaptionState.ShowPressedImage = showPressed
        ste.CaptionState.AutoSize = Transform
        ste.CaptionState.Text = message

        ' Kept by reference. isMouseIn draws the caption only once it is set, so SetCaption must run
        ' before any caption redraw shows.
        ste.CaptionState.SpriteSheet = bgTextBMP

        ' Resizes before the redraw below, so isMouseIn builds its bitmap at the new width.
        If ste.CaptionState.AutoSize Then
            Dim s As Integer
            Dim pen1 As System.Drawing.Font
            Dim Gr As Graphics
            Gr = Display.CreateGraphics
            pen1 = New System.Drawing.Font(Me.Font.Name, CSng(ste.CaptionState.FontSize))

            Dim requestSize As SizeF
            requestSize = Gr.MeasureString(ste.CaptionState.Text, pen1, 1000, ste.CaptionState.Format)
            s = CInt(ste.CaptionState.TextOffset + requestSize.Width + 1.0F)
            Me.Size = New System.Drawing.Size(s, Me.Size.Height)
            Gr.Dispose()
            pen1.Dispose()
        End If
        ' Draws without a border; the border comes from MouseEnter.
        isMouseIn(False)
    End Sub
    ''' <summary>
    ''' Width is the frame count and Height the opacity percentage, not pixel sizes. bgAniBmp holds
    ''' frames stacked vertically, each the size of the control, so frame N starts at row N times
    ''' the control height.
    ''' </summary>
    Public Sub BuildAnimationFrames(ByRef bgImage As Image, ByRef bgAniBmp As Bitmap, ByVal Width As Integer, ByVal Height As Integer, Optional ByVal bgTransparent As Boolean = False)
        ste.SourceImage = bgImage
        ste.Backdrop.Opacity = Height

        ste.Animation.FrameCount = Width

        Dim aniMatrix As New System.Drawing.Imaging.ColorMatrix
        With aniMatrix
            .Matrix00 = 1
            .Matrix11 = 1
            .Matrix22 = 1
            ' Scales each frame pixel's alpha. With Height 70, alpha is multiplied by 0.7, so the
            ' frame covers 70% over the backdrop.
            .Matrix33 = CSng(Height / 100)
            .Matrix44 = 1
        End With

        Dim attr As New System.Drawing.Imaging.ImageAttributes()
        attr.SetColorMatrix(aniMatrix)

        Dim spliceTmp As New Bitmap(Me.Size.Width, Me.Size.Height)
        spliceTmp.SetResolution(bgAniBmp.HorizontalResolution, bgAniBmp.VerticalResolution)

        Dim bgImageTmp As New Bitmap(ste.SourceImage)
        Dim gTmp As Graphics = Graphics.FromImage(spliceTmp)
        Dim rtmp As New Rectangle(Me.Location, Me.Size)
        ' spliceTmp is the backdrop slice: the source picture cut at the control's Location,
        ' shared by every frame.
        gTmp.DrawImage(bgImageTmp, 0, 0, rtmp, GraphicsUnit.Pixel)
        gTmp.Dispose()
        bgImageTmp.Dispose()

        ReDim ste.Animation.Frames(ste.Animation.FrameCount - 1)

        Dim cmpRect As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        ' Backdrop weight for the per-pixel path, so the frame weight 1-Ratio equals the matrix
        ' scale above.
        Dim Ratio As Single = (100 - Height) / 100
        Dim N, X, Y As Integer
        Dim c3 As Color

        For N = 0 To ste.Animation.FrameCount - 1
            ste.Animation.Frames(N) = New Bitmap(Me.Size.Width, Me.Size.Height)
            ste.Animation.Frames(N).SetResolution(spliceTmp.HorizontalResolution, spliceTmp.VerticalResolution)

            ' On a 64-bit OS without bgTransparent, GDI+ alpha-blends the scaled frame. Otherwise
            ' the per-pixel loop ignores the frame's own alpha and makes every result pixel
            ' opaque.
            If Not bgTransparent AndAlso Environment.Is64BitOperatingSystem Then
                Dim g As Graphics = Graphics.FromImage(ste.Animation.Frames(N))
                g.DrawImage(spliceTmp, 0, 0, cmpRect, GraphicsUnit.Pixel)
                g.DrawImage(bgAniBmp, cmpRect, 0, N * Me.Size.Height, Me.Size.Width, Me.Size.Height, GraphicsUnit.Pixel, attr)
                g.Dispose()
            End If
            If bgTransparent OrElse Not Environment.Is64BitOperatingSystem Then
                For X = 0 To ste.Animation.Frames(N).Width - 1
                    For Y = 0 To ste.Animation.Frames(N).Height - 1
                        ' Each channel is backdrop*Ratio + frame*(1-Ratio), truncated by Fix. With
                        ' Height 70, Ratio is 0.3, so R 200 over R 100 gives 60+70=130.
                        c3 = Color.FromArgb(255, CInt(Fix(spliceTmp.GetPixel(X, Y).R * Ratio + bgAniBmp.GetPixel(X, Me.Size.Height * N + Y).R * (1 - Ratio))), CInt(Fix(spliceTmp.GetPixel(X, Y).G * Ratio + bgAniBmp.GetPixel(X, Me.Size.Height * N + Y).G * (1 - Ratio))), CInt(Fix(spliceTmp.GetPixel(X, Y).B * Ratio + bgAniBmp.GetPixel(X, Me.Size.Height * N + Y).B * (1 - Ratio))))
                        ste.Animation.Frames(N).SetPixel(X, Y, c3)
                    Next
                Next
            End If
        Next

        ' Shows the rest frame until hover starts the timer.
        Display.Image = ste.Animation.Frames(0)
        Display.Refresh()
        spliceTmp.Dispose()
    End Sub

    ''' <summary>
    ''' Redraws the captioned look: backdrop slice, icon, text and an optional border. It needs
    ''' SourceImage, and does nothing until SetCaption has given it a SpriteSheet.
    ''' </summary>
    Private Sub isMouseIn(ByVal drawBorder As Boolean)
        If ste.CaptionState.SpriteSheet Is Nothing Then Exit Sub
        Dim spliceString2 As Bitmap
        Dim bgImage As New Bitmap(ste.SourceImage)
        spliceString2 = New Bitmap(Me.Size.Width, Me.Size.Height)

        Dim gCount As Graphics = Graphics.FromImage(spliceString2)
        ' Uses Location, not (0,0), so the slice matches what lies under the control in the source
        ' picture.
        Dim rText As New Rectangle(Me.Location.X, Me.Location.Y, Me.Size.Width, Me.Size.Height)
        gCount.DrawImage(bgImage, 0, 0, rText, GraphicsUnit.Pixel)

        Dim penFont As System.Drawing.Font
        If Not ste.CaptionState.Bold Then
            penFont = New System.Drawing.Font(Me.Font.Name, CSng(ste.CaptionState.FontSize))
        Else
            penFont = New System.Drawing.Font(Me.Font.Name, CSng(ste.CaptionState.FontSize), Drawing.FontStyle.Bold)
        End If
        ' Centers the icon in the TextOffset column. An offset of 14 with a 10 pixel sheet gives
        ' fx 2, and a wider sheet clamps to 0.
        Dim fx As Integer = ((ste.CaptionState.TextOffset - ste.CaptionState.SpriteSheet.Width) \ 2)
        ' The \ operator binds tighter than -, so one half-sheet is centered. Height 30 with a 20
        ' pixel sheet gives (30-10)\2 = 10.
        Dim fy As Integer = ((Me.Size.Height - ste.CaptionState.SpriteSheet.Height \ 2) \ 2)

        If fx < 0 Then
            fx = 0
        End If
        If fy < 0 Then
            fy = 0
        End If

        Dim pen As New System.Drawing.SolidBrush(ste.CaptionState.TextColor)
        ' Text area runs from TextOffset to the right edge at full height.
        Dim Boundary As New RectangleF(ste.CaptionState.TextOffset, 0, Me.Size.Width - ste.CaptionState.TextOffset, Me.Size.Height)

        If Not ste.CaptionState.ShowPressedImage Then
            gCount.DrawImage(ste.CaptionState.SpriteSheet, fx, fy, New Rectangle(0, 0, ste.CaptionState.SpriteSheet.Width, ste.CaptionState.SpriteSheet.Height \ 2), GraphicsUnit.Pixel)
        Else
            gCount.DrawImage(ste.CaptionState.SpriteSheet, fx, fy, New Rectangle(0, ste.CaptionState.SpriteSheet.Height \ 2, ste.CaptionState.SpriteSheet.Width, ste.CaptionState.SpriteSheet.Height \ 2), GraphicsUnit.Pixel)
        End If

        gCount.DrawString(ste.CaptionState.Text, penFont, pen, Boundary, ste.CaptionState.Format)

        If drawBorder Then
            Dim bdToHover As New Pen(ste.CaptionState.BorderColor, CType(ste.CaptionState.BorderWidth, Single))
            ' Insets the rectangle by BorderWidth so the pen's far edges stay inside the bitmap.
            gCount.DrawRectangle(bdToHover, 0, 0, Me.Size.Width - ste.CaptionState.BorderWidth, Me.Size.Height - ste.CaptionState.BorderWidth)
            bdToHover.Dispose()
        End If

        ' Every redraw builds a new bitmap and hands it to Display.
        Display.Image = spliceString2
        pen.Dispose()
        penFont.Dispose()
        gCount.Dispose()
        bgImage.Dispose()
    End Sub
    ''' <summary>
    ''' Composes the PixelMask look: backdrop slice, then NormalImage or PressedImage at the origin
    ''' depending on Buffers.Pressed. It needs SetImages to have filled both cells.
    ''' </summary>
    Private Sub graphicalBGCount()
        Dim spliceString As Bitmap
        Dim bgImage As New Bitmap(ste.SourceImage)
        spliceString = New Bitmap(Me.Size.Width, Me.Size.Height)

        Dim gCount As Graphics = Graphics.FromImage(spliceString)

        Dim rText As New Rectangle(Me.Location.X, Me.Location.Y, Me.Size.Width, Me.Size.Height)
        gCount.DrawImage(bgImage, 0, 0, rText, GraphicsUnit.Pixel)

        If ste.Buffers.Pressed = False Then
            gCount.DrawImage(ste.Buffers.NormalImage, 0, 0, New Rectangle(0, 0, ste.Buffers.NormalImage.Width, ste.Buffers.NormalImage.Height), GraphicsUnit.Pixel)
        Else
            gCount.DrawImage(ste.Buffers.PressedImage, 0, 0, New Rectangle(0, 0, ste.Buffers.PressedImage.Width, ste.Buffers.PressedImage.Height), GraphicsUnit.Pixel)
        End If

        gCount.Dispose()
        bgImage.Dispose()

        Display.Image = spliceString
    End Sub
#End Region

#Region "Event"
    ''' <summary>
    ''' Released is raised in every mode unless a non-interactive PixelMask or Toggle exits early.
    ''' </summary>
    Private Sub Display_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Display.MouseLeave
        If ste.Mode = ButtonMode.Animated Then
            AnimationTimer.Enabled = False
            ste.Animation.CurrentFrame = 1
            ste.Animation.Forward = True
            ' Rewinds so the next hover replays from frame 1 going forward.
            Display.Image = ste.Animation.Frames(0)
        ElseIf ste.Mode = ButtonMode.PixelMask Then
            If Not ste.Interactive Then Exit Sub
            ste.Buffers.Pressed = False
            graphicalBGCount()
        ElseIf ste.Mode = ButtonMode.Toggle Then
            If Not ste.Interactive Then Exit Sub
            isMouseIn(False)
            ' Clearing this lets the next hover request its sound again.
            ste.Buffers.Pressed = False
        End If
        '마우스가 벗어남
        RaiseEvent Released()
    End Sub
    ''' <summary>
    ''' Animated raises Pressed. PixelMask raises Notified with the SetImages message only while the
    ''' pointer is on the opaque mask. Toggle flips the pressed image first (StayDown keeps it
    ''' down), then raises Changed with the inner picture box as sender, and Pressed.
    ''' </summary>
    Private Sub Display_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not ste.Interactive Then Exit Sub
        If ste.Mode = ButtonMode.Animated Then
            RaiseEvent Pressed()
        ElseIf ste.Mode = ButtonMode.PixelMask Then
            If ste.Buffers.Pressed Then
                RaiseEvent Notified(ste.Buffers.SoundName)
            End If
        ElseIf ste.Mode = ButtonMode.Toggle Then
            ' With StayDown set the result is always True; otherwise it flips. The property setter
            ' redraws once SourceImage is set.
            ShowPressedImage = (Not ShowPressedImage) OrElse ste.CaptionState.StayDown
            RaiseEvent Changed(sender, e)
            RaiseEvent Pressed()
        End If
    End Sub
    Private Sub Display_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Display.MouseEnter
        If Not ste.Interactive Then Exit Sub
        If ste.Mode = ButtonMode.Toggle Then
            ' Toggle gets the bordered look on hover; other modes rely on MouseMove.
            isMouseIn(True)
        End If
        ' Raised in every mode while interactive, carrying SoundName.
        RaiseEvent MessageRaised(ste.Buffers.SoundName)
    End Sub


    Private Sub Display_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseMove
        If Not ste.Interactive Then Exit Sub
        If ste.Mode = ButtonMode.Animated Then
            ' Re-enabled on each move, so the animation plays only while hovering; MouseLeave
            ' stops it.
            AnimationTimer.Enabled = True
        ElseIf ste.Mode = ButtonMode.PixelMask Then
            ' GetPixel throws outside its bitmap, and the cells are read at these coordinates, so
            ' they must be at least as large as Display.
            If e.X < 0 Then
                Exit Sub
            End If
            If e.Y < 0 Then
                Exit Sub
            End If
            If e.X >= Display.Width Then
                Exit Sub
            End If
            If e.Y >= Display.Height Then
                Exit Sub
            End If

            ' Entering tests NormalImage alpha and leaving tests PressedImage alpha, so the hit
            ' area follows whichever cell is shown.
            If ste.Buffers.Pressed = False Then
                Dim c As Color = ste.Buffers.NormalImage.GetPixel(e.X, e.Y)

                If c.A > 0 Then
                    If Not ste.Buffers.Pressed = True Then
                        ste.Buffers.Pressed = True
                        ' The sound is requested only on the transition onto the mask, not on
                        ' every move.
                        RaiseEvent SoundRequested("mousemove")
                        graphicalBGCount()
                    End If
                End If
            Else
                Dim c As Color = ste.Buffers.PressedImage.GetPixel(e.X, e.Y)

                If c.A = 0 Then
                    If ste.Buffers.Pressed = True Then
                        ste.Buffers.Pressed = False
                        graphicalBGCount()
                    End If
                End If
            End If
        ElseIf ste.Mode = ButtonMode.Toggle Then
            ' Requests the sound once per hover; MouseLeave clears the flag.
            If Not ste.Buffers.Pressed = True Then

                RaiseEvent SoundRequested("mousemove")

                ste.Buffers.Pressed = True
            End If
        End If
    End Sub

    Private Sub AnimationTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AnimationTimer.Tick
        If ste.Mode = ButtonMode.Animated Then
            Display.Image = ste.Animation.Frames(ste.Animation.CurrentFrame)
            ' For an Integer, Nothing equals 0, so this is the bounce mode. With FrameCount 4,
            ' starting at 1, the ticks show 1,2,3,2,1,2,3 and so on. Frame 0 is never shown here.
            If ste.Animation.PlaybackMode = Nothing Then
                If Not ste.Animation.Forward Then
                    ste.Animation.CurrentFrame -= 1
                    ' Also compares with 0. Jumping to 2 right after showing 1 avoids showing
                    ' frame 1 twice at the turn.
                    If ste.Animation.CurrentFrame = Nothing Then
                        ste.Animation.CurrentFrame = 2
                        ste.Animation.Forward = Not ste.Animation.Forward
                    End If
                Else
                    ste.Animation.CurrentFrame += 1
                    If ste.Animation.CurrentFrame >= ste.Animation.FrameCount Then
                        ' At the top, jumps to FrameCount-2 so the last frame is not repeated.
                        ste.Animation.CurrentFrame = ste.Animation.FrameCount - 2
                        ste.Animation.Forward = Not ste.Animation.Forward
                    End If
                End If
            Else
                ste.Animation.CurrentFrame += 1
                If ste.Animation.CurrentFrame >= ste.Animation.FrameCount Then
                    ' The loop mode wraps to 1, so with FrameCount 4 the ticks show 1,2,3,1,2,3.
                    ste.Animation.CurrentFrame = 1
                End If
            End If

        End If

    End Sub
#End Region

End Class
