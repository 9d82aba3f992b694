' Owner-drawn grid control that paints rows from an ArrayList of SortableRow objects onto
' DispBox.Image, with columns defined by a Collection of ColumnHeader objects keyed "header1",
' "header2" and so on. LoadData must run first. It sizes the control, builds the Base and Graph
' layer bitmaps, draws the lines, header and scroll outline onto the Base layer, and then paints
' the data rows. Later redraws copy strips of the Base layer back over DispBox.Image to erase a
' row before repainting it, so the Base layer has to match the current layout. Mouse handlers keep
' hover, highlight, check and scroll state in the shared vGrid structure, and each click acts on
' the row and column that the preceding MouseMove stored there.
Option Explicit On

Public Class GridControl
    ''' <summary>
    ''' Raised after a click on a data row, with the record index and the column under the pointer.
    ''' </summary>
    Public Event SelectRow As SelectRowHandler
    ''' <summary>
    ''' Raised when the pointer moves onto another row or the wheel scrolls, with the record index
    ''' and the column now under the pointer.
    ''' </summary>
    Public Event MouseRowChanged As MouseRowHandler
    Public Event MouseLeft As LeaveHandler
    ''' <summary>
    ''' Raised after a header sort, with the new index of the checked record.
    ''' </summary>
    Public Event RowChecked As CheckedRowHandler
    Public Event SoundRequested As SoundHandler

    Private rDebug As Boolean = False '表示遅延原因解析用（デバッグ時のみTrue）
    ''' <summary>
    ''' When rDebug is True, progress markers from the constructor, LoadData and the drawing methods
    ''' are appended to this file beside the executable.
    ''' </summary>
    Private pDebugLogFile As String = Application.StartupPath & "\log.txt"
    ''' <summary>
    ''' All current layout, hover, selection and style values live in this one structure. GridState
    ''' is a value type, so code changes its members through the field directly; copying vGrid to a
    ''' local would change only the copy.
    ''' </summary>
    Private vGrid As GridState
    ''' <summary>
    ''' pWndows holds the ColumnHeader objects, looked up by the key "header" &amp; (column + 1).
    ''' pValues holds the SortableRow records, and header clicks sort it in place, so record indexes
    ''' change after a sort.
    ''' </summary>
    Private pWndows As Collection, pValues As ArrayList
    ''' <summary>
    ''' Sort column and direction state: ClearSort runs in LoadData, ToggleSort runs on each header
    ''' click, and RowComparer reads it to order pValues.
    ''' </summary>
    Private pSortData As New ColumnSortState

    Public Delegate Sub SelectRowHandler(ByVal SelectRow As Integer, ByVal DataCols As Integer)
    Public Delegate Sub MouseRowHandler(ByVal MouseRow As Integer, ByVal DataCols As Integer)
    Public Delegate Sub LeaveHandler()
    Public Delegate Sub CheckedRowHandler(ByVal CheckedRow As Integer)
    Public Delegate Sub SoundHandler(ByVal SoundName As String)

    ''' <summary>
    ''' Image holds the background tinted with Color and Alpha, plus the frame, header and scroll
    ''' outline drawn on top; DrawGrid copies from it to erase cells.
    ''' </summary>
    Private Structure BaseLayer  '表示背景のプロパティ
        Public Image As Bitmap          '表示背景イメージ
        Public Color As Color
        Public Alpha As Integer
    End Structure
    ''' <summary>
    ''' Image is the tinted layer from which Numeric cells copy a left-aligned strip as their bar.
    ''' </summary>
    Private Structure GraphLayer  'グラフのプロパティ
        Public Color As Color
        Public Alpha As Integer
        Public Image As Bitmap         'グラフバーイメージ
    End Structure
    ''' <summary>
    ''' MouseY is the pointer's offset inside the thumb at mouse-down, and while Dragging is True
    ''' the wheel handler does nothing.
    ''' </summary>
    Private Structure ScrollState  'スクロールバーの状態
        Public Reserved1 As Integer
        Public Reserved2 As Integer
        Public MouseY As Integer               'スクロールボタンクリック時のmouseY位置
        Public Image As Bitmap
        Public BackColor As Color
        Public Dragging As Boolean
    End Structure
    Private Structure GridState  '各種カレントパラメータ
        ''' <summary>
        ''' Equals pValues.Count - 1, so an empty list gives -1.
        ''' </summary>
        Public LastRowIndex As Integer          '最終レコード位置
        ''' <summary>
        ''' Equals pWndows.Count - 1, which counts every header including any Marker; LastColumn
        ''' counts only the columns that are drawn.
        ''' </summary>
        Public LastColumnIndex As Integer
        Public ColumnOffset As Integer
        Public RowOffset As Integer
        ''' <summary>
        ''' Record index under the pointer (MouseRow + TopRow - HeaderRows), 0 over the header row,
        ''' or -1 outside the grid.
        ''' </summary>
        Public MouseDataRow As Integer
        Public MouseColumn As Integer
        ''' <summary>
        ''' Rows actually shown, header rows included; it is at most MaxVisibleRows and LoadData
        ''' shrinks it to fit a short record list.
        ''' </summary>
        Public VisibleRows As Integer           '可視行数
        ''' <summary>
        ''' Index of the last drawn column, the one just before the first Marker header; it stays -1
        ''' until LoadData counts the columns.
        ''' </summary>
        Public LastColumn As Integer
        Public TopRow As Integer                'First表示行
        ''' <summary>
        ''' TopRow at the last drag redraw, so dragging repaints only when the top row changes.
        ''' </summary>
        Public LastTopRow As Integer
        Public HeaderRows As Integer            'ヘッダー行数
        Public MaxVisibleRows As Integer        '可視行数（ヘッダー含む）
        Public RowHeight As Integer             '行の高さ
        Public IsReadOnly As Boolean
        ''' <summary>
        ''' Index of the single checked record in editable mode, or -1 when no record is checked.
        ''' </summary>
        Public SelectedIndex As Integer
        ''' <summary>
        ''' Column of the Caption header that holds the check images; it is meaningful only while
        ''' HasCheckColumn is True.
        ''' </summary>
        Public CheckColumn As Integer
        Public CellFontSize As Integer          'フォントサイズ
        Public HeaderFontSize As Integer        'フォントサイズ
        Public CellTextColor As Color           '本体文字色
        Public HeaderTextColor As Color
        ''' <summary>
        ''' Pixels of thumb travel per row of scrolling. DrawScroll sets it, and it is used both to
        ''' place the thumb and to turn the thumb position back into TopRow.
        ''' </summary>
        Public ScrollRatio As Double
        Public Reserved1 As Integer
        ''' <summary>
        ''' Display row under the pointer, counted from the top of the control, so 0 is the header
        ''' row when HeaderRows is 1; -1 means no row.
        ''' </summary>
        Public MouseRow As Integer
        ''' <summary>
        ''' Sum of the drawn column widths. The columns occupy x from 0 to TotalWidth - 1, and the
        ''' scroll bar sits just to the right.
        ''' </summary>
        Public TotalWidth As Integer
        Public Reserved2 As Integer
        ''' <summary>
        ''' Record index of the row currently outlined in aqua, or -1 when no row is outlined.
        ''' </summary>
        Public HighlightRow As Integer
        ''' <summary>
        ''' Pointer X from the last MouseMove; clicks at or beyond TotalWidth count as outside the
        ''' columns.
        ''' </summary>
        Public MouseX As Integer
        Public SortEnabled As Boolean
        Public HasCheckColumn As Boolean
        Public MouseInGrid As Boolean           'マウスグリッド内モード
        ''' <summary>
        ''' ColumnLefts(i) is the summed width of columns 0 to i - 1, which is the left edge of
        ''' column i; for widths 50 and 80 it holds 0, 50 and 130.
        ''' </summary>
        Public ColumnLefts() As Integer         'ヘッダー位置配列
        Public Background As Bitmap             'オーナーコントロールのイメージ
        Public ScrollBarStyle As ScrollStyle
        Public ScrollBarState As ScrollState
        Public Lines As LineStyle
        Public Base As BaseLayer
        Public Graph As GraphLayer
    End Structure
    Private Structure ScrollStyle  'スクロールバーのプロパティ
        ''' <summary>
        ''' Height in pixels that the thumb can move within, computed by DrawScroll as the data
        ''' rows' height minus two borders.
        ''' </summary>
        Public TrackHeight As Integer
        Public Width As Integer
        Public Border As Integer
        ''' <summary>
        ''' Rows moved per wheel notch.
        ''' </summary>
        Public StepRows As Integer
        ''' <summary>
        ''' Y of the top of the thumb track in DispBox coordinates: the bottom of the header plus
        ''' one border.
        ''' </summary>
        Public Top As Integer
        Public Color As Color
    End Structure
    Private Structure LineStyle
        Public FrameColor As Color
        Public Width As Integer
        Public LightColor As Color
        Public DarkColor As Color
    End Structure

    ''' <summary>
    ''' Returns a new bitmap the size of DispBox holding the current grid image and, when the scroll
    ''' bar is visible, the thumb image at its location. The caller owns the returned bitmap.
    ''' DispBox.Image is created by LoadData, so LoadData must have run first.
    ''' </summary>
    Public ReadOnly Property GridBitmap As Bitmap
        Get
            Dim pBMP As New Bitmap(DispBox.ClientSize.Width, DispBox.ClientSize.Height)
            Dim G As Graphics = Graphics.FromImage(pBMP)
            Try
                ' Copies a DispBox-sized region from the top left of the current image, so the
                ' result matches what is on screen.
                G.DrawImage(DispBox.Image, 0, 0, New Rectangle(0, 0, pBMP.Width, pBMP.Height), GraphicsUnit.Pixel)
                If ScrollBar.Visible AndAlso ScrollBar.Image IsNot Nothing Then
                    G.DrawImage(ScrollBar.Image, ScrollBar.Location.X, ScrollBar.Location.Y, _
                    New Rectangle(0, 0, ScrollBar.ClientSize.Width, ScrollBar.ClientSize.Height), GraphicsUnit.Pixel)
                End If

            Finally
                If G IsNot Nothing Then
                    G.Dispose()
                End If
            End Try
            Return pBMP

        End Get
    End Property
    Public Property LightLineColor As System.Drawing.Color
        Get
            Return Me.vGrid.Lines.LightColor
        End Get
        Set(value As System.Drawing.Color)
            Me.vGrid.Lines.LightColor = value
        End Set
    End Property
    Public Property DarkLineColor As System.Drawing.Color
        Get
            Return Me.vGrid.Lines.DarkColor
        End Get
        Set(value As System.Drawing.Color)
            Me.vGrid.Lines.DarkColor = value
        End Set
    End Property
    ''' <summary>
    ''' When the scroll bar shows, this width is added to TotalWidth for the control width; the
    ''' thumb width is Width - 2 * Border.
    ''' </summary>
    Public Property ScrollBarWidth As Integer
        Get
            Return Me.vGrid.ScrollBarStyle.Width
        End Get
        Set(value As Integer)
            Me.vGrid.ScrollBarStyle.Width = value
        End Set
    End Property
    Public Property ScrollBarBorder As Integer
        Get
            Return Me.vGrid.ScrollBarStyle.Border
        End Get
        Set(value As Integer)
            Me.vGrid.ScrollBarStyle.Border = value
        End Set
    End Property
    Public Property ScrollStep As Integer
        Get
            Return Me.vGrid.ScrollBarStyle.StepRows
        End Get
        Set(value As Integer)
            Me.vGrid.ScrollBarStyle.StepRows = value
        End Set
    End Property
    Public Property ScrollBarColor As System.Drawing.Color
        Get
            Return Me.vGrid.ScrollBarStyle.Color
        End Get
        Set(value As System.Drawing.Color)
            Me.vGrid.ScrollBarStyle.Color = value
        End Set
    End Property
    ''' <summary>
    ''' Maps to MaxVisibleRows, the cap that includes header rows. LoadData computes the rows
    ''' actually shown from it, so a change takes effect at the next LoadData.
    ''' </summary>
    Public Property VisibleRows As Integer
        Get
            Return Me.vGrid.MaxVisibleRows
        End Get
        Set(value As Integer)
            Me.vGrid.MaxVisibleRows = value
        End Set
    End Property
    ''' <summary>
    ''' Every row position, cell rectangle and scroll calculation multiplies by this height.
    ''' Changing it without calling LoadData again leaves the existing bitmaps laid out for the old
    ''' height.
    ''' </summary>
    Public Property RowHeight As Integer
        Get
            Return Me.vGrid.RowHeight
        End Get
        Set(value As Integer)
            Me.vGrid.RowHeight = value
        End Set
    End Property
    ''' <summary>
    ''' In editable mode the check column acts as a single selection held in SelectedIndex. In
    ''' read-only mode each row's check toggles independently.
    ''' </summary>
    Public Property [ReadOnly] As Boolean
        Get
            Return Me.vGrid.IsReadOnly
        End Get
        Set(value As Boolean)
            Me.vGrid.IsReadOnly = value
        End Set
    End Property
    Public Property CellFontSize As Integer
        Get
            Return Me.vGrid.CellFontSize
        End Get
        Set(value As Integer)
            Me.vGrid.CellFontSize = value
        End Set
    End Property
    Public Property HeaderFontSize As Integer
        Get
            Return Me.vGrid.HeaderFontSize
        End Get
        Set(value As Integer)
            Me.vGrid.HeaderFontSize = value
        End Set
    End Property
    Public Property HeaderTextColor As System.Drawing.Color
        Get
            Return Me.vGrid.HeaderTextColor
        End Get
        Set(value As System.Drawing.Color)
            Me.vGrid.HeaderTextColor = value
        End Set
    End Property
    Public Property CellTextColor As System.Drawing.Color
        Get
            Return Me.vGrid.CellTextColor
        End Get
        Set(value As System.Drawing.Color)
            Me.vGrid.CellTextColor = value
        End Set
    End Property
    Public Property SortEnabled As Boolean
        Get
            Return Me.vGrid.SortEnabled
        End Get
        Set(value As Boolean)
            Me.vGrid.SortEnabled = value
        End Set
    End Property
    Public Property ScrollBackColor As System.Drawing.Color
        Get
            Return Me.vGrid.ScrollBarState.BackColor
        End Get
        Set(value As System.Drawing.Color)
            Me.vGrid.ScrollBarState.BackColor = value
        End Set
    End Property
    ''' <summary>
    ''' Keeps a reference to the bitmap. DrawScroll copies its top-left region, sized to the thumb,
    ''' into a fresh thumb image; with no image set, the thumb is filled with ScrollBackColor
    ''' instead.
    ''' </summary>
    Public Sub SetScrollImage(ByRef pData As System.Drawing.Bitmap)
        Me.vGrid.ScrollBarState.Image = pData
    End Sub
    ''' <summary>
    ''' Base and Graph colors and alpha values are read only while LoadData builds the layer
    ''' bitmaps, so changes show after the next LoadData.
    ''' </summary>
    Public Property BaseAlpha As Integer
        Get
            Return Me.vGrid.Base.Alpha
        End Get
        Set(value As Integer)
            Me.vGrid.Base.Alpha = value
        End Set
    End Property
    Public Property GraphColor As System.Drawing.Color
        Get
            Return Me.vGrid.Graph.Color
        End Get
        Set(value As System.Drawing.Color)
            Me.vGrid.Graph.Color = value
        End Set
    End Property
    Public Property GraphOpacity As Integer
        Get
            Return Me.vGrid.Graph.Alpha
        End Get
        Set(value As Integer)
            Me.vGrid.Graph.Alpha = value
        End Set
    End Property
    Public Property BaseColor As System.Drawing.Color
        Get
            Return Me.vGrid.Base.Color
        End Get
        Set(value As System.Drawing.Color)
            Me.vGrid.Base.Color = value
        End Set
    End Property
    Public Property FrameColor As System.Drawing.Color
        Get
            Return Me.vGrid.Lines.FrameColor
        End Get
        Set(value As System.Drawing.Color)
            Me.vGrid.Lines.FrameColor = value
        End Set
    End Property
    ''' <summary>
    ''' A width of 0 makes DrawGridFrame skip all body grid lines; the width also sets the inset of
    ''' the aqua hover outline.
    ''' </summary>
    Public Property LineWidth As Integer
        Get
            Return Me.vGrid.Lines.Width
        End Get
        Set(value As Integer)
            Me.vGrid.Lines.Width = value
        End Set
    End Property
#Region "Initializer"
    ''' <summary>
    ''' This constructor sets no background image, so vGrid.Background is still Nothing when
    ''' LoadData passes it to Helpers.OverlayColorMatrix.
    ''' </summary>
    Public Sub New()
        ' この呼び出しは、コンポーネント デザイナで必要です。
        InitializeComponent()
        ' Adding ScrollBar to DispBox.Controls makes its Location relative to DispBox, which is
        ' how DrawScroll and the drag code position it.
        Me.DispBox.Controls.Add(ScrollBar)
        PropertyDefaultInit()
    End Sub
    ''' <summary>
    ''' Location and BaseImage are stored before LoadData, which passes Me.Location, Me.Size and
    ''' this background to Helpers.OverlayColorMatrix when it builds the layers; uxDebug turns on
    ''' the log file.
    ''' </summary>
    Public Sub New(ByVal Location As Point, ByRef BaseImage As System.Drawing.Bitmap, Optional ByVal uxDebug As Boolean = False)
        InitializeComponent()
        rDebug = uxDebug
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, Now.ToString("yyyy\/MM\/dd HH\:mm\:ss") & " LoggingStart")
            Globals.Files.AppendText(pDebugLogFile, "New")
        End If
        Me.Location = Location
        vGrid.Background = BaseImage  '背景データを受け取る
        Me.DispBox.Controls.Add(ScrollBar)
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "Init")
        End If
        ' Runs last, so property settings made after construction override these defaults.
        PropertyDefaultInit()

    End Sub
