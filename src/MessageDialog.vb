''' <summary>
''' A dialog with a rounded window shape that does all of its drawing in one bitmap shown by
''' DisplayPicture. The parameterized constructor paints a diagonal teal-to-blue gradient into
''' _background, copies it into DisplayPicture.Image, and adds a close button and an OK button
''' inside DisplayPicture. DrawCaption, CopyBackground and DrawOverlay draw into
''' DisplayPicture.Image and use _background to wipe their target rectangle, so repeated drawing
''' does not pile up. The Confirmed, DragEnter and DragDrop events pass button and drop activity on
''' to the caller, and the drawing methods rely on _background, which that constructor creates.
''' </summary>
Public Class MessageDialog
    ''' <summary>
    ''' Untouched copy of the gradient, the same size as the form, kept as the source for wiping
    ''' areas of the visible image.
    ''' </summary>
    Friend _background As Bitmap

    Private Declare Function CreateRoundRectRgn Lib "gdi32" (ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer) As Integer
    Private Declare Function SetWindowRgn Lib "user32" (ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Boolean) As Integer

    '============================================================
    'メソッド
    '============================================================
    Friend Sub DrawCaption(ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer,
                ByVal color As Color, Optional ByVal horizontalAlignment As StringAlignment = StringAlignment.Near, Optional ByVal verticalAlignment As StringAlignment = StringAlignment.Center, Optional ByVal clear As Boolean = True
                )
        'メッセージ描画(文字列可変版)
        Dim font As Font = New Font("MS UI Gothic", 14)
        Dim g As Graphics
        Dim rect As New Rectangle(x, y, width, height)
        g = Graphics.FromImage(DisplayPicture.Image)
        ' Source and destination rectangles are the same, so the matching pixels come back in
        ' place: x=10, y=40, width=200, height=30 copies background area (10,40,200,30) back to
        ' (10,40).
        If clear Then g.DrawImage(_background, x, y, rect, GraphicsUnit.Pixel) 'True:クリア描画

        '文字列描画
        Dim textRect As New RectangleF(x, y, width, height)
        ' The text is placed inside textRect by the given alignments, and the defaults Near and
        ' Center give left-aligned, vertically centred text.
        Helpers.DrawAlignedText(g, text, font, textRect, color, horizontalAlignment, verticalAlignment, False)      '文字列描画(rBox判定無し)

        g.Dispose()
        ' A new font is created on each call, so both it and the Graphics are disposed here.
        font.Dispose()
    End Sub
    Friend Sub CopyBackground(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        '一部クリア描画
        Dim g As Graphics = Graphics.FromImage(DisplayPicture.Image)
        ' Restores only the background in this area and draws nothing on top, which wipes earlier
        ' captions or images.
        g.DrawImage(_background, x, y, New Rectangle(x, y, width, height), GraphicsUnit.Pixel)
        g.Dispose()
    End Sub
    Friend Sub DrawOverlay(ByRef image As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal sourceX As Integer, ByVal sourceY As Integer, ByVal width As Integer, ByVal height As Integer, Optional ByVal clear As Boolean = True)
        'IMG描画
        Dim g As Graphics = Graphics.FromImage(DisplayPicture.Image)
        Dim sourceRect As New Rectangle(sourceX, sourceY, width, height)
        ' Wiping first means transparent pixels in the overlay show the gradient and not whatever
        ' was drawn there before.
        If clear Then g.DrawImage(_background, x, y, New Rectangle(x, y, width, height), GraphicsUnit.Pixel) 'True:クリア描画
        ' Only the sourceRect part of image is copied, at its own size, so one bitmap can hold
        ' several pieces: sourceX=50, width=25 takes columns 50 to 74.
        g.DrawImage(image, x, y, sourceRect, GraphicsUnit.Pixel)
        g.Dispose()
    End Sub
    '============================================================
    'コントロール操作関連
    '============================================================
    Friend Sub LockLayout()
        '全コントロールの操作を不能にする
        Me.SuspendLayout()
        ' The buttons are children of DisplayPicture, so disabling it also stops their input.
        DisplayPicture.Enabled = False
    End Sub
    Friend Sub UnlockLayout()
        '全コントロールの操作を可能にする
        Me.ResumeLayout()
        DisplayPicture.Enabled = True
    End Sub
    '============================================================
    'プロパティ
    '============================================================
    Friend Property OkButtonEnabled() As Boolean
        Get
            Return cmdOK.Interactive
        End Get
        Set(ByVal value As Boolean)
            cmdOK.Interactive = value
        End Set
    End Property
    Friend Property CloseButtonEnabled() As Boolean
        Get
            Return cmdClose.Interactive
        End Get
        Set(ByVal value As Boolean)
            cmdClose.Interactive = value
        End Set
    End Property
    Friend Property ClosesWithOk() As Boolean
        '子ウィンドウを閉じる時にクローズボタンを作動するかを定める
        Get
            Return Me._closesWithOk
        End Get
        Set(ByVal value As Boolean)
            Me._closesWithOk = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, so the OK button closes the dialog unless the caller turns this off.
    ''' </summary>
    Private _closesWithOk As Boolean = True '子ウィンドウを閉じる時にクローズボタンを作動するかを定める
    Friend Property AllowPictureDrop() As Boolean
        Get
            Return Me._allowPictureDrop
        End Get
        Set(ByVal value As Boolean)
            Me._allowPictureDrop = value
            ' Drag events reach DragEnter and DragDrop only while this is True, and it starts as
            ' False.
            DisplayPicture.AllowDrop = Me._allowPictureDrop
        End Set
    End Property
    Private _allowPictureDrop As Boolean = False

    Private WithEvents cmdClose As GraphicalLabelControl
    Private WithEvents cmdOK As GraphicalLabelControl

    Public Delegate Sub ConfirmedHandler()
    Public Delegate Sub DragEnterHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    Public Delegate Sub DragDropHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)

    Public Event Confirmed As ConfirmedHandler
    ''' <summary>
    ''' Shadows hides the form's own drag events so that callers receive the ones passed on from
    ''' DisplayPicture.
    ''' </summary>
    Public Shadows Event DragEnter As DragEnterHandler
    Public Shadows Event DragDrop As DragDropHandler

    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub New(ByVal location As Point, ByVal size As Size, Optional ByVal okCaption As String = "閉じる")
        '引数付きコンストラクタを使う場合
        '初期化コード(子ウィンドウの場合メッセージウィンドウ上にコントロールを追加する)
        InitializeComponent()
        Me.Location = location
        Me.Size = size


        Me._background = New Bitmap(Me.Size.Width, Me.Size.Height)
        _background.SetResolution(96.012, 96.012)                        '96dpi設定
        Dim g As Graphics = Graphics.FromImage(_background)
        Dim startColor As Color = Color.FromArgb(0, 139, 139), endColor As Color = Color.FromArgb(65, 89, 225)
        Dim gradientBrush As New System.Drawing.Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(size.Width, size.Height), startColor, endColor)
        Dim gradientPen As New Pen(gradientBrush, 1000)
        g.DrawLine(gradientPen, 0, 0, size.Width, size.Height)
        g.Dispose()
        gradientPen.Dispose()
        gradientBrush.Dispose()

        Dim BackGround As New Bitmap(Me._background.Width, Me._background.Height)
        BackGround.SetResolution(96.012, 96)                    '96dpi設定
        ' The shown image is a separate bitmap, so drawing can change it while _background stays
        ' clean for wiping.
        DisplayPicture.Image = BackGround                                 '背景画面をDispにセットする
        Dim gx As Graphics = Graphics.FromImage(DisplayPicture.Image)
        gx.DrawImage(_background, 0, 0, New Rectangle(0, 0, Me._background.Width, Me._background.Height), GraphicsUnit.Pixel)
        gx.Dispose()

        '角を丸める
        Dim region As Integer = CreateRoundRectRgn(0, 0, Me.Size.Width, Me.Size.Height, 20, 20)
        ' The window is clipped to a rectangle with 20x20 rounded corners, and True asks for a
        ' redraw.
        Dim result As Integer = SetWindowRgn(Me.Handle, region, True)

        'コントロールセットアップ
        '×ボタン(閉じる)
        cmdClose = New GraphicalLabelControl(New Point(Me.Size.Width - 30, 5), New Size(25, 25))
        With cmdClose
            .Caption = "×"
            .SetSourceImage(DisplayPicture.Image)                         '子ウィンドウの画像にCommandButtombを描画(部分描画)
        End With
        DisplayPicture.Controls.Add(cmdClose)
        'OKボタン 
        cmdOK = New GraphicalLabelControl(New Point(Me.Size.Width - 100, Me.Size.Height - 30), New Size(80, 25))
        With cmdOK
            .Caption = okCaption
            .CaptionSize = 14
            .SetSourceImage(DisplayPicture.Image)                                    '子ウィンドウの画像にCommandButtombを描画(部分描画)
            ' The OK button starts disabled until the caller sets OkButtonEnabled.
            .Interactive = False                                        '操作不能にする
        End With
        DisplayPicture.Controls.Add(cmdOK)
    End Sub

    Private Sub cmdClose_LeftClicked() Handles cmdClose.LeftClicked
        '×ボタン(閉じる)クリック
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub cmdOK_LeftClicked() Handles cmdOK.LeftClicked
        'OKボタンクリック
        RaiseEvent Confirmed()
        If Me._closesWithOk Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            ' When the dialog stays open, the button's hover state is reset instead.
            cmdOK.ClearHover()
        End If
    End Sub
    Private Sub DisplayPicture_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayPicture.Click

    End Sub
    Private Sub DisplayPicture_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DisplayPicture.DragDrop
        'Disp上でドラッグ&ドロップされたらイベント通知(アプリケーションへ)
        RaiseEvent DragDrop(sender, e)
    End Sub
    Private Sub DisplayPicture_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DisplayPicture.DragEnter
        'Disp上でドラッグ&ドロップされたらイベント通知(アプリケーションへ)
        RaiseEvent DragEnter(sender, e)
    End Sub
End Class
