''' <summary>
''' Reads a five-integer record from a comma-separated line and builds a BoundedCounter from it,
''' then exposes that counter through a few write and read calls. LoadFromText must run first,
''' because it is the only place the counter is created. Until then, Reset, Complete, SetCellValue,
''' GetText and IsComplete reach a Nothing field and throw NullReferenceException.
''' </summary>
Public Class CounterRecord
#Region "定数宣言"
    ''' <summary>
    ''' Each slot number is the line part plus one, so Value3, which is number 4, reads part 3.
    ''' </summary>
    Public Enum CounterSlot
        ''' <summary>
        ''' 個数
        ''' </summary>
        Id = &H1
        ''' <summary>
        ''' 元素
        ''' </summary>
        Value1 = &H2
        ''' <summary>
        ''' 使用状況
        ''' </summary>
        Value2 = &H3
        ''' <summary>
        ''' 持ち主のID
        ''' </summary>
        Value3 = &H4
        ''' <summary>
        ''' 接続状況
        ''' </summary>
        Value4 = &H5
    End Enum
#End Region

#Region "メンバー変数"
    Private _id As Integer
    Private _value1 As Integer
    Private _value2 As Integer
    Private _value3 As Integer
    Private _value4 As Integer
    ''' <summary>
    ''' _value1:_value3
    ''' </summary>
    Private _counter As BoundedCounter
#End Region

#Region "初期化"
    Public Sub Reset()
        _counter.WriteValue(0)
    End Sub
    Public Sub Complete()
        _counter.WriteValue(1)
    End Sub
    Public Sub SetCellValue(ByVal text As String)
        _counter.WriteValue(CInt(text))
    End Sub
    Public Function GetText() As String
        ' Gives the id and the counter value joined by a semicolon, such as "3;1". SetCellValue
        ' takes only the value, so a caller restoring from this text must pass just the part after
        ' the semicolon.
        Return _id & ";" & _counter.ReadValue()
    End Function
    Public Sub LoadFromText(ByVal text As String)
        '個数
        '元素
        '使用状況
        '持ち主のID
        '接続状況
        Dim sp() As String = text.Split(CChar(","))
        _id = CInt(sp(0))
        _value1 = CInt(sp(1))
        _value2 = CInt(sp(2))
        _value3 = CInt(sp(3))
        _value4 = CInt(sp(4))
        ' The counter is named from Value1 and Value3 with a colon between them, so Value1 = 7 and
        ' Value3 = 12 give "7:12". Each call builds a new counter, which discards the previous one
        ' and anything written to it.
        _counter = New BoundedCounter(_value1 & ":" & _value3, 0, "")
    End Sub
#End Region

#Region "プロパティ"
    Public ReadOnly Property IsComplete() As Boolean
        Get
            Dim result As Boolean
            ' Only a value of exactly 1 counts as complete; 0, 2 or any other value reads False.
            If _counter.ReadValue() = 1 Then
                result = True
            Else
                result = False
            End If
            Return result
        End Get
    End Property
    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property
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
    Public Function GetValue(ByVal slot As CounterRecord.CounterSlot) As Integer
        ' A slot outside the five listed returns 0, which cannot be told apart from a stored 0.
        Dim result As Integer = 0
        Select Case slot
            Case CounterRecord.CounterSlot.Id
                result = _id
            Case CounterRecord.CounterSlot.Value1
                result = _value1
            Case CounterRecord.CounterSlot.Value2
                result = _value2
            Case CounterRecord.CounterSlot.Value3
                result = _value3
            Case CounterRecord.CounterSlot.Value4
                result = _value4
        End Select
        Return result
    End Function
#End Region
End Class