#End Region

#Region "プロパティ初期値"

    Private Sub PropertyDefaultInit()
        vGrid.RowHeight = 20
        vGrid.MaxVisibleRows = 21      '可視行数（ヘッダー含む）
        vGrid.HeaderRows = 1     'ヘッダー行数
        vGrid.IsReadOnly = False
        vGrid.CellTextColor = Color.Gold  '本体文字色
        vGrid.CellFontSize = 12  'フォントサイズ
        vGrid.HeaderTextColor = Color.White
        vGrid.HeaderFontSize = 12  'フォントサイズ
        vGrid.SortEnabled = True

        '表示背景のプロパティ
        vGrid.Base.Color = Color.Black
        vGrid.Base.Alpha = 50
        '罫線
        vGrid.Lines.FrameColor = Color.Gold
        vGrid.Lines.Width = 1
        vGrid.Lines.LightColor = Color.White
        vGrid.Lines.DarkColor = Color.Black
        'グラフのプロパティ
        vGrid.Graph.Color = Color.SeaGreen
        vGrid.Graph.Alpha = 50
        'スクロールバー
        vGrid.ScrollBarStyle.StepRows = 1
        vGrid.ScrollBarStyle.Width = 20
        vGrid.ScrollBarStyle.Border = 1
        vGrid.ScrollBarStyle.Color = Color.Gold

    End Sub
