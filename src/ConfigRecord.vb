''' <summary>
''' Keeps one record of an id, eighteen integers and a text label that travels as a single
''' semicolon-separated line. The text constructor splits the line and fills every field by
''' position, parts 0 to 19, and Serialize joins the same fields in the same order, so a line from
''' Serialize can be passed to New(text) to rebuild the record. Each property reads or writes its
''' field with no checks. The parameterless constructor leaves the integers at 0 and the label at
''' Nothing.
''' </summary>
Public Class ConfigRecord
#Region "メンバー変数"
    ''' <summary>
    ''' Backing field for Id, read from part 0 of the line and written first by Serialize.
    ''' </summary>
    Private _id As Integer
    ''' <summary>
    ''' Value1 to Value18 sit at parts 1 to 18 of the line, each at the part whose number matches
    ''' its name, so Value7 is part 7.
    ''' </summary>
    Private _value1 As Integer
    Private _value2 As Integer
    Private _value3 As Integer
    Private _value4 As Integer
    Private _value5 As Integer
    Private _value6 As Integer
    Private _value7 As Integer
    Private _value8 As Integer
    Private _value9 As Integer
    Private _value10 As Integer
    Private _value11 As Integer
    Private _value12 As Integer
    Private _value13 As Integer
    Private _value14 As Integer
    Private _value15 As Integer
    Private _value16 As Integer
    Private _value17 As Integer
    Private _value18 As Integer
    ''' <summary>
    ''' The label is the last part, 19, and is the only field not converted to a number.
    ''' </summary>
    Private _label As String
#End Region

