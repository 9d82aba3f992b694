''' <summary>
''' Reads five integers from one comma-separated line and exposes them as read-only properties.
''' RangeField numbers each value by its line part plus one, so Value4 is 4 for part 3.
''' </summary>
Public Class RangeRecord
#Region "定数宣言"
    Public Enum RangeField
        ''' <summary>
        ''' 契約者としての対象
        ''' </summary>
        Value1 = &H1
        ''' <summary>
        ''' 使用者としての対象
        ''' </summary>
        Value2 = &H2
        ''' <summary>
        ''' 記述技術BONUS
        ''' </summary>
        Value3 = &H3
        ''' <summary>
        ''' 使用対象
        ''' </summary>
        Value4 = &H4
        ''' <summary>
        ''' 使用数0時の記録遷移URL
        ''' </summary>
        Value5 = &H5
    End Enum
#End Region

#Region "メンバー変数"
    Private _value1 As Integer
    Private _value2 As Integer
    Private _value3 As Integer
    Private _value4 As Integer
    Private _value5 As Integer
#End Region

#Region "初期化"
    ''' <summary>
    ''' Needs five numeric parts. Fewer parts throw IndexOutOfRangeException, and a non-number
    ''' throws InvalidCastException; in either case, fields read before the failure keep their new
    ''' values.
    ''' </summary>
    Public Sub LoadFromText(ByVal text As String)
        '契約者としての対象
        '使用者としての対象
        '記述技術BONUS
        '使用対象
        '使用数0時の記録遷移URL
        Dim sp() As String = text.Split(CChar(","))
        _value1 = CInt(sp(0))
        _value2 = CInt(sp(1))
        _value3 = CInt(sp(2))
        _value4 = CInt(sp(3))
        ' Parts after the fifth are ignored.
        _value5 = CInt(sp(4))
    End Sub
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' 契約者としての対象
    ''' </summary>
    Public ReadOnly Property Value1() As Integer
        Get
            ' Stays 0 until LoadFromText runs, since no constructor reads a line.
            Return _value1
        End Get
    End Property
    ''' <summary>
    ''' 使用者としての対象
    ''' </summary>
    Public ReadOnly Property Value2() As Integer
        Get
            Return _value2
        End Get
    End Property
    ''' <summary>
    ''' 記述技術BONUS
    ''' </summary>
    Public ReadOnly Property Value3() As Integer
        Get
            Return _value3
        End Get
    End Property
    ''' <summary>
    ''' 使用対象
    ''' </summary>
    Public ReadOnly Property Value4() As Integer
        Get
            Return _value4
        End Get
    End Property
    ''' <summary>
    ''' 使用数0時の記録遷移URL
    ''' </summary>
    Public ReadOnly Property Value5() As Integer
        Get
            Return _value5
        End Get
    End Property
#End Region
End Class
