''' <summary>
''' Reads fourteen integers and one name from a single comma-separated line and exposes them through
''' read-only properties. Value1 to Value6 come from parts 0 to 5, each one below its number, and
''' the name comes from part 6. Value7 to Value14 then come from parts 7 to 14, matching their
''' numbers. LoadFromText is the only way the fields get filled.
''' </summary>
Public Class UnitRecord2
#Region "定数宣言"
    ''' <summary>
    ''' Field numbers are the line part plus one, so 7, which would belong to the name at part 6, is
    ''' left out. Value7 is 8 for part 7, and Value14 is 15 for part 14.
    ''' </summary>
    Public Enum UnitField
        ''' <summary>
        ''' パーティ編成時の基礎順位(枠数の数に)*10+順位分
        ''' </summary>
        Value1 = &H1
        ''' <summary>
        ''' 契約時にプレイヤーが適正サイズに切り詰める基礎枠数(1始まり)
        ''' </summary>
        Value2 = &H2
        ''' <summary>
        ''' 契約時に代用品として使用した契約書枠(個人枠が契約書枠になる)
        ''' </summary>
        Value3 = &H3
        ''' <summary>
        ''' 対抗可能な代用品が代用品として使われたときに発生する代用品枠
        ''' </summary>
        Value4 = &H4
        ''' <summary>
        ''' 契約されている場合の代用品(契約書)
        ''' </summary>
        Value5 = &H5
        ''' <summary>
        ''' 契約書に刻まれた内容のキャラの名前
        ''' </summary>
        Value6 = &H6
        ''' <summary>
        ''' 契約書に刻まれている内容のキャラID
        ''' </summary>
        Value7 = &H8
        ''' <summary>
        ''' 契約書作成時のLv
        ''' </summary>
        Value8 = &H9
        ''' <summary>
        ''' 契約書に刻まれた内容のHP上限
        ''' </summary>
        Value9 = &HA
        ''' <summary>
        ''' 契約書に刻まれた内容のMP上限
        ''' </summary>
        Value10 = &HB
        ''' <summary>
        ''' 契約書に刻まれた内容の体力
        ''' </summary>
        Value11 = &HC
        ''' <summary>
        ''' 契約書に刻まれた内容の精神力
        ''' </summary>
        Value12 = &HD
        ''' <summary>
        ''' 契約書に刻まれた内容の総合防御力
        ''' </summary>
        Value13 = &HE
        ''' <summary>
        ''' 契約書に刻まれた内容の魔法防御力
        ''' </summary>
        Value14 = &HF
    End Enum
#End Region

#Region "メンバー変数"
    Private _value1 As Integer
    Private _value2 As Integer
    Private _value3 As Integer
    Private _value4 As Integer
    Private _value5 As Integer
    Private _value6 As Integer
    ''' <summary>
    ''' The only text field; it is kept as split, with no conversion.
    ''' </summary>
    Private _name As String
    Private _value7 As Integer
    Private _value8 As Integer
    Private _value9 As Integer
    Private _value10 As Integer
    Private _value11 As Integer
    Private _value12 As Integer
    Private _value13 As Integer
    Private _value14 As Integer
#End Region

#Region "初期化"
    Public Sub LoadFromText(ByVal text As String)
        '「パーティ編成時の基礎順位(枠数の数に)*10+順位分」
        '「契約時にプレイヤーが適正サイズに切り詰める基礎枠数(1始まり)」
        '「契約時に代用品として使用した契約書枠(個人枠が契約書枠になる)」
        '「対抗可能な代用品が代用品として使われたときに発生する代用品枠」
        '「契約されている場合の代用品(契約書)」
        '「契約書に刻まれた内容のキャラの名前」
        '「契約書に刻まれている内容のキャラID」
        '「契約書作成時のLv」
        '「契約書に刻まれた内容のHP上限」
        '「契約書に刻まれた内容のMP上限」
        '「契約書に刻まれた内容の体力」
        '「契約書に刻まれた内容の精神力」
        '「契約書に刻まれた内容の総合防御力」
        '「契約書に刻まれた内容の魔法防御力」
        Dim sp() As String = text.Split(CChar(","))
        ' Needs fifteen parts. Fewer parts throw IndexOutOfRangeException, and any numeric part
        ' CInt cannot read throws InvalidCastException after the earlier fields are already set.
        _value1 = CInt(sp(0))
        _value2 = CInt(sp(1))
        _value3 = CInt(sp(2))
        _value4 = CInt(sp(3))
        _value5 = CInt(sp(4))
        _value6 = CInt(sp(5))
        ' A name containing a comma is split too. Its second half lands in part 7, where CInt
        ' usually fails, and every later value shifts by one.
        _name = sp(6)
        ' From here on, each field's number equals its part number.
        _value7 = CInt(sp(7))
        _value8 = CInt(sp(8))
        _value9 = CInt(sp(9))
        _value10 = CInt(sp(10))
        _value11 = CInt(sp(11))
        _value12 = CInt(sp(12))
        _value13 = CInt(sp(13))
        ' Parts after 14 are ignored.
        _value14 = CInt(sp(14))
    End Sub
#End Region

#Region "プロパティ"
    Public ReadOnly Property Value1() As Integer
        Get
            ' Stays 0 until LoadFromText runs; for a line starting "3,1," Value1 is 3 and Value2
            ' is 1.
            Return _value1
        End Get
    End Property
    Public ReadOnly Property Value2() As Integer
        Get
            Return _value2
        End Get
    End Property
    Public ReadOnly Property Value3() As Integer
        Get
            Return _value3
        End Get
    End Property
    Public ReadOnly Property Value4() As Integer
        Get
            Return _value4
        End Get
    End Property
    Public ReadOnly Property Value5() As Integer
        Get
            Return _value5
        End Get
    End Property
    Public ReadOnly Property Value6() As Integer
        Get
            Return _value6
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            ' Nothing until LoadFromText has run.
            Return _name
        End Get
    End Property
    Public ReadOnly Property Value7() As Integer
        Get
            Return _value7
        End Get
    End Property
    Public ReadOnly Property Value8() As Integer
        Get
            Return _value8
        End Get
    End Property
    Public ReadOnly Property Value9() As Integer
        Get
            Return _value9
        End Get
    End Property
    Public ReadOnly Property Value10() As Integer
        Get
            Return _value10
        End Get
    End Property
    Public ReadOnly Property Value11() As Integer
        Get
            Return _value11
        End Get
    End Property
    Public ReadOnly Property Value12() As Integer
        Get
            Return _value12
        End Get
    End Property
    Public ReadOnly Property Value13() As Integer
        Get
            Return _value13
        End Get
    End Property
    Public ReadOnly Property Value14() As Integer
        Get
            Return _value14
        End Get
    End Property
#End Region

End Class
