' A progress-bar control that composites a loaded background image into two layer bitmaps and
' draws them, a border and a caption onto the Display image. LoadImage must come first: it stores
' the background and builds each layer through Helpers.OverlayColorMatrix from a colour and a
' value. It then draws the full primary layer, the secondary layer cut to the filled fraction, the
' border and the caption. Every property setter writes into the shared state structure. Until a
' background exists, setters draw nothing; after that they redraw, and the colour and value
' setters of each layer rebuild that layer first.
Imports Game.Helpers

Public Class GraphView
    ''FieldDesign
    Private Structure ProgressSettings
        Dim Maximum As Integer
        Dim Minimum As Integer
        Dim Value As Integer
        Dim Label As String
        Dim ShowLabel As Boolean
        Dim ShowValue As Boolean
        Dim TextColor As System.Drawing.Color
        Dim FontSize As Integer
    End Structure

    ''' <summary>
    ''' Pen settings for DrawBorder; a width of zero or less turns the border off.
    ''' </summary>
    Private Structure BorderStyle2
        Dim Color As System.Drawing.Color
        Dim Width As Integer
    End Structure

    ''' <summary>
    ''' Layer drawn over the whole control. Its Color and Value only feed OverlayColorMatrix and are
    ''' separate from the progress value.
    ''' </summary>
    Private Structure PrimaryBar
        Dim Image As Bitmap
        Dim Color As System.Drawing.Color
        Dim Value As Integer
    End Structure

    ''' <summary>
    ''' Same shape as the primary layer, but DrawBars shows only the left part of this image, in
    ''' proportion to the progress value.
    ''' </summary>
    Private Structure SecondaryBar
        Dim Image As Bitmap
        Dim Color As System.Drawing.Color
        Dim Value As Integer
    End Structure

    ''' <summary>
    ''' All settings live in one structure field. Assignments such as state.Progress.Value = x
    ''' change the field in place because state is a field and not a property.
    ''' </summary>
    Private Structure ControlState
        Dim Progress As ProgressSettings
        Dim Primary As PrimaryBar
        Dim Secondary As SecondaryBar
        Dim Border As BorderStyle2
        Dim Background As Image
    End Structure


    ''Field
    Private state As ControlState
    ''Event
    Public Delegate Sub ChangedHandler()
    Public Event Changed As ChangedHandler

    ''' <summary>
    ''' Label and Background stay Nothing. The &amp; operator turns a Nothing label into empty text,
    ''' and a Nothing background keeps every setter from drawing.
    ''' </summary>
    Private Sub InitializeDefaults()
        state.Progress.Maximum = 100
        state.Progress.Minimum = 0
        state.Progress.Value = 0
        state.Progress.TextColor = Color.Gold
        state.Progress.FontSize = 9
        state.Progress.ShowValue = True
        state.Progress.ShowLabel = True
        state.Border.Color = Color.Gold
        state.Border.Width = 1
        state.Primary.Value = 50
        state.Primary.Color = Color.Blue
        state.Secondary.Value = 50
        state.Secondary.Color = Color.Orange
    End Sub
    ''' <summary>
    ''' The layer bitmaps take the control size set by InitializeComponent.
    ''' </summary>
    Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Primary.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Secondary.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        InitializeDefaults()
    End Sub
    ''' <summary>
    ''' Location and Size are applied before the bitmaps are created, so the bitmaps match
    ''' controlSize.
    ''' </summary>
    Sub New(ByVal position As Point, ByVal controlSize As Size)

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()
        Me.Location = position
        Me.Size = controlSize
        ' Both constructors create the bitmaps, sized to the control at this moment. Drawing
        ' needs them, and they are not resized later.
        Me.Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Primary.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Secondary.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ' Limits, colours and flags are set here, as in the parameterless constructor.
        InitializeDefaults()
    End Sub
    ''' <summary>
    ''' Draw order matters: bars first so the border and caption land on top. Only the bitmap
    ''' changes, so callers follow it with Display.Refresh.
    ''' </summary>
    Private Sub Redraw()
        Dim g As Graphics = Graphics.FromImage(Display.Image)
        DrawBars(g)
        DrawBorder(g)
        DrawLabel(g)
        g.Dispose()
    End Sub
    ''Method
    Public Sub LoadImage(ByRef image As Image)
        If state.Background Is Nothing Then
            state.Background = image
            UpdatePrimaryImage()
            UpdateSecondaryImage()
            Dim g As Graphics = Graphics.FromImage(Display.Image)
            DrawBars(g)
            DrawBorder(g)
            DrawLabel(g)
            g.Dispose()
        End If
    End Sub
    ''Method
    Public Sub LoadImage(ByRef image As Image, ByVal initialValue As Integer)
        If state.Background Is Nothing Then
            ' Going through the Value property clamps initialValue to Minimum..Maximum. Background
            ' is still Nothing at this point, so the setter does not draw.
            Value = initialValue
            state.Background = image
            UpdatePrimaryImage()
            UpdateSecondaryImage()
            Dim g As Graphics = Graphics.FromImage(Display.Image)
            DrawBars(g)
            DrawBorder(g)
            DrawLabel(g)
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The layer is built from the current Location and Size. Moving or resizing the control later
    ''' does not rebuild it until a primary colour or value changes.
    ''' </summary>
    Private Sub UpdatePrimaryImage()
        Helpers.OverlayColorMatrix(state.Background, state.Primary.Image, Me.Location, Me.Size, state.Primary.Color, state.Primary.Value)
    End Sub
    Private Sub UpdateSecondaryImage()
        Helpers.OverlayColorMatrix(state.Background, state.Secondary.Image, Me.Location, Me.Size, state.Secondary.Color, state.Secondary.Value)
    End Sub

    ''' <summary>
    ''' The rectangle is shrunk by the pen width so the right and bottom edges stay inside the
    ''' bitmap. For example, width 1 on a 100x20 control draws 0,0,99,19, whose edge pixels are
    ''' columns 0 and 99.
    ''' </summary>
    Private Sub DrawBorder(ByRef cl As Graphics)
        If (state.Border.Width > 0) Then
            Dim p As New Pen(state.Border.Color, state.Border.Width)
            cl.DrawRectangle(p, 0, 0, Me.Size.Width - state.Border.Width, Me.Size.Height - state.Border.Width)
            p.Dispose()
        End If
    End Sub
    'DrawingBars
    Private Sub DrawBars(ByRef cl As Graphics)
        ' This DrawImage overload copies the source rectangle r of the layer to position 0,0, so
        ' only the part inside r is drawn.
        Dim r As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        cl.DrawImage(state.Primary.Image, 0, 0, r, GraphicsUnit.Pixel)
        ' The filled fraction of the range is scaled to the control width in pixels. For example,
        ' Value 30, Minimum 0, Maximum 100 on a 300 pixel wide control gives 90 pixels of the
        ' secondary image.
        Dim rr As Integer = Fix((state.Progress.Value - state.Progress.Minimum) / (state.Progress.Maximum - state.Progress.Minimum) * Me.Size.Width)
        ' At Value equal to Minimum, rr is 0 and no secondary part is drawn.
        If (rr > 0) Then
            r = New Rectangle(0, 0, rr, Me.Size.Height)
            cl.DrawImage(state.Secondary.Image, 0, 0, r, GraphicsUnit.Pixel)
        End If
    End Sub
    'DrawString
    Private Sub DrawLabel(ByRef g As Graphics)
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
        Dim d As New RectangleF(0, 0, Me.Size.Width, Me.Size.Height)
        Dim sb As New SolidBrush(state.Progress.TextColor)
        ' The caption uses the control's font family at FontSize, not the control's own font size.
        Dim f As New Font(Me.Font.Name, state.Progress.FontSize)
        Dim s As String
        ' Truncated percentage of the range. For example, Value 45 with range 0..90 gives 50, and
        ' Value 2 with range 0..3 gives 66.
        Dim percent As Integer = Fix((state.Progress.Value - state.Progress.Minimum) / (state.Progress.Maximum - state.Progress.Minimum) * 100)
        ' Four cases: label and value flags both on gives "label percent％"; label flag alone gives
        ' empty text; both off gives the label alone; value flag alone gives the label and the raw
        ' Value, not the percentage.
        If (state.Progress.ShowLabel) Then
            If (state.Progress.ShowValue) Then
                s = state.Progress.Label & " " & percent.ToString() & "％"
            Else
                s = ""
            End If
        Else
            If (state.Progress.ShowValue = False) Then
                s = state.Progress.Label
            Else
                s = state.Progress.Label & " " & state.Progress.Value
            End If
        End If
        g.DrawString(s, f, sb, d, sf)
        sb.Dispose()
        f.Dispose()
        sf.Dispose()
    End Sub

    Private Sub Display_Click(sender As Object, e As System.EventArgs) Handles Display.Click
    End Sub

    ''' <summary>
    ''' Returns the image that Redraw and LoadImage draw onto, so its content follows later redraws.
    ''' </summary>
    Public ReadOnly Property CurrentImage() As Bitmap
        Get
            Return Display.Image
        End Get

    End Property
    ''' <summary>
    ''' A lower Maximum pulls Value down to it. The new Maximum is not compared with Minimum.
    ''' </summary>
    Public Property Maximum() As Integer
        Get
            Return state.Progress.Maximum
        End Get
        Set(value As Integer)
            state.Progress.Maximum = value
            If (state.Progress.Value > state.Progress.Maximum) Then state.Progress.Value = state.Progress.Maximum
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' A higher Minimum pushes Value up to it. The new Minimum is not compared with Maximum.
    ''' </summary>
    Public Property Minimum() As Integer
        Get
            Return state.Progress.Minimum
        End Get
        Set(value As Integer)
            state.Progress.Minimum = value
            If (state.Progress.Value < state.Progress.Minimum) Then state.Progress.Value = state.Progress.Minimum
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Out-of-range input is clamped. For example, with range 0..100, setting 150 stores 100 and
    ''' setting -5 stores 0. The Maximum test runs first.
    ''' </summary>
    Public Property Value() As Integer
        Get
            Return state.Progress.Value
        End Get

        Set(value As Integer)
            state.Progress.Value = value
            If (state.Progress.Value > state.Progress.Maximum) Then
                state.Progress.Value = state.Progress.Maximum
            ElseIf (state.Progress.Value < state.Progress.Minimum) Then
                state.Progress.Value = state.Progress.Minimum
            End If
            ' Redraw only updates the bitmap; Refresh makes the control repaint it on screen.
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    ''Property
    Public Property Label() As String
        Get
            Return state.Progress.Label
        End Get
        Set(ByVal value As String)
            ' Caption-only change: the cached layers are reused and just the composite is redrawn.
            state.Progress.Label = value
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property ShowLabel() As Boolean
        Get
            Return state.Progress.ShowLabel
        End Get
        Set(ByVal value As Boolean)
            state.Progress.ShowLabel = value
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property ShowValue() As Boolean
        Get
            Return state.Progress.ShowValue
        End Get
        Set(ByVal value As Boolean)
            state.Progress.ShowValue = value
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property FontSize() As Integer
        Get
            Return state.Progress.FontSize
        End Get
        Set(ByVal value As Integer)
            state.Progress.FontSize = value
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property BorderWidth() As Integer
        Get
            Return state.Border.Width
        End Get
        Set(value As Integer)
            ' Width 0 or less removes the border on the next redraw, because DrawBorder skips
            ' drawing.
            state.Border.Width = value
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property BorderColor() As Drawing.Color
        Get
            Return state.Border.Color
        End Get
        Set(value As Drawing.Color)
            state.Border.Color = value
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property TextColor() As Drawing.Color
        Get
            Return state.Progress.TextColor
        End Get
        Set(value As Drawing.Color)
            state.Progress.TextColor = value
            If (Not state.Background Is Nothing) Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property PrimaryColor() As Drawing.Color
        Get
            Return state.Primary.Color
        End Get
        Set(value As Drawing.Color)
            ' Layer images are cached, so a colour change must rebuild the primary layer before
            ' Redraw, or the old colour would stay.
            state.Primary.Color = value
            If (Not state.Background Is Nothing) Then
                UpdatePrimaryImage()
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property SecondaryColor() As Drawing.Color
        Get
            Return state.Secondary.Color
        End Get
        Set(value As Drawing.Color)
            state.Secondary.Color = value
            If (Not state.Background Is Nothing) Then
                UpdateSecondaryImage()
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property PrimaryValue() As Integer
        Get
            Return state.Primary.Value
        End Get
        Set(value As Integer)
            ' Rebuilds the primary layer with the new value. This value does not take part in the
            ' progress fraction that DrawBars uses.
            state.Primary.Value = value
            If (Not state.Background Is Nothing) Then
                UpdatePrimaryImage()
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property SecondaryValue() As Integer
        Get
            Return state.Secondary.Value
        End Get
        Set(value As Integer)
            ' Same as PrimaryValue for the secondary layer. The width shown still comes from the
            ' progress Value, not from this value.
            state.Secondary.Value = value
            If (Not state.Background Is Nothing) Then
                UpdateSecondaryImage()
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
End Class