#End Region


#Region "Editor_Disp"

    ''' <summary>
    ''' Row counts data rows from the top visible row, and HeaderRows is added back to reach the
    ''' display row. The rectangle is inset 1 px from the grid lines on each side, so with Row 0,
    ''' one header row and 20 px rows it starts at y 21 and is 18 px high.
    ''' </summary>
    Private Function GridCellRectangle(ByVal Row As Integer, ByVal Column As Integer) As Rectangle
        Dim CellRect As Rectangle
        Dim pHeader As ColumnHeader
        CellRect.Location = New Point(vGrid.ColumnLefts(Column) + 1, (Row + vGrid.HeaderRows) * vGrid.RowHeight + 1)
        pHeader = CType(pWndows("header" & (Column + 1)), ColumnHeader)
        CellRect.Size = New Size(pHeader.Width - 2, vGrid.RowHeight - 2)
        Return CellRect
    End Function

    ''' <summary>
    ''' Keeps the passed Collection and ArrayList objects themselves rather than copies, so header
    ''' sorts reorder the caller's ArrayList. The method then rebuilds every bitmap and repaints the
    ''' grid from record 0.
    ''' </summary>
    Public Sub LoadData(ByRef ColmRecord As Collection, ByRef ArraysData As System.Collections.ArrayList)
        pWndows = ColmRecord
        pValues = ArraysData
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "GridInit")
        End If


#Region "Init_Param"
        ' An empty list gives LastRowIndex -1, so VisibleRows becomes just the header rows.
        vGrid.LastRowIndex = pValues.Count - 1
        vGrid.LastColumnIndex = pWndows.Count - 1
        vGrid.ColumnOffset = 0
        vGrid.RowOffset = 0
        vGrid.SelectedIndex = -1
        vGrid.MouseRow = -1
        vGrid.TopRow = 0
        vGrid.LastTopRow = 0
        vGrid.HighlightRow = -1
        vGrid.HasCheckColumn = False
        If Me.Visible = False Then Me.Visible = True

#End Region

#Region "Init_Scroll"
        ' With 5 records and MaxVisibleRows 21, 21 > 7 holds, so VisibleRows becomes 6 and the bar
        ' hides. With 20 records, 21 > 21 fails, VisibleRows stays 21, and because every record
        ' fits the bar stays hidden; with 50 records the bar shows.
        If vGrid.MaxVisibleRows > vGrid.LastRowIndex + vGrid.HeaderRows + 1 Then

            vGrid.VisibleRows = vGrid.LastRowIndex + vGrid.HeaderRows + 1
            ScrollBar.Visible = False
        Else

            vGrid.VisibleRows = vGrid.MaxVisibleRows

            If vGrid.VisibleRows < vGrid.LastRowIndex + vGrid.HeaderRows + 1 Then
                ScrollBar.Visible = True
            Else
                ScrollBar.Visible = False
            End If

        End If
#End Region

#Region "Init_Header"
        vGrid.LastColumn = -1
        vGrid.TotalWidth = 0
        ' One slot per header plus one, so ColumnLefts(LastColumn + 1) is the right edge of the
        ' last drawn column.
        ReDim vGrid.ColumnLefts(vGrid.LastColumnIndex + 1)
        vGrid.ColumnLefts(0) = 0
        Dim pHeader As ColumnHeader
        For Index As Integer = 1 To pWndows.Count
            pHeader = CType(pWndows("header" & Index), ColumnHeader)

            ' Columns end at the first Marker header; headers after it are never drawn or
            ' hit-tested.
            If pHeader.Kind = ColumnHeader.HeaderKind.Marker Then
                Exit For
            End If

            vGrid.LastColumn += 1
            vGrid.TotalWidth += pHeader.Width
            vGrid.ColumnLefts(Index) = vGrid.TotalWidth

            ' A Caption header marks the check column; if several exist before a Marker, the last
            ' one wins.
            If pHeader.Kind = ColumnHeader.HeaderKind.Caption Then
                vGrid.HasCheckColumn = True
                vGrid.CheckColumn = vGrid.LastColumn
            End If
        Next


        ' The height is rows times RowHeight with no margin, and the width adds the scroll bar
        ' only when it shows.
        If ScrollBar.Visible Then
            Me.Size = New Size(vGrid.TotalWidth + vGrid.ScrollBarStyle.Width, vGrid.VisibleRows * vGrid.RowHeight)
        Else
            Me.Size = New Size(vGrid.TotalWidth, vGrid.VisibleRows * vGrid.RowHeight)
        End If


#End Region
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "SizeInit")
        End If

#Region "BackImage"
        ' The new image is assigned before the old one is disposed, so DispBox never holds a
        ' disposed image.
        Dim pOldDispImage As Image = DispBox.Image
        DispBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        If pOldDispImage IsNot Nothing Then pOldDispImage.Dispose()
        If vGrid.Base.Image IsNot Nothing Then
            vGrid.Base.Image.Dispose()
        End If

        ' Both layers are recreated at the new size, because DrawGrid copies pixel rectangles from
        ' them at the same coordinates as DispBox.Image.
        vGrid.Base.Image = New Bitmap(Me.Width, Me.Height)

        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "BaseTruns")
        End If

        Helpers.OverlayColorMatrix(vGrid.Background, vGrid.Base.Image, Me.Location, Me.Size, vGrid.Base.Color, vGrid.Base.Alpha)

        If vGrid.Graph.Image IsNot Nothing Then
            vGrid.Graph.Image.Dispose()
        End If
        vGrid.Graph.Image = New Bitmap(Me.Width, Me.Height)
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "GraphTruns")
        End If
        Helpers.OverlayColorMatrix(vGrid.Background, vGrid.Graph.Image, Me.Location, Me.Size, vGrid.Graph.Color, vGrid.Graph.Alpha)

