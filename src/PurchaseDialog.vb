''' <summary>
''' 装備購入フォーム
''' </summary>
Public Class PurchaseDialog
    Inherits MessageDialog
#Region "変数"
    ''' <summary>
    ''' cList lists buyable equipment. cCheck1 and cCheck2 choose same-attribute or no-attribute
    ''' payment, and their Pressed handlers keep them mutually exclusive.
    ''' </summary>
    Private WithEvents cList As GridControl
    Private WithEvents cCheck1 As GraphicalButton
    Private WithEvents cCheck2 As GraphicalButton
    ''' <summary>
    ''' Holds the ID of the checked list row, or 0 when no row is checked; 0 keeps OK disabled in
    ''' 素材画像.
    ''' </summary>
    Private 素材ID As Integer
#End Region
#Region "初期設定"
    ''' <summary>
    ''' 初期設定
    ''' </summary>
    ''' <param name="場所"></param>
    ''' <param name="大きさ"></param>
    ''' <param name="表示文字"></param>
    Public Sub New(ByVal 場所 As Point, ByVal 大きさ As Size, Optional ByVal 表示文字 As String = "閉じる")
        MyBase.New(場所, 大きさ, 表示文字)

        ' OK starts disabled, and only 素材画像 turns it on, after a row is chosen and a payment
        ' toggle passes the stock check. With ClosesWithOk off, 購入 resets the list and toggles for
        ' another choice.
        OkButtonEnabled = False
        ClosesWithOk = False
#Region "購入装備選択リスト"
        ' ReadOnly is turned off so rows can be checked, since IsRowChecked and the SelectRow
        ' event drive 素材ID. The same header name and row source are reloaded after each purchase.
        cList = New GridControl(New Point(50, 50), Me.DisplayPicture.Image, False)
        With cList
            .[ReadOnly] = False
            .VisibleRows = 21
            .SetScrollImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.GetHeadersNamed("装備購入"), Globals.Monsters.GetManuscriptRows())
            .Enabled = True
            .Visible = True
        End With
        DisplayPicture.Controls.Add(cList)
#End Region
#Region "併用システムを使いますか？"
        ' Both toggles start unpressed, and which one is pressed decides the payment branch in 購入.
        cCheck1 = New GraphicalButton(New Point(650, 240), New Size(80, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cCheck1
            .FontSize = 14
            .SetCaption(Me.DisplayPicture.Image, Globals.Images.GetImage("check"), "同属性で購入", False, True)
            .Visible = True
            .Enabled = True
        End With
        DisplayPicture.Controls.Add(cCheck1)
        cCheck2 = New GraphicalButton(New Point(650, 275), New Size(80, 25), GraphicalButton.ButtonMode.Toggle, 0)
        With cCheck2
            .FontSize = 14
            .SetCaption(Me.DisplayPicture.Image, Globals.Images.GetImage("check"), "無属性で購入", False, True)
            .Visible = True
            .Enabled = True
        End With
        DisplayPicture.Controls.Add(cCheck2)
#End Region
#Region "お金の反映"
        お金表示()
#End Region
#Region "素材の表示"
        ' Draws five pieces of the 素材 image at x 750 and y 75 to 195 in 30-pixel steps, with the
        ' fifth argument stepping 0, 15, up to 60. Each piece lines up with one of the five gauge
        ' readouts drawn by お金表示.
        For i As Integer = 0 To 4
            Me.DrawOverlay(Globals.Images.GetImage("素材"), 750, 75 + i * 30, 0, 15 * i, 15, 15, False)
        Next
#End Region
        ' The doubling stated here matches 素材画像 and 購入. Same-attribute payment costs Price \ 5
        ' from one gauge, and no-attribute payment costs Price / 2.5, twice as much, from gauge 0.
        Me.DrawCaption("装備アイテムを同属性の素材か、無属性の素材と交換で購入できます" & vbCrLf & "無属性の場合、二倍必要です", 50, 500, 600, 40, Color.White, StringAlignment.Near, StringAlignment.Center, True)

    End Sub
#End Region
#Region "併用用"
    ''' <summary>
    ''' チェック、同
    ''' </summary>
    Private Sub 同Check() Handles cCheck1.Pressed
        ' Turning one toggle on clears the other and reruns the stock check for that mode (1 for
        ' same-attribute, 0 for no-attribute). Turning it off only disables OK.
        If cCheck1.ShowPressedImage Then
            cCheck2.ShowPressedImage = False
            素材画像(1)
        Else
            OkButtonEnabled = False
        End If
    End Sub
    ''' <summary>
    ''' チェック、無
    ''' </summary>
    Private Sub 無Check() Handles cCheck2.Pressed
        ' Mirror of 同Check for the no-attribute toggle.
        If cCheck2.ShowPressedImage Then
            cCheck1.ShowPressedImage = False
            素材画像(0)
        Else
            OkButtonEnabled = False
        End If
    End Sub
#End Region
#Region "素材数の確認"
    ''' <summary>
    ''' 素材が足りるか確認
    ''' </summary>
    ''' <param name="番号"></param>
    Private Sub 素材画像(ByVal 番号 As Integer)
        ' With no checked row there is nothing to price, so OK stays off whichever toggle is
        ' pressed.
        If 素材ID = 0 Then
            OkButtonEnabled = False
            Return
        End If
        If 番号 = 0 Then
            ' No-attribute mode reads gauge 0 and compares it with Price / 2.5 unrounded. Price
            ' 100 needs 40, and Price 12 needs at least 5 because the limit is 4.8.
            If Globals.Monsters.GetGaugeValue(0) >= Globals.Monsters.GetManuscriptValue(素材ID, ItemDefinition.DefinitionStat.Price) / 2.5 Then
                OkButtonEnabled = True
            Else
                OkButtonEnabled = False
            End If
        Else
            ' Same-attribute mode uses the item's Cost value as the gauge index and needs Price \
            ' 5 by integer division. Price 100 needs 20, and Price 12 needs 2.
            If Globals.Monsters.GetGaugeValue(Globals.Monsters.GetManuscriptValue(素材ID, ItemDefinition.DefinitionStat.Cost)) >= Globals.Monsters.GetManuscriptValue(素材ID, ItemDefinition.DefinitionStat.Price) \ 5 Then
                OkButtonEnabled = True
            Else
                OkButtonEnabled = False
            End If
        End If
    End Sub
#End Region
#Region "購入"
    ''' <summary>
    ''' 装備購入
    ''' </summary>
    Private Sub 購入() Handles MyBase.Confirmed
        ' OK is enabled only while one toggle is on, so the Else branch is the no-attribute case.
        ' Both branches deduct from the gauge the check read. In no-attribute mode CInt rounds
        ' Price / 2.5, so 4.8 becomes 5.
        If cCheck1.ShowPressedImage Then
            Globals.Monsters.ReduceGauge(Globals.Monsters.GetManuscriptValue(素材ID, ItemDefinition.DefinitionStat.Cost), Globals.Monsters.GetManuscriptValue(素材ID, ItemDefinition.DefinitionStat.Price) \ 5)
        Else
            Globals.Monsters.ReduceGauge(0, CInt(Globals.Monsters.GetManuscriptValue(素材ID, ItemDefinition.DefinitionStat.Price) / 2.5))
        End If
        Globals.Monsters.AddEquipment(素材ID)
        Globals.Sounds.Play("お金")
        ' The dialog is disabled while it resets: the toggles and OK clear, the list reloads, and
        ' the counts are redrawn before it is enabled again.
        Me.DisplayPicture.Enabled = False
        OkButtonEnabled = False
        cCheck1.ShowPressedImage = False
        cCheck2.ShowPressedImage = False
        cList.LoadData(Globals.Table.GetHeadersNamed("装備購入"), Globals.Monsters.GetManuscriptRows())
        ' Repaints background over the readout area at (650,70) so お金表示 draws the new counts on a
        ' clean area instead of over the old text.
        CopyBackground(650, 70, 100, 125)
        お金表示()
        DisplayPicture.Refresh()
        DisplayPicture.Enabled = True
    End Sub
