''' <summary>
''' Reads four integers from one comma-separated line and returns them by property or by ScoreSlot
''' number, where each slot number is the line part plus one.
''' </summary>
Public Class ScoreRecord
#Region "定数宣言"
    Public Enum ScoreSlot
        ''' <summary>
        ''' 契約書保持主のキャラID
        ''' </summary>
        Value1 = &H1
        ''' <summary>
        ''' 契約書保持主の名前
        ''' </summary>
        Value2 = &H2
        ''' <summary>
        ''' 契約書に刻まれた内容のキャラID
        ''' </summary>
        Value3 = &H3
        ''' <summary>
        ''' 契約書に刻まれた内容のキャラの名前
        ''' </summary>
        Value4 = &H4
    End Enum
#End Region

#Region "メンバー変数"
    Private _value1 As Integer
    Private _value2 As Integer
    Private _value3 As Integer
    Private _value4 As Integer
#End Region

#Region "初期化"
    ''' <summary>
    ''' Every part, the second and fourth included, goes through CInt, so each must be numeric text
    ''' or InvalidCastException is thrown. A failure midway leaves the earlier fields already set.
    ''' </summary>
    Public Sub LoadFromText(ByVal text As String)
        '「契約書保持主のキャラID」
        '「契約書保持主の名前」
        '「契約書に刻まれた内容のキャラID」
        '「契約書に刻まれた内容のキャラの名前」
        Dim sp() As String = text.Split(CChar(","))
        _value1 = CInt(sp(0))
        _value2 = CInt(sp(1))
        _value3 = CInt(sp(2))
        ' Needs four parts; any parts after the fourth are ignored.
        _value4 = CInt(sp(3))
    End Sub
#End Region

#Region "プロパティ"
    Public ReadOnly Property Value1() As Integer
        Get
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
    Public Function GetValue(ByVal slot As ScoreRecord.ScoreSlot) As Integer
        ' Stays 0 for any number outside 1 to 4.
        Dim result As Integer = 0
        Select Case slot
            ' ScoreSlot.Value1 is 1 and reads part 0, so the line "10,20,30,40" gives 10 here and
            ' 40 for Value4.
            Case ScoreRecord.ScoreSlot.Value1
                result = _value1
            Case ScoreRecord.ScoreSlot.Value2
                result = _value2
            Case ScoreRecord.ScoreSlot.Value3
                result = _value3
            Case ScoreRecord.ScoreSlot.Value4
                result = _value4
        End Select
        Return result
    End Function
#End Region
End Class