#End Region
        If Not vGrid.IsReadOnly AndAlso vGrid.HasCheckColumn Then
            Dim rowIndex As Integer = 0
            For Each arr As SortableRow In pValues

                ' The first checked row is the first record whose check column text is "1".
                ' SelectedIndex stays -1 when no record matches, or when the grid is read-only or
                ' has no check column.
                If arr.GetText(vGrid.CheckColumn) = "1" Then
                    vGrid.SelectedIndex = rowIndex
                    Exit For
                End If
                rowIndex += 1
            Next
        End If
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "SortInit")
        End If

        ' A newly loaded data set starts unsorted.
        pSortData.ClearSort()
        ' The frame, header and scroll outline go onto the Base layer rather than DispBox, so each
        ' later DrawGrid copy that erases a row also restores its lines.
        Dim G As Graphics = Graphics.FromImage(vGrid.Base.Image)
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "DrawFrame")
        End If

        Call DrawGridFrame(G)
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "DrawHeader")
        End If
        Call DrawHeader(G)
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "DrawScroll")
        End If
        Call DrawScroll(G)
        G.Dispose()
        ' The finished Base layer becomes the starting picture of DispBox.Image before the rows
        ' are painted over it.
        Dim F As Graphics = Graphics.FromImage(DispBox.Image)
        Dim pRect As New Rectangle(0, 0, Me.Width, Me.Height)
        F.DrawImage(vGrid.Base.Image, 0, 0, pRect, GraphicsUnit.Pixel)
        F.Dispose()
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "DrawGrid")
        End If

        ' Paints records from index 0 into the display rows below the header; with one header row
        ' and 21 visible rows the call is DrawGrid(1, 20, 0), which paints 20 records.
        Call DrawGrid(vGrid.HeaderRows, vGrid.VisibleRows - vGrid.HeaderRows, 0)
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Draws one cell's text centred vertically in pRectf and aligned horizontally by T_Align, in
    ''' the control's font family at CellFontSize. The font, brush and format are created and
    ''' disposed on every call.
    ''' </summary>
    Private Sub DrawGridRectangle(ByRef pG As System.Drawing.Graphics, ByRef pRectf As System.Drawing.RectangleF,
                                 ByVal pStr As String, ByVal Color As Color, ByRef T_Align As System.Drawing.StringAlignment)
        Dim f As New Font(Font.Name, vGrid.CellFontSize)
        Dim b As New SolidBrush(Color)
        Dim pStrFormat As New StringFormat
        pStrFormat.Alignment = T_Align
        pStrFormat.LineAlignment = StringAlignment.Center
        pG.DrawString(pStr, f, b, pRectf, pStrFormat) '文字入れ
        f.Dispose()
        b.Dispose()
        pStrFormat.Dispose()
    End Sub

#Region "scroll"


    ''' <summary>
    ''' Copies the Base layer over the target area first to erase the earlier state, then draws the
    ''' lower half of Sjis_Pic centred in pRect. DrawGridGraph does the same with the upper half,
    ''' and check cells use the upper half for text "0" and the lower half otherwise.
    ''' </summary>
    Private Sub DrawGridPic(ByRef pG As System.Drawing.Graphics, ByRef Sjis_Pic As System.Drawing.Bitmap,
                           ByRef pRect As System.Drawing.Rectangle)
        Dim P_Rect As Rectangle
        ' A 58 x 18 cell and a 20 x 24 picture give a 20 x 12 area at left + 19 and top + 3.
        P_Rect = New Rectangle(CInt(pRect.Left + Fix((pRect.Width - Sjis_Pic.Width) / 2)),
                               CInt(pRect.Top + Fix((pRect.Height - Sjis_Pic.Height \ 2) / 2)),
                               Sjis_Pic.Width, Sjis_Pic.Height \ 2)
        pG.DrawImage(vGrid.Base.Image, P_Rect.Left, P_Rect.Top, P_Rect, GraphicsUnit.Pixel)
        Dim N_Rect As New Rectangle(0, CInt(Fix(Sjis_Pic.Height / 2)), Sjis_Pic.Width, CInt(Fix(Sjis_Pic.Height / 2)))
        pG.DrawImage(Sjis_Pic, P_Rect.Left, P_Rect.Top, N_Rect, GraphicsUnit.Pixel)
    End Sub
    Private Sub DrawGridGraph(ByRef pG As System.Drawing.Graphics, ByRef Sjis_Pic As System.Drawing.Bitmap,
                          ByRef pRect As System.Drawing.Rectangle)
        Dim P_Rect As Rectangle
        P_Rect = New Rectangle(CInt(pRect.Left + Fix((pRect.Width - Sjis_Pic.Width) / 2)),
                               CInt(pRect.Top + Fix((pRect.Height - Sjis_Pic.Height \ 2) / 2)),
                               Sjis_Pic.Width, CInt(Fix(Sjis_Pic.Height / 2)))
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "RectLeft=" & P_Rect.Left & " RectTop=" & P_Rect.Top & " RectWidth=" &
            P_Rect.Width & " RectHeight=" & P_Rect.Height)
            Globals.Files.AppendText(pDebugLogFile, "BaseImage=" & IsNothing(vGrid.Base.Image))
        End If
        pG.DrawImage(vGrid.Base.Image, P_Rect.Left, P_Rect.Top, P_Rect, GraphicsUnit.Pixel)

        ' The source starts at y 0, the upper half, which is used for unchecked cells.
        Dim N_Rect As New Rectangle(0, 0, Sjis_Pic.Width, Sjis_Pic.Height \ 2)
        If rDebug Then
            Globals.Files.AppendText(pDebugLogFile, "ImageRectLeft=" & N_Rect.Left & " ImageRectTop=" & N_Rect.Top & " ImageRectWidth=" &
            N_Rect.Width & " ImageRectHeight=" & N_Rect.Height)
            Globals.Files.AppendText(pDebugLogFile, "pImage=" & IsNothing(Sjis_Pic))
        End If
        pG.DrawImage(Sjis_Pic, P_Rect.Left, P_Rect.Top, N_Rect, GraphicsUnit.Pixel)
    End Sub


    ''' <summary>
    ''' DataLeft is the first display row to paint, counted from the top of the control including
    ''' the header. DataRight - DataLeft + 1 rows are painted, taking records from index FirstRow
    ''' onward. A single row is repainted by passing the same display row twice, as DataItem and the
    ''' hover code do.
    ''' </summary>
    Private Sub DrawGrid(ByVal DataLeft As Integer, ByVal DataRight As Integer, ByVal FirstRow As Integer)
        Dim pRect, SrcRect As Rectangle
        Dim TextRect As RectangleF
        ' Out-of-range requests are ignored.
        If DataLeft < 0 Then Exit Sub
        If DataRight > vGrid.VisibleRows Then Exit Sub
        Dim G As Graphics = Graphics.FromImage(DispBox.Image)

#Region "Inside"

        ' The Base layer is copied over the row strip first, erasing old text, bars, pictures and
        ' the hover outline.
        Dim pBMP = New Rectangle(0, DataLeft * vGrid.RowHeight, vGrid.TotalWidth, (DataRight - DataLeft + 1) * vGrid.RowHeight)
        G.DrawImage(vGrid.Base.Image, 0, DataLeft * vGrid.RowHeight, pBMP, GraphicsUnit.Pixel)

        Dim DisplayRows As Integer = 0
        Dim pColor As Color
        Dim tSize, gHigh, LeftMargin, TopMar As Integer
        Dim DisplayCols As Integer = 0


#Region "Loop"

        ' Records before FirstRow are skipped by counting DisplayRows. DisplayCols counts the rows
        ' drawn so far, and the loop ends once it passes DataRight - DataLeft.
        For Each Record As SortableRow In pValues
            Dim DestRect As Rectangle
            If DisplayRows >= FirstRow AndAlso DisplayCols <= DataRight - DataLeft Then 'FromRecord / ToRecord
                For hdCol As Integer = 0 To vGrid.LastColumn

#Region "Bit"

                    Dim cFrame = CType(pWndows("header" & (hdCol + 1)), ColumnHeader)
                    ' The display row is DataLeft + DisplayCols; HeaderRows is subtracted here
                    ' because GridCellRectangle adds it back.
                    DestRect = GridCellRectangle(DataLeft + DisplayCols - vGrid.HeaderRows, hdCol)

                    ' The first Select draws any check image, picture or bar, and the second draws
                    ' text over it, so Numeric cells show both a bar and text.
                    Select Case cFrame.Kind
                        Case ColumnHeader.HeaderKind.Caption 'チェックモード
                            If rDebug Then
                                Globals.Files.AppendText(pDebugLogFile, "GridCheck")
                            End If
                            If Record.GetText(hdCol) = "0" Then
                                DrawGridGraph(G, cFrame.GetImage(), DestRect)
                            Else
                                DrawGridPic(G, cFrame.GetImage(), DestRect)
                            End If

                        Case ColumnHeader.HeaderKind.Picture 'イメージモード
                            If rDebug Then
                                Globals.Files.AppendText(pDebugLogFile, "GridImage")
                            End If

#Region "Zoom"
                            ' The picture is a vertical strip of equally tall frames, MaxWidth of
                            ' them, and the value Record(hdCol) picks the frame. An image 200 px
                            ' high with MaxWidth 10 gives 20 px frames, and value 3 starts at y
                            ' 60.
                            gHigh = CInt(cFrame.GetImage().Height / cFrame.MaxWidth)
                            SrcRect.Location = New Point(0, gHigh * Record(hdCol))
                            SrcRect.Size = New Size(cFrame.GetImage().Width, gHigh)

#End Region

                            ' The frame is centred vertically but pinned to the cell top when it
                            ' is taller than the cell.
                            TopMar = CInt((DestRect.Height - gHigh) / 2)
                            If TopMar < 0 Then TopMar = 0

                            ' Near aligns left, Center centres the frame but never starts it left
                            ' of the cell, and any other alignment aligns right.
                            If cFrame.Alignment = StringAlignment.Near Then
                                LeftMargin = DestRect.Left
                            ElseIf cFrame.Alignment = StringAlignment.Center Then
                                LeftMargin = CInt(DestRect.Left + (DestRect.Width - cFrame.GetImage().Width) / 2)
                                If LeftMargin < DestRect.Left Then LeftMargin = DestRect.Left

                            Else
                                LeftMargin = DestRect.Left + DestRect.Width - cFrame.GetImage().Width
                            End If
                            G.DrawImage(cFrame.GetImage(), LeftMargin, DestRect.Top + TopMar, SrcRect, GraphicsUnit.Pixel)

                        Case ColumnHeader.HeaderKind.Numeric 'グラフモード
                            If rDebug Then
                                Globals.Files.AppendText(pDebugLogFile, "GridGraph")
                            End If
                            pRect.Location = DestRect.Location

