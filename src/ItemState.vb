''' <summary>
''' アイテムの状態データ
''' </summary>
Public Class ItemState
#Region "変数"
    ''' <summary>
    ''' 鍛冶屋Int and 鍛冶屋Str hold the first two comma columns (read back as Id and Name). The 素材 fields
    ''' hold the numeric columns that Parse reads. The three BoundedCounter fields carry the
    ''' run-time values that Serialize saves.
    ''' </summary>
    Private 鍛冶屋Int As Integer
    Private 鍛冶屋Str As String
    Private 素材1Int As Integer
    Private 素材2Int As Integer
    Private 素材3Int As Integer
    Private 素材4Int As Integer
    Private 素材5Int As Integer
    Private 素材6Int As Integer
    Private プレクラス As BoundedCounter
    Private 素材7Int As Integer
    Private 有りクラス As BoundedCounter      '0なし、1あり
    Private 鑑定クラス As BoundedCounter
#End Region

#Region "初期設定"
    ''' <summary>
    ''' 初期設定
    ''' </summary>
    Public Sub Parse(ByVal 読込値 As String)
        ' Parse needs at least nine comma-separated columns. Fewer throws
        ' IndexOutOfRangeException, and extra columns are ignored. Column 0 goes into an Integer
        ' field without CInt, so it depends on implicit string conversion.
        Dim 分ける As String = 読込値
        Dim 分けた() As String
        Dim c() As Char = {","c}
        分けた = 分ける.Split(c)
        With Me
            .鍛冶屋Int = 分けた(0)
            .鍛冶屋Str = 分けた(1)
            .素材1Int = CInt(分けた(2))
            .素材2Int = CInt(分けた(3))
            .素材3Int = CInt(分けた(4))
            .素材4Int = CInt(分けた(5))
            .素材5Int = CInt(分けた(6))
            ' Column 7 goes to 素材7Int (Rarity) and column 8 to 素材6Int (Price), so the field
            ' numbers do not follow column order. Keep this mapping in step with the properties
            ' and GetStat.
            .素材7Int = CInt(分けた(7))
            .素材6Int = CInt(分けた(8))

            ' The three counters are recreated on every Parse, which discards any earlier count,
            ' research or flag value. Each Maximum is set before the zero is written, and 有りクラス
            ' gets no Maximum here. Every other method uses these counters, so Parse must run
            ' first.
            .鑑定クラス = New BoundedCounter(鍛冶屋Str, 0, "")
            .鑑定クラス.Maximum = 100
            .鑑定クラス.WriteValue(0)
            .プレクラス = New BoundedCounter(鍛冶屋Str, 0, "")
            .プレクラス.Maximum = 999
            .プレクラス.WriteValue(0)
            .有りクラス = New BoundedCounter(鍛冶屋Str, 0, "")
            .有りクラス.WriteValue(0)
        End With
    End Sub
#End Region
    ''' <summary>
    ''' プレクラスの値を設定
    ''' </summary>
    ''' <param name="値"></param>
    Public Sub ApplyCount(ByVal 値 As Integer)
        プレクラス.Advance(値)
        ' Every ApplyCount call sets the flag to 1 whatever 値 is. SetCount leaves the flag alone,
        ' so only ResetValues, Deserialize or the IsFlagged setter put it back to 0.
        If IsFlagged = False Then
            IsFlagged = True
        End If
    End Sub
    ''' <summary>
    ''' プレクラスの値を戻す
    ''' </summary>
    Public Sub SetCount(ByVal 値 As Integer)
        プレクラス.Retreat(値)
    End Sub
    ''' <summary>
    ''' 鑑定クラス（研究度）を進める
    ''' </summary>
    ''' <param name="値"></param>
    Public Sub AdvanceResearch(ByVal 値 As Integer)
        ' Research points raise Health, which the counter keeps at its Maximum of 100.
        鑑定クラス.Advance(値)
    End Sub
    ''' <summary>
    ''' その他データ設定用
    ''' </summary>
    Public Sub ResetValues()
        プレクラス.WriteValue(0)
        鑑定クラス.WriteValue(0)
        有りクラス.WriteValue(0)
    End Sub
    ''' <summary>
    ''' 保存用
    ''' </summary>
    Public Function Serialize() As String
        ' Produces Id;Count;Health;Flag. For example, Id 12 with count 3, research 40 and the flag
        ' set gives "12;3;40;1", the layout Deserialize reads.
        Return 鍛冶屋Int & ";" & プレクラス.ReadValue() & ";" & 鑑定クラス.ReadValue() & ";" & 有りクラス.ReadValue()
    End Function
    ''' <summary>
    ''' ロード用のデータ反映用
    ''' </summary>
    ''' <param name="値"></param>
    Public Sub Deserialize(ByVal 値 As String)
        ' Column 0 (the Id) is skipped, so a saved line must be applied to the item parsed with
        ' that Id. At least four columns are needed.
        Dim 分ける As String = 値
        Dim 分けた() As String
        Dim c() As Char = {";"c}
        分けた = 分ける.Split(c)
        プレクラス.WriteValue(CInt(分けた(1)))
        鑑定クラス.WriteValue(CInt(分けた(2)))
        有りクラス.WriteValue(CInt(分けた(3)))
    End Sub
