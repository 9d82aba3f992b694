''' <summary>
''' Holds one record made of an ID, a group number and nine BoundedCounter values, and converts it
''' to and from a semicolon-separated string of eleven fields in a fixed order. The constructor must
''' run first because it creates every counter that Load, Save, the properties and the flag methods
''' use. Flags are stored as bits inside the last counter, mnRestrain, through Helpers. Each
''' property reads and writes exactly one field, but the property names do not match the field
''' names, so the mapping is noted at each property.
''' </summary>
Public Class SaveData
    Private mnID As Integer                 'ID
    Private mnGroupTitle As Integer         'グループタイトルNO

    Private mnPureMagic As BoundedCounter        '純魔法/複合魔法
    Private mnElementMagic As BoundedCounter     '属性魔法/属性なし魔法
    Private mnBound As BoundedCounter            '主要系統/魔法定約
    Private mnEnEx As BoundedCounter             '魔法強化/魔法拡張
    Private mnMagicSpell As BoundedCounter       '通常魔法/精霊魔法
    Private mnOccultMagic As BoundedCounter      '普通魔法/幻術魔法
    Private mnFinalMagic As BoundedCounter       '最終魔法/最終魔法なし
    Private mnAssistMagic As BoundedCounter      'アシスト魔法/アシストなし
    Private mnRestrain As BoundedCounter         '抑制
    ''' <summary>
    ''' These are keys for stat lookups, and SellPanel uses Value and Magic to price an item.
    ''' </summary>
    Public Enum ItemStat
        Attack = 1
        Defense = 2
        Speed = 3
        Luck = 4
        Magic = 5
        Range = 6
        Weight = 7
        Value = 8
    End Enum
    ''' <summary>
    ''' Each value is passed as the bit argument of Helpers.IsBitSet, SetBit and ClearBit on
    ''' mnRestrain, so renumbering a member changes which stored bit that flag refers to.
    ''' </summary>
    Public Enum ItemFlag
        Equipped = 1
        Locked = 2
        Cursed = 3
        Favorite = 4
        Hidden = 5
        Broken = 6
        Stackable = 7
    End Enum
    ''' <summary>
    ''' 設定をコピーする
    ''' </summary>
    Public Sub Load(ByVal inValue As String)
        ' The string needs at least eleven fields in the order Save writes them; with fewer, an
        ' IndexOutOfRangeException is thrown, and fields beyond the eleventh are ignored. For
        ' example, "5;2;0;0;0;0;0;0;0;0;3" sets ID 5, group 2 and mnRestrain 3.
        Dim mnValues() As String = inValue.Split(";"c)
        ' The first two fields are converted to Integer implicitly, and the rest go through CInt
        ' into the counters, so a non-numeric field throws InvalidCastException.
        mnID = mnValues(0)
        mnGroupTitle = mnValues(1)
        mnPureMagic.WriteValue(CInt(mnValues(2)))
        mnElementMagic.WriteValue(CInt(mnValues(3)))
        mnBound.WriteValue(CInt(mnValues(4)))
        mnEnEx.WriteValue(CInt(mnValues(5)))
        mnMagicSpell.WriteValue(CInt(mnValues(6)))
        mnOccultMagic.WriteValue(CInt(mnValues(7)))
        mnFinalMagic.WriteValue(CInt(mnValues(8)))
        mnAssistMagic.WriteValue(CInt(mnValues(9)))
        mnRestrain.WriteValue(CInt(mnValues(10)))
    End Sub
    ''' <summary>
    ''' クラスの文字列
    ''' </summary>
    Public Function Save() As String
        ' The field order here must match the indices Load reads, otherwise a saved string reloads
        ' into the wrong fields.
        Dim mBu As String() = {mnID,
        mnGroupTitle,
        mnPureMagic.ReadValue,
        mnElementMagic.ReadValue,
        mnBound.ReadValue,
        mnEnEx.ReadValue,
        mnMagicSpell.ReadValue,
        mnOccultMagic.ReadValue,
        mnFinalMagic.ReadValue,
        mnAssistMagic.ReadValue,
        mnRestrain.ReadValue}
        Save = Join(mBu, ";")
    End Function
    ''' <summary>
    ''' フラグの判定
    ''' </summary>
    ''' <remarks>インデックスの番号のフラグが立っているか？</remarks>
    Public Function HasFlag(ByVal inKinds As ItemFlag) As Boolean
        ' Tests the bit for inKinds in the current mnRestrain value.
        HasFlag = Helpers.IsBitSet(mnRestrain.ReadValue, inKinds)
    End Function
    ''' <summary>
    ''' フラグの設定
    ''' </summary>
    Public Sub SetFlag(ByVal inKinds As ItemFlag, ByVal inFg As Boolean)
        If inFg Then
            ' This read-modify-write on mnRestrain leaves every other flag bit unchanged.
            mnRestrain.WriteValue(Helpers.SetBit(mnRestrain.ReadValue, inKinds))
        Else
            mnRestrain.WriteValue(Helpers.ClearBit(mnRestrain.ReadValue, inKinds))
        End If
    End Sub