#Region "getWidth"

                            ' The bar width is the cell width scaled by value / (MaxWidth -
                            ' Offset), clamped to 0 through the cell width. A width of 100, value
                            ' 30, MaxWidth 60 and Offset 0 give a 50 px bar.
                            tSize = CInt(DestRect.Width * Record(hdCol) / (cFrame.MaxWidth - cFrame.Offset))
                            If tSize > DestRect.Width Then
                                tSize = DestRect.Width

                            ElseIf tSize < 0 Then
                                tSize = 0
                            End If

#End Region
                            pRect.Size = New Size(tSize, DestRect.Height)
                            ' The bar is a strip of the Graph layer taken at the same coordinates
                            ' as the cell.
                            G.DrawImage(vGrid.Graph.Image, pRect.Left, pRect.Top, pRect, GraphicsUnit.Pixel)

                    End Select
                    Select Case cFrame.Kind
                        Case ColumnHeader.HeaderKind.Text, ColumnHeader.HeaderKind.Numeric
                            If rDebug Then
                                Globals.Files.AppendText(pDebugLogFile, ("GridText=" & Record.GetText(hdCol)))
                            End If
                            ' Empty text draws nothing, and Continue For moves on to the next
                            ' column.
                            If Record.GetText(hdCol) = "" Then Continue For
                            TextRect = DestRect
                            ' GetAlternate "0" selects the default cell color; any other value is
                            ' read as a hex color after a "#" prefix.
                            If Record.GetAlternate(hdCol) = "0" Then
                                pColor = vGrid.CellTextColor
                            Else
                                If rDebug Then
                                    Globals.Files.AppendText(pDebugLogFile, "ColorTranslator=" & Record.GetAlternate(hdCol))
                                End If

                                pColor = ColorTranslator.FromHtml("#" & Record.GetAlternate(hdCol))
                            End If
                            DrawGridRectangle(G, TextRect, Record.GetText(hdCol), pColor, cFrame.CaptionAlignment)
                        Case ColumnHeader.HeaderKind.Picture
                            ' Picture text uses the space beside the frame: right of it for Near,
                            ' left of it for Far, and the whole cell for Center. SrcRect.Width is
                            ' the picture width set above.
                            If Record.GetText(hdCol) <> "" Then

                                If cFrame.Alignment = StringAlignment.Center Then
                                    TextRect = DestRect
                                ElseIf cFrame.Alignment = StringAlignment.Near Then
                                    TextRect.Location = New Point(DestRect.Left + SrcRect.Width, DestRect.Top)
                                    TextRect.Size = New Size(DestRect.Width - SrcRect.Width, DestRect.Height)
                                ElseIf cFrame.Alignment = StringAlignment.Far Then
                                    TextRect.Location = New Point(DestRect.Left, DestRect.Top)
                                    TextRect.Size = New Size(DestRect.Width - SrcRect.Width, DestRect.Height)
                                End If

                                If Record.GetAlternate(hdCol) = "0" Then
                                    pColor = vGrid.CellTextColor
                                Else
                                    pColor = ColorTranslator.FromHtml("#" & Record.GetAlternate(hdCol))
                                End If
                                DrawGridRectangle(G, TextRect, Record.GetText(hdCol), pColor, cFrame.CaptionAlignment)

                            End If
                    End Select

#End Region

                Next

                DisplayCols += 1
            ElseIf DisplayCols > DataRight - DataLeft Then
                Exit For
            End If
            DisplayRows += 1
        Next

#End Region

        ' Refresh makes the changed DispBox.Image appear at once.
        DispBox.Refresh()
        G.Dispose()
#End Region
    End Sub


    ''' <summary>
    ''' Draws the track outline onto G, then sizes and places the thumb in DispBox coordinates;
    ''' nothing happens while the scroll bar is hidden.
    ''' </summary>
    Private Sub DrawScroll(ByRef G As System.Drawing.Graphics)
        If Not ScrollBar.Visible Then Exit Sub
        Dim pen As New Pen(vGrid.ScrollBarStyle.Color, vGrid.ScrollBarStyle.Border)
        Dim rect As New Rectangle(vGrid.TotalWidth, vGrid.HeaderRows * vGrid.RowHeight,
        vGrid.ScrollBarStyle.Width - 1, (vGrid.VisibleRows - vGrid.HeaderRows) * vGrid.RowHeight - 1)
        G.DrawRectangle(pen, rect)
        pen.Dispose()
        Dim pScrollBarHeight As Single
        ' The fraction of records on screen. The thumb height is the track height times this
        ' fraction, but at least 10 px.
        pScrollBarHeight = (vGrid.VisibleRows - vGrid.HeaderRows) / (vGrid.LastRowIndex + 1)
        With ScrollBar
            Dim ScrBuff As Bitmap, ScrGraphics As Graphics
            Dim ScrRect As Rectangle
            .Location = New Point(vGrid.TotalWidth + vGrid.ScrollBarStyle.Border, vGrid.HeaderRows * vGrid.RowHeight + vGrid.ScrollBarStyle.Border)

            If rect.Height * pScrollBarHeight < 10 Then

                .Size = New Size(vGrid.ScrollBarStyle.Width - vGrid.ScrollBarStyle.Border * 2, 10)

                vGrid.ScrollRatio = (rect.Height - .Height) / (vGrid.LastRowIndex - 2)

            Else
                .Size = New Size(vGrid.ScrollBarStyle.Width - vGrid.ScrollBarStyle.Border * 2,
                                 CInt(rect.Height * pScrollBarHeight))
                ' With 100 records and 20 data rows of 20 px, the track is 399 px, the thumb is
                ' CInt(79.8) = 80 px, and ScrollRatio is 319 / 81, about 3.94 px per row.
                vGrid.ScrollRatio = (rect.Height - .Height) / (vGrid.LastRowIndex + 1 - (vGrid.VisibleRows - vGrid.HeaderRows) + 1)
            End If
#Region "ScrollBarFrame"
            ' Without an image the thumb is a plain BackColor block. With an image, a top-left
            ' region the size of the thumb is copied into a new bitmap, and the old thumb bitmap
            ' is disposed only after the new one is assigned.
            If vGrid.ScrollBarState.Image Is Nothing Then
                ScrollBar.BackColor = vGrid.ScrollBarState.BackColor
            Else
                Dim pOldScrImage As Image = ScrollBar.Image
                ScrBuff = New Bitmap(ScrollBar.Width, ScrollBar.Height)
                ScrollBar.Image = ScrBuff
                If pOldScrImage IsNot Nothing Then pOldScrImage.Dispose()
                ScrGraphics = Graphics.FromImage(ScrollBar.Image)
                ScrRect = New Rectangle(0, 0, ScrollBar.Width, ScrollBar.Height)
                ScrGraphics.DrawImage(vGrid.ScrollBarState.Image, 0, 0, ScrRect, GraphicsUnit.Pixel)
                ScrGraphics.Dispose()
            End If