#End Region
#Region "お金反映用"
    ''' <summary>
    ''' お金の再表示用
    ''' </summary>
    Private Sub お金表示()
        '所持数　「650,70」　「650,100」　「650,130」　「650,160」　「650,190」
        Me.DrawCaption(CStr(Globals.Monsters.GetGaugeValue(0)), 650, 70, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        Me.DrawCaption(CStr(Globals.Monsters.GetGaugeValue(1)), 650, 100, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        Me.DrawCaption(CStr(Globals.Monsters.GetGaugeValue(2)), 650, 130, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        Me.DrawCaption(CStr(Globals.Monsters.GetGaugeValue(3)), 650, 160, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        Me.DrawCaption(CStr(Globals.Monsters.GetGaugeValue(4)), 650, 190, 100, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
    End Sub
    ''' <summary>
    ''' リストからの選択、素材ID
    ''' </summary>
    Private Sub 素材ID設定(ByVal 選択 As Integer, ByVal 値 As Integer) Handles cList.SelectRow
        ' A checked row sets 素材ID from its ID column, and an unchecked one sets 0. Either way the
        ' toggles and OK are cleared, so the stock check reruns for the new item.
        If cList.IsRowChecked(選択) Then
            素材ID = CInt(cList.GetCellText(選択, "ID"))
        Else
            素材ID = 0
        End If
        '同、無、購入可否の初期化
        cCheck1.ShowPressedImage = False
        cCheck2.ShowPressedImage = False
        OkButtonEnabled = False
    End Sub