#Region "プロパティ"
    ''' <summary>
    ''' Revision reads and writes mnGroupTitle, which is field 1 of the saved string.
    ''' </summary>
    Public Property Revision() As Integer
        Get
            Revision = mnGroupTitle
        End Get
        Set(ByVal inGroupCount As Integer)
            mnGroupTitle = inGroupCount
        End Set
    End Property

    ''' <summary>
    ''' Version reads and writes mnID, which is field 0 of the saved string.
    ''' </summary>
    Public Property Version() As Integer
        Get
            Version = mnID
        End Get
        Set(ByVal inID As Integer)
            mnID = inID
        End Set
    End Property

    ''' <summary>
    ''' Coins through Seeds map, in saved-string order, onto fields 2 to 9; mnRestrain (field 10)
    ''' has no property and is reached only through HasFlag and SetFlag.
    ''' </summary>
    Public Property Coins() As Integer
        Get
            Coins = mnPureMagic.ReadValue
        End Get
        Set(ByVal inKind As Integer)
            mnPureMagic.WriteValue(inKind)
        End Set
    End Property

    Public Property Gems() As Integer
        Get
            Gems = mnElementMagic.ReadValue
        End Get
        Set(ByVal inKind As Integer)
            mnElementMagic.WriteValue(inKind)
        End Set
    End Property

    Public Property Wood() As Integer
        Get
            Wood = mnBound.ReadValue
        End Get
        Set(ByVal inKind As Integer)
            mnBound.WriteValue(inKind)
        End Set
    End Property

    Public Property Stone() As Integer
        Get
            Stone = mnEnEx.ReadValue
        End Get
        Set(ByVal inKind As Integer)
            mnEnEx.WriteValue(inKind)
        End Set
    End Property

    Public Property Food() As Integer
        Get
            Food = mnMagicSpell.ReadValue
        End Get
        Set(ByVal inKind As Integer)
            mnMagicSpell.WriteValue(inKind)
        End Set
    End Property

    Public Property Water() As Integer
        Get
            Water = mnOccultMagic.ReadValue
        End Get
        Set(ByVal inKind As Integer)
            mnOccultMagic.WriteValue(inKind)
        End Set
    End Property

    Public Property Herbs() As Integer
        Get
            Herbs = mnFinalMagic.ReadValue
        End Get
        Set(ByVal inKind As Integer)
            mnFinalMagic.WriteValue(inKind)
        End Set
    End Property

    Public Property Seeds() As Integer
        Get
            Seeds = mnAssistMagic.ReadValue
        End Get
        Set(ByVal inKind As Integer)
            mnAssistMagic.WriteValue(inKind)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Classの作成
    ''' </summary>
    Public Sub New(ByVal inValue As String)
        ' Every counter is built from the same inValue with 0 and an empty string, and Load is not
        ' called here, so this constructor does not split inValue into fields.
        mnPureMagic = New BoundedCounter(inValue, 0, "")        '純魔法/複合魔法
        mnElementMagic = New BoundedCounter(inValue, 0, "")     '属性魔法/属性なし魔法
        mnBound = New BoundedCounter(inValue, 0, "")            '主要系統/魔法定約
        mnEnEx = New BoundedCounter(inValue, 0, "")             '魔法強化/魔法拡張
        mnOccultMagic = New BoundedCounter(inValue, 0, "")      '普通魔法/幻術魔法
        mnFinalMagic = New BoundedCounter(inValue, 0, "")       '最終魔法/最終魔法なし
        mnAssistMagic = New BoundedCounter(inValue, 0, "")      'アシスト魔法/アシストなし
        mnMagicSpell = New BoundedCounter(inValue, 0, "")       '通常魔法/精霊魔法
        mnRestrain = New BoundedCounter(inValue, 0, "")         '抑制
    End Sub

End Class