#End Region
            ' TrackHeight and Top give the thumb's range for the wheel and drag handlers; the
            ' thumb's lowest position is Top + TrackHeight - thumb height.
            vGrid.ScrollBarStyle.TrackHeight = (vGrid.VisibleRows - vGrid.HeaderRows) * vGrid.RowHeight - vGrid.ScrollBarStyle.Border * 2
            vGrid.ScrollBarStyle.Top = vGrid.HeaderRows * vGrid.RowHeight + vGrid.ScrollBarStyle.Border
            .Refresh()
        End With


    End Sub

    ''' <summary>
    ''' Draws the single header row as a bevel: light lines along the top and at each column's left
    ''' edge, dark lines at each column's bottom and right edge, and each caption centred in its
    ''' column. Nothing is drawn when there are no header rows.
    ''' </summary>
    Private Sub DrawHeader(ByRef G As System.Drawing.Graphics)
        If vGrid.HeaderRows = 0 Then Exit Sub
        Dim Lpen As New Pen(vGrid.Lines.LightColor, vGrid.Lines.Width)
        Dim Lpen2 As New Pen(vGrid.Lines.DarkColor, vGrid.Lines.Width)
        Dim Lf As New Font(Font.Name, vGrid.HeaderFontSize)
        Dim Lb As New SolidBrush(vGrid.HeaderTextColor)
        Dim pDataText As New RectangleF
        Dim Lsf As New StringFormat
        Lsf.Alignment = StringAlignment.Center
        Lsf.LineAlignment = StringAlignment.Center
        G.DrawLine(Lpen, 0, 0, vGrid.TotalWidth - 1, 0)
        For L As Integer = 0 To vGrid.LastColumn
            G.DrawLine(Lpen, vGrid.ColumnLefts(L), 0, vGrid.ColumnLefts(L), vGrid.RowHeight)
        Next
        For L As Integer = 0 To vGrid.LastColumn
            Dim pHeader As ColumnHeader = CType(pWndows("header" & (L + 1)), ColumnHeader)
            G.DrawLine(Lpen2, vGrid.ColumnLefts(L) + 1, vGrid.RowHeight - 1, vGrid.ColumnLefts(L) + pHeader.Width - 1, vGrid.RowHeight - 1)
            G.DrawLine(Lpen2, vGrid.ColumnLefts(L) + pHeader.Width - 1, 0, vGrid.ColumnLefts(L) + pHeader.Width - 1, vGrid.RowHeight - 1)
            pDataText.Location = New Point(vGrid.ColumnLefts(L) + 1, 1)
            pDataText.Size = New Size(pHeader.Width - 1, vGrid.RowHeight - 1)
            G.DrawString(pHeader.Caption, Lf, Lb, pDataText, Lsf)
        Next
        Lf.Dispose()
        Lb.Dispose()
        Lsf.Dispose()
        Lpen.Dispose()
        Lpen2.Dispose()
    End Sub

    ''' <summary>
    ''' Draws light lines along each row boundary from the header down and at each column's left
    ''' edge, then dark lines on the bottom and right inner edge of each cell, matching the header
    ''' bevel.
    ''' </summary>
    Private Sub DrawGridFrame(ByRef G As System.Drawing.Graphics)
        If vGrid.Lines.Width = 0 Then Exit Sub
        Dim Lpen As New Pen(vGrid.Lines.LightColor, vGrid.Lines.Width)
        Dim Lpen2 As New Pen(vGrid.Lines.DarkColor, vGrid.Lines.Width)

        For L As Integer = vGrid.HeaderRows To vGrid.VisibleRows
            G.DrawLine(Lpen, 0, vGrid.RowHeight * L, vGrid.TotalWidth, vGrid.RowHeight * L)
        Next
        For L As Integer = 0 To vGrid.LastColumn
            G.DrawLine(Lpen, vGrid.ColumnLefts(L), 0, vGrid.ColumnLefts(L), vGrid.RowHeight * vGrid.VisibleRows)
        Next
        For Row As Integer = vGrid.HeaderRows To vGrid.VisibleRows
            For Col As Integer = 0 To vGrid.LastColumn
                Dim pHeader As ColumnHeader = CType(pWndows("header" & (Col + 1)), ColumnHeader)
                G.DrawLine(Lpen2, vGrid.ColumnLefts(Col) + 1, (Row + 1) * vGrid.RowHeight - 1, vGrid.ColumnLefts(Col) +
                         pHeader.Width - 1, (Row + 1) * vGrid.RowHeight - 1)
                G.DrawLine(Lpen2, vGrid.ColumnLefts(Col) + pHeader.Width - 1, (Row * vGrid.RowHeight), vGrid.ColumnLefts(Col) +
                         pHeader.Width - 1, (Row + 1) * vGrid.RowHeight - 1)
            Next
        Next
        Lpen.Dispose()
        Lpen2.Dispose()
    End Sub
#End Region

#End Region

#Region "Editor_Control"
    ''' <summary>
    ''' Returns -1 when no record is checked, and always -1 in read-only mode, where no selection is
    ''' kept.
    ''' </summary>
    Public ReadOnly Property SelectedIndex() As Integer
        Get
            Return vGrid.SelectedIndex
        End Get
    End Property
    Public ReadOnly Property LastRowIndex() As Integer
        Get
            Return vGrid.LastRowIndex
        End Get
    End Property
    ''' <summary>
    ''' Default property indexed by record index and column. The getter returns "" when the read
    ''' fails, and the setter catches any exception, so a bad index changes nothing.
    ''' </summary>
    Default Public Property DataItem(ByVal SlctRow As Integer, ByVal Cols As Integer) As String
        Set(ByVal value As String)
            Try
                Dim rArray As SortableRow = CType(pValues(SlctRow), SortableRow)
                rArray.SetText(Cols, value)
#Region "DrawGrid"
                ' Only a record between TopRow and TopRow plus the data rows is repainted. Its
                ' display row is SlctRow - TopRow + HeaderRows, so record 12 with TopRow 10 and
                ' one header row goes to display row 3.
                If SlctRow >= vGrid.TopRow AndAlso SlctRow <= vGrid.TopRow + (vGrid.VisibleRows - vGrid.HeaderRows) Then
                    DrawGrid(SlctRow - vGrid.TopRow + vGrid.HeaderRows, SlctRow - vGrid.TopRow + vGrid.HeaderRows, SlctRow)
                End If
#End Region


            Catch ex As Exception

            End Try

        End Set
        Get
            Try
                Dim rArray As SortableRow = CType(pValues(SlctRow), SortableRow)
                Return rArray.GetText(Cols)
            Catch ex As Exception
                Return ""
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Finds the column from the first header whose Caption equals HeaderName, using ColumnIndex -
    ''' 1; when no header matches, Cols keeps its default 0. A failed read returns "".
    ''' </summary>
    Public Function GetCellText(ByVal SlctRow As Integer, ByVal HeaderName As String) As String
        Dim Cols As Integer
        For Each rWndows As ColumnHeader In pWndows
            If rWndows.Caption = HeaderName Then
                Cols = rWndows.ColumnIndex - 1
                Exit For
            End If

        Next
        Try
            Dim rArray As SortableRow = CType(pValues(SlctRow), SortableRow)
            GetCellText = rArray.GetText(Cols)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Any check text other than "0" counts as checked, and a failed read returns False.
    ''' </summary>
    Public Function IsRowChecked(ByVal SlctRow As Integer) As Boolean
        Try
            Dim rArray As SortableRow = CType(pValues(SlctRow), SortableRow)
            If rArray.GetText(vGrid.CheckColumn) = "0" Then
                IsRowChecked = False
                Exit Function
            Else
                IsRowChecked = True
            End If
        Catch ex As Exception
            IsRowChecked = False
        End Try
    End Function
    ''' <summary>
    ''' In editable mode the row acts as a single choice: the previous check is cleared and
    ''' repainted, and choosing the already-selected row clears SelectedIndex. In read-only mode
    ''' only this row's text is set from value.
    ''' </summary>
    Public Sub SetRowChecked(ByVal SlctRow As Integer, ByVal value As Boolean)
        Dim targetRow As SortableRow = CType(pValues(SlctRow), SortableRow)
        Dim pHeader As ColumnHeader
        Dim G As Graphics = Graphics.FromImage(DispBox.Image)
        pHeader = CType(pWndows("header" & (vGrid.CheckColumn + 1)), ColumnHeader)
        Dim ClickImageRect As Rectangle
        If vGrid.IsReadOnly = False Then
            If vGrid.SelectedIndex <> -1 Then
                CType(pValues(vGrid.SelectedIndex), SortableRow).SetText(vGrid.CheckColumn, "0")
            End If
            ' The previous row's cell is repainted unchecked only when it is on screen; with
            ' SelectedIndex -1 this test fails for any TopRow of 0 or more.
            If vGrid.SelectedIndex >= vGrid.TopRow AndAlso vGrid.SelectedIndex <= (vGrid.TopRow + (vGrid.VisibleRows - vGrid.HeaderRows)) Then
                ClickImageRect = GridCellRectangle(vGrid.SelectedIndex - vGrid.TopRow, vGrid.CheckColumn)
                DrawGridGraph(G, pHeader.GetImage(), ClickImageRect)
            End If
            If vGrid.SelectedIndex = SlctRow Then
                vGrid.SelectedIndex = -1
            Else
                targetRow.SetText(vGrid.CheckColumn, "1")
                vGrid.SelectedIndex = SlctRow
            End If

        Else

            If value = True Then
                targetRow.SetText(vGrid.CheckColumn, "1")
            Else
                targetRow.SetText(vGrid.CheckColumn, "0")
            End If

        End If
        ' The target cell is drawn from value, not from the toggled selection state.
        If SlctRow >= vGrid.TopRow AndAlso SlctRow <= (vGrid.TopRow + (vGrid.VisibleRows - vGrid.HeaderRows)) Then
            ClickImageRect = GridCellRectangle(SlctRow - vGrid.TopRow, vGrid.CheckColumn)
            If value = True Then
                DrawGridPic(G, pHeader.GetImage(), ClickImageRect)
            Else
                DrawGridGraph(G, pHeader.GetImage(), ClickImageRect)
            End If
        End If
        G.Dispose()
        DispBox.Refresh()

    End Sub

    ''' <summary>
    ''' Stores only the check text of a row, "1" for checked and "0" otherwise. The caller draws the
    ''' cell and keeps SelectedIndex.
    ''' </summary>
    Private Sub LibStatus(ByVal vPly As Integer, ByVal value As Boolean)
        Dim rArray As SortableRow = CType(pValues(vPly), SortableRow)
        If value = True Then
            rArray.SetText(vGrid.CheckColumn, "1")
        Else
            rArray.SetText(vGrid.CheckColumn, "0")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same test as IsRowChecked; in read-only mode the click handler uses it to flip a
    ''' row's check.
    ''' </summary>
    Private Function AnmostIsMouseEnabled(ByRef vPly As Integer) As Boolean
        Try
            Dim rArray As SortableRow = CType(pValues(vPly), SortableRow)
            If rArray.GetText(vGrid.CheckColumn) = "0" Then
                AnmostIsMouseEnabled = False
            Else
                AnmostIsMouseEnabled = True
            End If
        Catch ex As Exception
            AnmostIsMouseEnabled = False
        End Try
    End Function

    ''' <summary>
    ''' Moves the hover outline. It repaints the previously outlined record to erase its outline,
    ''' draws a 2 px aqua rectangle around display row OnMarking, then stores the new record index
    ''' from MouseRow, so MouseRow must be set before the call. With MouseRow 3, TopRow 10 and one
    ''' header row, HighlightRow becomes 12.
    ''' </summary>
    Private Sub DrawGrid(ByVal OnMarking As Integer)
        If vGrid.HighlightRow <> -1 AndAlso vGrid.HighlightRow <= vGrid.TopRow + (vGrid.VisibleRows - vGrid.HeaderRows) Then
            DrawGrid(vGrid.HighlightRow - vGrid.TopRow + vGrid.HeaderRows, vGrid.HighlightRow - vGrid.TopRow + vGrid.HeaderRows, vGrid.HighlightRow)
        End If
        Dim G As Graphics = Graphics.FromImage(DispBox.Image)
        Dim pen As New Pen(Brushes.Aqua, 2)
        G.DrawRectangle(pen, vGrid.Lines.Width, OnMarking * vGrid.RowHeight + vGrid.Lines.Width, vGrid.TotalWidth - 2, vGrid.RowHeight - 2)
        pen.Dispose()
        G.Dispose()
        vGrid.HighlightRow = vGrid.MouseRow + vGrid.TopRow - vGrid.HeaderRows
        DispBox.Refresh()
    End Sub