#Region "Get"
    ''' <summary>
    ''' 有無
    ''' </summary>
    ''' <value>0なし、1あり</value>
    Public Property IsFlagged() As Boolean
        Get
            ' Only a stored 1 reads as True; 0 or any other value reads as False.
            If 有りクラス.ReadValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal 値 As Boolean)
            If 値 Then
                有りクラス.WriteValue(1)
            Else
                有りクラス.WriteValue(0)
            End If
        End Set
    End Property
    Public ReadOnly Property Health() As Integer
        Get
            Return CInt(鑑定クラス.ReadValue())
        End Get
    End Property
    Public ReadOnly Property Id() As Integer
        Get
            Return 鍛冶屋Int
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return 鍛冶屋Str
        End Get
    End Property
    Public ReadOnly Property Cost() As Integer
        Get
            Return 素材1Int
        End Get
    End Property
    Public ReadOnly Property Weight() As Integer
        Get
            Return 素材2Int
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Return 素材3Int
        End Get
    End Property
    Public ReadOnly Property Defense() As Integer
        Get
            Return 素材4Int
        End Get
    End Property
    Public ReadOnly Property Magic() As Integer
        Get
            Return 素材5Int
        End Get
    End Property
    Public ReadOnly Property Rarity() As Integer
        Get
            Return 素材7Int
        End Get
    End Property
    Public ReadOnly Property Price() As Integer
        Get
            Return 素材6Int
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return CInt(プレクラス.ReadValue())
        End Get
    End Property
    ''' <summary>
    ''' 種類を指定して値を獲得
    ''' </summary>
    ''' <param name="種類"></param>
    Public Function GetStat(ByVal 種類 As StatKind) As Integer
        ' A kind with no case returns 0. Count and Health read the counters, and the other kinds
        ' return the same parsed fields as the matching properties.
        Dim 値 As Integer = 0
        Select Case 種類
            Case StatKind.Id
                値 = 鍛冶屋Int
            Case StatKind.Cost
                値 = 素材1Int
            Case StatKind.Weight
                値 = 素材2Int
            Case StatKind.Attack
                値 = 素材3Int
            Case StatKind.Defense
                値 = 素材4Int
            Case StatKind.Magic
                値 = 素材5Int
            Case StatKind.Rarity
                値 = 素材7Int
            Case StatKind.Price
                値 = 素材6Int
            Case StatKind.Count
                値 = CInt(プレクラス.ReadValue())
            Case StatKind.Health
                値 = CInt(鑑定クラス.ReadValue())
        End Select
        Return 値
    End Function
#End Region
    ''' <summary>
    ''' Each parsed kind is its Parse column index plus one: Id at column 0 is 1, and Price at
    ''' column 8 is 9. That leaves 2 for the Name string, while Count and Health are counters with
    ''' no column.
    ''' </summary>
    Public Enum StatKind As Integer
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
