''' <summary>
''' Loads an id, a label and nine integers from one comma-separated line, plus a BoundedCounter
''' named by the label that callers set and read. LoadFromText fills the fields, creates the counter
''' and writes 0 to it. After that, Finish writes 1, Reset writes 0 and SetCellValue writes any
''' parsed number. IsFull is True only while the counter reads 1, and GetText gives the id with the
''' counter value. Every counter call throws NullReferenceException until LoadFromText has run.
''' </summary>
Public Class EnergyRecord
#Region "定数宣言"
    ''' <summary>
    ''' Slot numbers are the line part plus one. Id is 1 for part 0, number 2 is left for the label,
    ''' and Value6 is 8 for part 7.
    ''' </summary>
    Public Enum EnergySlot
        ''' <summary>
        ''' 護符の魔術を刻まれているID
        ''' </summary>
        Id = &H1
        ''' <summary>
        ''' [←を消せ]石|薬品|魔導書[←を消せ]
        ''' </summary>
        Value1 = &H3
        ''' <summary>
        ''' 使われるID
        ''' </summary>
        Value2 = &H4
        ''' <summary>
        ''' 消費するMP
        ''' </summary>
        Value3 = &H5
        ''' <summary>
        ''' 消費するHP
        ''' </summary>
        Value4 = &H6
        ''' <summary>
        ''' 消費するBP
        ''' </summary>
        Value5 = &H7
        ''' <summary>
        ''' 基本的な効力
        ''' </summary>
        Value6 = &H8
        ''' <summary>
        ''' 追加分のMP回復量
        ''' </summary>
        Value7 = &H9
        ''' <summary>
        ''' 追加分のHP回復量
        ''' </summary>
        Value8 = &HA
        ''' <summary>
        ''' 追加分のBP回復量
        ''' </summary>
        Value9 = &HB
    End Enum
#End Region

#Region "メンバー変数"
    Private _id As Integer
    Private _label As String
    Private _value1 As Integer
    Private _value2 As Integer
    Private _value3 As Integer
    Private _value4 As Integer
    Private _value5 As Integer
    Private _value6 As Integer
    Private _value7 As Integer
    Private _value8 As Integer
    Private _value9 As Integer
    Private _counter As BoundedCounter
#End Region

#Region "初期化()"
    Public Sub LoadFromText(ByVal text As String)
        '護符の魔術を刻まれているID
        '[←を消せ]石|薬品|魔導書[←を消せ]
        '使われるID
        '消費するMP
        '消費するHP
        '消費するBP
        '基本的な効力
        '追加分のMP回復量
        '追加分のHP回復量
        '追加分のBP回復量
        Dim sp() As String = text.Split(CChar(","))
        ' Needs eleven parts: the id, the label, then Value1 to Value9. Fewer parts throw
        ' IndexOutOfRangeException, and a non-number in a numeric part throws
        ' InvalidCastException.
        _id = CInt(sp(0))
        ' A label containing a comma is split along with the line, which shifts every later part
        ' by one.
        _label = CStr(sp(1))
        _value1 = CInt(sp(2))
        _value2 = CInt(sp(3))
        _value3 = CInt(sp(4))
        _value4 = CInt(sp(5))
        _value5 = CInt(sp(6))
        _value6 = CInt(sp(7))
        _value7 = CInt(sp(8))
        _value8 = CInt(sp(9))
        _value9 = CInt(sp(10))
        ' Replaces any earlier counter, so reloading discards the old value.
        _counter = New BoundedCounter(_label, 0, "")
        ' Starts the counter at 0, the same value that Reset writes.
        _counter.WriteValue(0)
    End Sub
#End Region
    ''' <summary>
    ''' 復帰素材
    ''' </summary>
    Public Function GetText() As String
        ' The output is the id, a semicolon and the counter value, such as "4;0". SetCellValue
        ' expects only the part after the semicolon.
        Return _id & ";" & _counter.ReadValue()
    End Function
    ''' <summary>
    ''' 復帰素材
    ''' </summary>
    Public Sub SetCellValue(ByVal text As String)
        ' CInt rounds a decimal with halves going to even, so "1.5" gives 2 and "0.5" gives 0.
        _counter.WriteValue(CInt(text))
    End Sub
#Region "初期化 [1]"
    Public Sub Finish()
        _counter.WriteValue(1)
    End Sub
    ''' <summary>
    ''' Clears the completion counter back to 0, so IsFull reads False again (a new world).
    ''' </summary>
    Public Sub Reset()
        _counter.WriteValue(0)
    End Sub
#End Region

#Region "プロパティ"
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
    ''' <summary>
    ''' 1か否か
    ''' </summary>
    Public ReadOnly Property IsFull() As Boolean
        Get
            Dim result As Boolean
            ' Exactly 1 means full; 0 or any value above 1 reads False.
            If _counter.ReadValue() = 1 Then
                result = True
            Else
                result = False
            End If
            Return result
        End Get
    End Property
    Public Function GetValue(ByVal slot As EnergyRecord.EnergySlot) As Integer
        ' The result stays 0 for a number that is not in EnergySlot, such as 2.
        Dim result As Integer = 0
        Select Case slot
            Case EnergySlot.Id
                result = _id
            Case EnergySlot.Value1
                result = _value1
            Case EnergySlot.Value2
                result = _value2
            Case EnergySlot.Value3
                result = _value3
            Case EnergySlot.Value4
                result = _value4
            Case EnergySlot.Value5
                result = _value5
            Case EnergySlot.Value6
                result = _value6
            Case EnergySlot.Value7
                result = _value7
            Case EnergySlot.Value8
                result = _value8
            Case EnergySlot.Value9
                result = _value9
        End Select
        Return result
    End Function
#End Region
End Class