#Region "ControlMouseAction"
    ''' <summary>
    ''' Acts on MouseRow, MouseColumn, MouseX and MouseDataRow as left by the last MouseMove, so the
    ''' click applies to the row last hovered.
    ''' </summary>
    Private Sub DispBox_Click(ByVal sender As Object, ByVal ex As EventArgs) Handles DispBox.Click
        Dim K As Integer = 0
        Dim DataSort As RowComparer
        Dim pOnMouse As ColumnHeader
        Dim G As Graphics
        Dim ImageRect As Rectangle

#Region "SortNext"
        ' A click on the single header row within the columns sorts by that column. When sorting
        ' is off the click does nothing, and a header click never raises SelectRow.
        If vGrid.MouseRow = 0 AndAlso vGrid.HeaderRows = 1 AndAlso vGrid.MouseX < vGrid.TotalWidth Then
            If Not vGrid.SortEnabled Then Exit Sub
            pSortData.ToggleSort(vGrid.MouseColumn)
            DataSort = New RowComparer(pSortData)
            ' Sorting reorders the shared pValues in place, and the visible rows are then
            ' repainted from TopRow.
            pValues.Sort(DataSort)
            Call DrawGrid(vGrid.HeaderRows, vGrid.VisibleRows - vGrid.HeaderRows, vGrid.TopRow)
            ' The checked record may have moved, so its new index is found by its "1" text, stored
            ' in SelectedIndex and reported through RowChecked.
            If vGrid.HasCheckColumn AndAlso Not vGrid.IsReadOnly AndAlso vGrid.SelectedIndex <> -1 Then
                K = 0
                For Each Record As SortableRow In pValues
                    If Record.GetText(vGrid.CheckColumn) = "1" Then
                        RaiseEvent RowChecked(K)
                        vGrid.SelectedIndex = K
                        Exit For
                    End If
                    K += 1
                Next
            End If


        Else
