''' <summary>
''' Id, label, four Boolean flags and six integers from one comma-separated line.
''' </summary>
Public Class SlotRecord
#Region "定数宣言"
    ''' <summary>
    ''' Number 2 is not assigned, and 3 to 6 are the season flags. Value1 to Value6 use 7 to 12,
    ''' each six above its index, so Value3 is 9.
    ''' </summary>
    Public Enum SlotField
        ''' <summary>
        ''' 行番号
        ''' </summary>
        Id = &H1
        ''' <summary>
        ''' 封じかたの段落ID {...}
        ''' </summary>
        Value1 = &H7
        ''' <summary>
        ''' 下書き記述がある[←を消せ][←を消せ][←を消せ] [←を消せ]
        ''' </summary>
        Value2 = &H8
        ''' <summary>
        ''' 章分けあり[←を消せ]
        ''' </summary>
        Value3 = &H9
        ''' <summary>
        ''' 研究盤を開いていない[←を消せ]
        ''' </summary>
        Value4 = &HA
        ''' <summary>
        ''' 抽象移動禁止[←を消せ]
        ''' </summary>
        Value5 = &HB
        ''' <summary>
        ''' 行移動禁止[←を消せ]
        ''' </summary>
        Value6 = &HC
        ''' <summary>
        ''' Season codes for the four flags (field index plus one, Flag1 to Flag4): spring, summer,
        ''' autumn and winter. GetTournamentEntries picks one by month and tests that flag.
        ''' </summary>
        _Spring_ = &H3
        _Summer_ = &H4
        _Fall_ = &H5
        _Winter_ = &H6
    End Enum
#End Region

#Region "メンバー変数"
    Private _id As Integer
    Private _label As String
    Private _flag1 As Boolean
    Private _flag2 As Boolean
    Private _flag3 As Boolean
    Private _flag4 As Boolean
    Private _value1 As Integer
    Private _value2 As Integer
    Private _value3 As Integer
    Private _value4 As Integer
    Private _value5 As Integer
    Private _value6 As Integer
#End Region

#Region "初期化()"
    ''' <summary>
    ''' Needs at least 12 fields in this order: id, label, four Booleans, six integers. The listed
    ''' comments name only the id and the six integer fields, while the label and flags fill fields
    ''' 1 to 5. A missing or unparsable field throws after the earlier fields were overwritten.
    ''' </summary>
    Public Sub LoadFromText(ByVal text As String)
        '行番号
        '封じかたの段落ID {...}
        '下書き記述がある[←を消せ][←を消せ][←を消せ] [←を消せ]
        '章分けあり[←を消せ]
        '研究盤を開いていない[←を消せ]
        '抽象移動禁止[←を消せ]
        '行移動禁止[←を消せ]
        Dim sp() As String = text.Split(CChar(","))
        _id = CInt(sp(0))
        _label = CStr(sp(1))
        ' CBool accepts "True", "False" or a number, where "0" is False and any other number is
        ' True.
        _flag1 = CBool(sp(2))
        _flag2 = CBool(sp(3))
        _flag3 = CBool(sp(4))
        _flag4 = CBool(sp(5))
        _value1 = CInt(sp(6))
        _value2 = CInt(sp(7))
        _value3 = CInt(sp(8))
        _value4 = CInt(sp(9))
        _value5 = CInt(sp(10))
        _value6 = CInt(sp(11))
    End Sub
#End Region


#Region "プロパティ()"
    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property Label() As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Flag1() As Boolean
        Get
            Return _flag1
        End Get
    End Property
    Public ReadOnly Property Flag2() As Boolean
        Get
            Return _flag2
        End Get
    End Property
    Public ReadOnly Property Flag3() As Boolean
        Get
            Return _flag3
        End Get
    End Property
    Public ReadOnly Property Flag4() As Boolean
        Get
            Return _flag4
        End Get
    End Property
    ''' <summary>
    ''' 封じかたの段落ID {...}
    ''' </summary>
    Public ReadOnly Property Value1() As Integer
        Get
            Return _value1
        End Get
    End Property
    ''' <summary>
    ''' 下書き記述がある[←を消せ][←を消せ][←を消せ] [←を消せ]
    ''' </summary>
    Public ReadOnly Property Value2() As Integer
        Get
            Return _value2
        End Get
    End Property
    ''' <summary>
    ''' 章分けあり[←を消せ]
    ''' </summary>
    Public ReadOnly Property Value3() As Integer
        Get
            Return _value3
        End Get
    End Property
    ''' <summary>
    ''' 研究盤を開いていない[←を消せ]
    ''' </summary>
    Public ReadOnly Property Value4() As Integer
        Get
            Return _value4
        End Get
    End Property
    ''' <summary>
    ''' 抽象移動禁止[←を消せ]
    ''' </summary>
    Public ReadOnly Property Value5() As Integer
        Get
            Return _value5
        End Get
    End Property
    ''' <summary>
    ''' 行移動禁止[←を消せ]
    ''' </summary>
    Public ReadOnly Property Value6() As Integer
        Get
            Return _value6
        End Get
    End Property
    ''' <summary>
    ''' Label and the four flags cannot be read here. Unlisted numbers, 2 to 6 included, return 0.
    ''' </summary>
    Public Function GetValue(ByVal slot As SlotRecord.SlotField) As Integer
        Dim result As Integer = 0
        Select Case slot
            Case SlotField.Id
                result = _id
            Case SlotField.Value1
                result = _value1
            Case SlotField.Value2
                result = _value2
            Case SlotField.Value3
                result = _value3
            Case SlotField.Value4
                result = _value4
            Case SlotField.Value5
                result = _value5
            Case SlotField.Value6
                result = _value6
        End Select
        Return result
    End Function
#End Region
End Class