#End Region
End Class

''' <summary>
''' 装備アイテムの定義データ
''' </summary>
Public Class ItemDefinition
#Region "変数"
    ''' <summary>
    ''' Unlike ItemState, field numbers here follow column order. 素材1Int is column 0, 素材Str is
    ''' column 1, and 素材2Int to 素材10Int are columns 2 to 10.
    ''' </summary>
    Private 素材1Int As Integer
    Private 素材Str As String
    Private 素材2Int As Integer
    Private 素材3Int As Integer
    Private 素材4Int As Integer
    Private 素材5Int As Integer
    Private 素材6Int As Integer
    Private 素材7Int As Integer
    Private 素材8Int As Integer
    Private 素材9Int As Integer
    Private 素材10Int As Integer
#End Region
    ''' <summary>
    ''' 読込み
    ''' </summary>
    ''' <param name="読込値"></param>
    Public Sub Parse(ByVal 読込値 As String)
        ' Needs at least eleven comma columns, each numeric except column 1. Fewer throws
        ' IndexOutOfRangeException, and a non-numeric value makes CInt throw.
        Dim 分ける As String = 読込値
        Dim 分けた() As String
        Dim c() As Char = {","c}
        分けた = 分ける.Split(c)

        With Me
            .素材1Int = CInt(分けた(0))
            .素材Str = 分けた(1)
            .素材2Int = CInt(分けた(2))
            .素材3Int = CInt(分けた(3))
            .素材4Int = CInt(分けた(4))
            .素材5Int = CInt(分けた(5))
            .素材6Int = CInt(分けた(6))
            .素材7Int = CInt(分けた(7))
            .素材8Int = CInt(分けた(8))
            .素材9Int = CInt(分けた(9))
            .素材10Int = CInt(分けた(10))
        End With
    End Sub
#Region "Get"
    Public ReadOnly Property Id() As Integer
        Get
            Return 素材1Int
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return 素材Str
        End Get
    End Property
    Public ReadOnly Property Cost() As Integer
        Get
            Return 素材2Int
        End Get
    End Property
    Public ReadOnly Property Weight() As Integer
        Get
            Return 素材3Int
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Return 素材4Int
        End Get
    End Property
    Public ReadOnly Property Defense() As Integer
        Get
            Return 素材5Int
        End Get
    End Property
    Public ReadOnly Property Magic() As Integer
        Get
            Return 素材6Int
        End Get
    End Property
    Public ReadOnly Property Rarity() As Integer
        Get
            Return 素材7Int
        End Get
    End Property
    Public ReadOnly Property Price() As Integer
        Get
            Return 素材8Int
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return 素材9Int
        End Get
    End Property
    Public ReadOnly Property Health() As Integer
        Get
            Return 素材10Int
        End Get
    End Property
    ''' <summary>
    ''' 種類を指定して値を獲得
    ''' </summary>
    ''' <param name="種類"></param>
    Public Function GetStat(ByVal 種類 As DefinitionStat) As Integer
        ' A kind with no case (2, the name) returns 0.
        Dim 値 As Integer = 0
        Select Case 種類
            Case DefinitionStat.Id
                値 = 素材1Int
            Case DefinitionStat.Cost
                値 = 素材2Int
            Case DefinitionStat.Weight
                値 = 素材3Int
            Case DefinitionStat.Attack
                値 = 素材4Int
            Case DefinitionStat.Defense
                値 = 素材5Int
            Case DefinitionStat.Magic
                値 = 素材6Int
            Case DefinitionStat.Rarity
                値 = 素材7Int
            Case DefinitionStat.Price
                値 = 素材8Int
            Case DefinitionStat.Count
                値 = 素材9Int
            Case DefinitionStat.Health
                値 = 素材10Int
        End Select
        Return 値
    End Function
#End Region
    ''' <summary>
    ''' As in StatKind, each value is the column index plus one. Here Count and Health are parsed
    ''' columns 9 and 10 of the definition line.
    ''' </summary>
    Public Enum DefinitionStat As Integer
        Id = 1
        Cost = 3
        Weight = 4
        Attack = 5
        Defense = 6
        Magic = 7
        Rarity = 8
        Price = 9
        Count = 10
        Health = 11
    End Enum
End Class