#Region "初期化()"
    ''' <summary>
    ''' Leaves every integer at 0 and the label at Nothing. Serialize then writes the label as an
    ''' empty last part, because String.Join treats a Nothing element as empty, so reading that line
    ''' back gives an empty string rather than Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Needs at least 20 parts. With fewer, the first missing index throws
    ''' IndexOutOfRangeException, and any part CInt cannot read as a number throws
    ''' InvalidCastException. Parts after 19 are ignored.
    ''' </summary>
    Public Sub New(ByVal text As String)
        ' A label that itself contains a semicolon is split too, so only the text before its first
        ' semicolon lands in part 19 and the rest is dropped.
        Dim sp() As String = text.Split(CChar(";"))
        ' CInt rounds a decimal to the nearest integer with halves going to even, so "2.5" gives 2
        ' and "3.5" gives 4.
        _id = CInt(sp(0))
        _value1 = CInt(sp(1))
        _value2 = CInt(sp(2))
        _value3 = CInt(sp(3))
        _value4 = CInt(sp(4))
        _value5 = CInt(sp(5))
        _value6 = CInt(sp(6))
        _value7 = CInt(sp(7))
        _value8 = CInt(sp(8))
        _value9 = CInt(sp(9))
        _value10 = CInt(sp(10))
        _value11 = CInt(sp(11))
        _value12 = CInt(sp(12))
        _value13 = CInt(sp(13))
        _value14 = CInt(sp(14))
        _value15 = CInt(sp(15))
        _value16 = CInt(sp(16))
        _value17 = CInt(sp(17))
        _value18 = CInt(sp(18))
        _label = CStr(sp(19))
    End Sub
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' 語り
    ''' </summary>
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            ' Nothing is accepted here; Serialize then writes an empty last part.
            _label = value
        End Set
    End Property
    ''' <summary>
    ''' MP最大値[←を消せ]
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            ' There is no range check, so any Integer is stored, negative ones included. Serialize
            ' later writes it as its decimal digits, so -12 becomes "-12".
            _id = value
        End Set
    End Property
    ''' <summary>
    ''' スタミナ(STA)[←を消せ]
    ''' </summary>
    Public Property Value1() As Integer
        Get
            Return _value1
        End Get
        Set(ByVal value As Integer)
            _value1 = value
        End Set
    End Property
    ''' <summary>
    ''' 筋力(STR)[←を消せ]
    ''' </summary>
    Public Property Value2() As Integer
        Get
            Return _value2
        End Get
        Set(ByVal value As Integer)
            _value2 = value
        End Set
    End Property
    ''' <summary>
    ''' 圧倒的知力[←を消せ]
    ''' </summary>
    Public Property Value3() As Integer
        Get
            Return _value3
        End Get
        Set(ByVal value As Integer)
            _value3 = value
        End Set
    End Property
    ''' <summary>
    ''' 自然力
    ''' </summary>
    Public Property Value4() As Integer
        Get
            Return _value4
        End Get
        Set(ByVal value As Integer)
            _value4 = value
        End Set
    End Property
    ''' <summary>
    ''' 体力
    ''' </summary>
    Public Property Value5() As Integer
        Get
            Return _value5
        End Get
        Set(ByVal value As Integer)
            _value5 = value
        End Set
    End Property
    ''' <summary>
    ''' 精神力
    ''' </summary>
    Public Property Value6() As Integer
        Get
            Return _value6
        End Get
        Set(ByVal value As Integer)
            _value6 = value
        End Set
    End Property
    ''' <summary>
    ''' 魔力[←を消せ]
    ''' </summary>
    Public Property Value7() As Integer
        Get
            Return _value7
        End Get
        Set(ByVal value As Integer)
            _value7 = value
        End Set
    End Property
    ''' <summary>
    ''' 魔術
    ''' </summary>
    Public Property Value8() As Integer
        Get
            Return _value8
        End Get
        Set(ByVal value As Integer)
            _value8 = value
        End Set
    End Property
    ''' <summary>
    ''' 幸運
    ''' </summary>
    Public Property Value9() As Integer
        Get
            Return _value9
        End Get
        Set(ByVal value As Integer)
            _value9 = value
        End Set
    End Property
    ''' <summary>
    ''' 攻撃力
    ''' </summary>
    Public Property Value10() As Integer
        Get
            Return _value10
        End Get
        Set(ByVal value As Integer)
            _value10 = value
        End Set
    End Property
    ''' <summary>
    ''' 回避力[←を消せ]
    ''' </summary>
    Public Property Value11() As Integer
        Get
            Return _value11
        End Get
        Set(ByVal value As Integer)
            _value11 = value
        End Set
    End Property
    ''' <summary>
    ''' 抗魔力
    ''' </summary>
    Public Property Value12() As Integer
        Get
            Return _value12
        End Get
        Set(ByVal value As Integer)
            _value12 = value
        End Set
    End Property
    ''' <summary>
    ''' 防御力[←を消せ]
    ''' </summary>
    Public Property Value13() As Integer
        Get
            Return _value13
        End Get
        Set(ByVal value As Integer)
            _value13 = value
        End Set
    End Property
    ''' <summary>
    ''' 制御力[←を消せ]
    ''' </summary>
    Public Property Value14() As Integer
        Get
            Return _value14
        End Get
        Set(ByVal value As Integer)
            _value14 = value
        End Set
    End Property
    ''' <summary>
    ''' BP追加量[←を消せ]
    ''' </summary>
    Public Property Value15() As Integer
        Get
            Return _value15
        End Get
        Set(ByVal value As Integer)
            _value15 = value
        End Set
    End Property
    ''' <summary>
    ''' HP追加量[←を消せ]
    ''' </summary>
    Public Property Value16() As Integer
        Get
            Return _value16
        End Get
        Set(ByVal value As Integer)
            _value16 = value
        End Set
    End Property
    ''' <summary>
    ''' MP追加量[←を消せ]
    ''' </summary>
    Public Property Value17() As Integer
        Get
            Return _value17
        End Get
        Set(ByVal value As Integer)
            _value17 = value
        End Set
    End Property
    ''' <summary>
    ''' BP最大値[←を消せ]
    ''' </summary>
    Public Property Value18() As Integer
        Get
            Return _value18
        End Get
        Set(ByVal value As Integer)
            _value18 = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Writes Id, Value1 to Value18 and Label joined by semicolons, the form New(text) reads back.
    ''' </summary>
    Public Function Serialize() As String
        ' The order must match New(text): id at 0, Value1 to Value18 at 1 to 18, and the label at
        ' 19. Moving any entry would shift every later field when the line is read back.
        Dim fields() As String = {CStr(_id), CStr(_value1), CStr(_value2), CStr(_value3), CStr(_value4), CStr(_value5), CStr(_value6), _
                                  CStr(_value7), CStr(_value8), CStr(_value9), CStr(_value10), CStr(_value11), CStr(_value12), _
                                  CStr(_value13), CStr(_value14), CStr(_value15), CStr(_value16), CStr(_value17), CStr(_value18), _label}
        ' For example, id 5 with all values 0 and label "abc" gives "5;0;0;...;0;abc", which has
        ' twenty parts and nineteen semicolons.
        Return String.Join(";", fields)
    End Function

End Class