#End Region


            ' Clicks at or right of TotalWidth land on the scroll bar area and are ignored.
            If vGrid.HasCheckColumn AndAlso vGrid.MouseX < vGrid.TotalWidth Then
                G = Graphics.FromImage(DispBox.Image)
                pOnMouse = CType(pWndows("header" & (vGrid.CheckColumn + 1)), ColumnHeader)

                If Not vGrid.IsReadOnly Then
                    If vGrid.SelectedIndex <> -1 Then
                        LibStatus(vGrid.SelectedIndex, False)
                    End If
                    ' The old checked cell is repainted only when it is on screen.
                    If vGrid.SelectedIndex >= vGrid.TopRow AndAlso vGrid.SelectedIndex <= (vGrid.TopRow + (vGrid.VisibleRows - vGrid.HeaderRows)) Then

                        ImageRect = GridCellRectangle(vGrid.SelectedIndex - vGrid.TopRow, vGrid.CheckColumn)
                        DrawGridGraph(G, pOnMouse.GetImage(), ImageRect)

                    End If
                    ' Clicking the checked row again leaves no row checked; clicking any other row
                    ' makes it the single checked row.
                    If vGrid.SelectedIndex = vGrid.MouseDataRow Then
                        vGrid.SelectedIndex = -1
                    Else
                        LibStatus(vGrid.MouseDataRow, True)
                        ' MouseRow is a display row, so HeaderRows is subtracted to get the data
                        ' row that GridCellRectangle expects.
                        ImageRect = GridCellRectangle(vGrid.MouseRow - vGrid.HeaderRows, vGrid.CheckColumn)
                        DrawGridPic(G, pOnMouse.GetImage(), ImageRect)
                        vGrid.SelectedIndex = vGrid.MouseDataRow
                    End If

                Else
                    ' In read-only mode only the clicked row's check is flipped, and other rows
                    ' are untouched.
                    ImageRect = GridCellRectangle(vGrid.MouseRow - vGrid.HeaderRows, vGrid.CheckColumn)
                    If AnmostIsMouseEnabled(vGrid.MouseDataRow) = False Then
                        LibStatus(vGrid.MouseDataRow, True)
                        DrawGridPic(G, pOnMouse.GetImage(), ImageRect)
                    Else
                        LibStatus(vGrid.MouseDataRow, False)
                        DrawGridGraph(G, pOnMouse.GetImage(), ImageRect)
                    End If
                End If

                G.Dispose()
                DispBox.Refresh()
                ' SelectRow reports the record index and column after the check update.
                RaiseEvent SelectRow(vGrid.MouseDataRow, vGrid.MouseColumn)
            ElseIf vGrid.MouseX < vGrid.TotalWidth Then
                RaiseEvent SelectRow(vGrid.MouseDataRow, vGrid.MouseColumn)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Erases the hover outline. MouseLeft is raised only when a data row was hovered (MouseRow
    ''' &gt; 0), and then all hover state is cleared.
    ''' </summary>
    Private Sub DispBox_MouseLeave(ByVal sender As Object, ByVal ex As EventArgs) Handles DispBox.MouseLeave
        If vGrid.HighlightRow >= 0 Then
            DrawGrid(vGrid.HighlightRow - vGrid.TopRow + vGrid.HeaderRows, vGrid.HighlightRow - vGrid.TopRow + vGrid.HeaderRows, vGrid.HighlightRow)

        End If
        If vGrid.MouseRow > 0 Then RaiseEvent MouseLeft()
        vGrid.MouseRow = -1
        vGrid.HighlightRow = -1
        vGrid.MouseInGrid = False
    End Sub
    Private Sub DispBox_MouseMove(ByVal sender As Object, ByVal ex As MouseEventArgs) Handles DispBox.MouseMove
        ' MouseInGrid is True only over the data rows left of the scroll bar; elsewhere the
        ' outline is erased and hover state is cleared, as in MouseLeave.
        If ex.X >= 0 AndAlso ex.X < vGrid.TotalWidth AndAlso ex.Y >= (vGrid.HeaderRows * vGrid.RowHeight) AndAlso _
                ex.Y < Me.Height Then
            vGrid.MouseInGrid = True
        Else
            If vGrid.HighlightRow <> -1 AndAlso vGrid.HighlightRow <= vGrid.TopRow + (vGrid.VisibleRows - vGrid.HeaderRows) Then
                DrawGrid(vGrid.HighlightRow - vGrid.TopRow + vGrid.HeaderRows, vGrid.HighlightRow - vGrid.TopRow + vGrid.HeaderRows, vGrid.HighlightRow)
            End If
            If vGrid.MouseRow > 0 Then RaiseEvent MouseLeft()
            vGrid.MouseRow = -1
            vGrid.HighlightRow = -1
            vGrid.MouseInGrid = False
        End If
        If Me.Visible Then
            ' DispBox takes focus so that wheel events reach its MouseWheel handler.
            DispBox.Focus()
        End If

        Dim c As Integer
        vGrid.MouseX = ex.X
        If vGrid.LastColumn > 0 Then

            ' The column is one less than the first c whose left edge ColumnLefts(c) lies right of
            ' the pointer. With edges 0, 50 and 130, an X of 60 gives column 1, and past the last
            ' edge gives LastColumn.
            For c = 1 To vGrid.LastColumn
                If ex.X < vGrid.ColumnLefts(c) Then
                    vGrid.MouseColumn = c - 1
                    Exit For
                ElseIf c = vGrid.LastColumn Then
                    vGrid.MouseColumn = c

                End If

            Next
        Else
            vGrid.MouseColumn = 0
        End If
        ' Integer division gives the display row, so Y 45 with 20 px rows is row 2.
        Dim RowX As Integer = Fix(ex.Y \ vGrid.RowHeight)

        If RowX = 0 AndAlso vGrid.HeaderRows = 1 Then
            vGrid.MouseRow = RowX
            vGrid.MouseDataRow = vGrid.MouseRow
        Else
            If ex.X < 0 OrElse ex.X > Me.Width Then
                vGrid.MouseRow = -1
                vGrid.MouseDataRow = -1

            Else
                If ex.X > vGrid.TotalWidth AndAlso ex.Y > (vGrid.TotalWidth + vGrid.ScrollBarStyle.Width) Then

                    vGrid.MouseRow = -1
                    vGrid.MouseDataRow = -1
                Else


                    If ex.Y < 0 OrElse ex.Y >= Me.Height Then

                        vGrid.MouseRow = -1
                        vGrid.MouseDataRow = -1
                    Else
                        ' Staying in the same row returns early, so each row change repaints the
                        ' outline and raises MouseRowChanged only once.
                        If RowX = vGrid.MouseRow Then
                            Exit Sub

                        End If


                        If vGrid.HeaderRows = 1 AndAlso RowX <> -1 AndAlso ex.X < vGrid.TotalWidth Then

                            vGrid.MouseRow = RowX
                            DrawGrid(vGrid.MouseRow)
                            ' The record index is the display row + TopRow - HeaderRows, so row 3
                            ' with TopRow 10 is record 12.
                            vGrid.MouseDataRow = vGrid.MouseRow + vGrid.TopRow - vGrid.HeaderRows
                            RaiseEvent MouseRowChanged(vGrid.MouseDataRow, vGrid.MouseColumn)

                        ElseIf vGrid.HeaderRows = 0 AndAlso RowX <> -1 AndAlso ex.X < vGrid.TotalWidth Then
                            vGrid.MouseRow = RowX
                            DrawGrid(vGrid.MouseRow)

                            vGrid.MouseDataRow = vGrid.MouseRow + vGrid.TopRow
                            RaiseEvent MouseRowChanged(vGrid.MouseDataRow, vGrid.MouseColumn)
                        End If
                    End If
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Scrolls only when the pointer is over the data rows, no drag is active and the scroll bar is
    ''' visible. A negative Delta scrolls down by StepRows, and a positive one scrolls up.
    ''' </summary>
    Private Sub DispBox_MouseWheel(ByVal sender As System.Object, ByVal ex As System.Windows.Forms.MouseEventArgs) Handles DispBox.MouseWheel
        If vGrid.MouseInGrid Then
            If vGrid.ScrollBarState.Dragging Then Exit Sub
            If ScrollBar.Visible Then

                If ex.Delta < 0 Then
                    ' The largest TopRow is the record count minus the data rows, so 100 records
                    ' and 20 data rows give 80. A step that would reach or pass it clamps there
                    ' and puts the thumb at the bottom of the track.
                    If vGrid.TopRow = vGrid.LastRowIndex + 1 - (vGrid.VisibleRows - vGrid.HeaderRows) Then Exit Sub
                    If vGrid.LastRowIndex + 1 <= vGrid.VisibleRows - vGrid.HeaderRows + vGrid.TopRow + vGrid.ScrollBarStyle.StepRows Then
                        vGrid.TopRow = vGrid.LastRowIndex + 1 - (vGrid.VisibleRows - vGrid.HeaderRows)
                        ScrollBar.Location = New Point(ScrollBar.Left, vGrid.ScrollBarStyle.TrackHeight - ScrollBar.Height + vGrid.ScrollBarStyle.Top)

                    Else
                        vGrid.TopRow += vGrid.ScrollBarStyle.StepRows
                        ' The thumb Y is Top + ScrollRatio * (TopRow + HeaderRows), truncated.
                        ScrollBar.Location = New Point(ScrollBar.Left, CInt(vGrid.ScrollBarStyle.Top + Fix(vGrid.ScrollRatio * (vGrid.TopRow + vGrid.HeaderRows))))
                    End If
                Else
                    If vGrid.TopRow = 0 Then Exit Sub
                    '開始位置が0以下にならない
                    If vGrid.TopRow - vGrid.ScrollBarStyle.StepRows <= 0 Then
                        vGrid.TopRow = 0
                        ScrollBar.Location = New Point(ScrollBar.Left, vGrid.ScrollBarStyle.Top)
                    Else
                        vGrid.TopRow -= vGrid.ScrollBarStyle.StepRows
                        ScrollBar.Location = New Point(ScrollBar.Left, CInt(vGrid.ScrollBarStyle.Top + Fix(vGrid.ScrollRatio * (vGrid.TopRow + vGrid.HeaderRows))))
                    End If
                End If

                ' After scrolling, all data rows are repainted, the outline moves to the row now
                ' under the pointer, and MouseRowChanged reports the record now under it.
                Call DrawGrid(vGrid.HeaderRows, vGrid.VisibleRows - vGrid.HeaderRows, vGrid.TopRow)
                vGrid.HighlightRow = vGrid.MouseRow + vGrid.TopRow - vGrid.HeaderRows
                DrawGrid(vGrid.MouseRow)
                RaiseEvent MouseRowChanged(vGrid.TopRow + vGrid.MouseRow - vGrid.HeaderRows, vGrid.MouseColumn)
                vGrid.MouseDataRow = vGrid.TopRow + vGrid.MouseRow - vGrid.HeaderRows
            End If

        End If


    End Sub
    Private Sub ScrollBar_MouseDown(ByVal sender As Object, ByVal ex As MouseEventArgs) Handles ScrollBar.MouseDown
        vGrid.ScrollBarState.Dragging = True
        ' Keeps the pointer's offset inside the thumb so the thumb does not jump when the drag
        ' starts.
        vGrid.ScrollBarState.MouseY = ex.Y
    End Sub

    Private Sub ScrollBar_MouseMove(ByVal sender As Object, ByVal ex As MouseEventArgs) Handles ScrollBar.MouseMove
        If vGrid.ScrollBarState.Dragging = False Then Exit Sub
        ' The cursor position is converted to DispBox coordinates, the coordinate space of the
        ' thumb's parent.
        Dim pMousePoit As Point = DispBox.PointToClient(System.Windows.Forms.Cursor.Position)

        ' The new thumb top must be below the track top and must leave the whole thumb inside the
        ' control's height; any other position is ignored.
        If pMousePoit.Y - vGrid.ScrollBarState.MouseY > vGrid.ScrollBarStyle.Top AndAlso pMousePoit.Y - vGrid.ScrollBarState.MouseY <= Me.Height - ScrollBar.Height - vGrid.ScrollBarStyle.Border Then
            ScrollBar.Location = New Point(ScrollBar.Left, pMousePoit.Y - vGrid.ScrollBarState.MouseY)
            ' TopRow is the thumb offset divided by ScrollRatio, truncated, so an offset of 40
            ' with a ratio of 3.94 gives row 10; it is then clamped to the largest top row.
            vGrid.TopRow = CInt(Fix((ScrollBar.Top - vGrid.ScrollBarStyle.Top) / vGrid.ScrollRatio))
            If vGrid.LastRowIndex + 1 < vGrid.TopRow + (vGrid.VisibleRows - vGrid.HeaderRows) Then
                vGrid.TopRow = vGrid.LastRowIndex + 1 - (vGrid.VisibleRows - vGrid.HeaderRows)
            End If
            ' Repaints only when TopRow has changed since the last drag repaint.
            If vGrid.TopRow <> vGrid.LastTopRow Then
                DrawGrid(vGrid.HeaderRows, vGrid.VisibleRows - vGrid.HeaderRows, vGrid.TopRow)
                vGrid.LastTopRow = vGrid.TopRow
            End If
        End If
    End Sub
    ''' <summary>
    ''' Ends the drag and snaps the thumb exactly to the top or bottom of the track when TopRow is
    ''' at either end, because drag positions are never pinned there.
    ''' </summary>
    Private Sub ScrollBar_MouseUp(ByVal sender As Object, ByVal ex As MouseEventArgs) Handles ScrollBar.MouseUp
        vGrid.ScrollBarState.Dragging = False
        If vGrid.TopRow = 0 Then

            ScrollBar.Location = New Point(ScrollBar.Left, vGrid.ScrollBarStyle.Top)
        ElseIf vGrid.TopRow = vGrid.LastRowIndex + 1 - (vGrid.VisibleRows - vGrid.HeaderRows) Then

            ScrollBar.Location = New Point(ScrollBar.Left, vGrid.ScrollBarStyle.TrackHeight - ScrollBar.Height + vGrid.ScrollBarStyle.Top)
        End If

    End Sub
#End Region
#End Region

End Class
