''' <summary>
''' Loads an id, a label, ten integers and a done flag from one comma-separated line, together with
''' a BoundedCounter named by the label whose Maximum is set to 999. LoadFromText must run before
''' any counter call, since it creates the counter, and it then writes 0 to it. After that, Advance
''' steps the counter by 1, Reset writes 0, SetCellValue writes a parsed number, and CellValue and
''' GetText read the counter back. IsDone comes only from the line and is not tied to the counter.
''' </summary>
Public Class ProgressRecord
#Region "定数宣言"
    ''' <summary>
    ''' Slot numbers are the line part plus one, with 2 left for the label. Value10 is 12 for part
    ''' 11, and the done flag at part 12 has no slot.
    ''' </summary>
    Public Enum ProgressSlot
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
        ''' <summary>
        ''' [使用ログ]消費可能な数だけ消費する(現在Bit)||消費可能な数だけ消費する(初期値)||使用しない行へ||[消費数]失ったら使用しない||追加分HP継続回復量||追加分MP継続回復量||追加分BP継続回復量||(初期値None)解除されるバッドステータス1||(初期値None)解除されるバッドステータス2||(初期値None)解除されるバッドステータス3||(初期値None)解除されるバッドステータス4||(初期値None)解除されるバッドステータス5||HP回復効果終了まで使用しない||MP回復効果終了まで使用しない||BP回復効果終了まで使用しない||同名の効果を指定されたターンに消費する||使用後の装着遷移[←を消せ]-1[←を消せ]||装着元において使用後の装着記録を消す
        ''' </summary>
        Value10 = &HC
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
    Private _value10 As Integer
    Private _isDone As Boolean
    Private _counter As BoundedCounter
#End Region

#Region "初期化()"
    Public Sub SetCellValue(ByVal text As String)
        ' Takes only the number after the semicolon in GetText's output; non-numeric text throws
        ' InvalidCastException.
        _counter.WriteValue(CInt(text))
    End Sub
    Public Function GetText() As String
        ' Joins the id and the counter value with a semicolon.
        Return _id & ";" & _counter.ReadValue()
    End Function
    Public Sub Advance()
        ' Moves the counter forward by 1 through the counter's own Advance, not by a read and a
        ' write here.
        _counter.Advance(1)
    End Sub
    Public Sub Reset()
        _counter.WriteValue(0)
    End Sub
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
        '[使用ログ]消費可能な数だけ消費する(現在Bit)||消費可能な数だけ消費する(初期値)||使用しない行へ
        '||[消費数]失ったら使用しない
        '||追加分HP継続回復量||追加分MP継続回復量||追加分BP継続回復量
        '||(初期値None)解除されるバッドステータス1||(初期値None)解除されるバッドステータス2
        '||(初期値None)解除されるバッドステータス3||(初期値None)解除されるバッドステータス4
        '||(初期値None)解除されるバッドステータス5
        '||HP回復効果終了まで使用しない||MP回復効果終了まで使用しない||BP回復効果終了まで使用しない
        '||同名の効果を指定されたターンに消費する||使用後の装着遷移[←を消せ]-1[←を消せ]||装着元において使用後の装着記録を消す
        Dim sp() As String = text.Split(CChar(","))
        ' Needs thirteen parts: the id, the label, Value1 to Value10, then the done flag. Fewer
        ' parts throw IndexOutOfRangeException.
        _id = CInt(sp(0))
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
        _value10 = CInt(sp(11))
        ' CBool reads "True" or "False" in any case, or numeric text, where "0" is False and any
        ' other number is True.
        _isDone = CBool(sp(12))
        ' Replaces any earlier counter, so a reload discards the old count.
        _counter = New BoundedCounter(_label, 0, "")
        ' Maximum is set before the first write, so the 0 written next already falls under the 999
        ' setting.
        _counter.Maximum = 999
        _counter.WriteValue(0)
    End Sub
#End Region

#Region "プロパティ"
    Public ReadOnly Property CellValue() As Integer
        Get
            ' This is the same counter value that GetText writes after the semicolon: with id 6
            ' and a count of 15, CellValue is 15 and GetText gives "6;15".
            Return CInt(_counter.ReadValue())
        End Get
    End Property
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
    Public ReadOnly Property Value10() As Integer
        Get
            Return _value10
        End Get
    End Property
    Public ReadOnly Property IsDone() As Boolean
        Get
            ' Set only by LoadFromText from part 12; Advance, Reset and SetCellValue leave it
            ' unchanged.
            Return _isDone
        End Get
    End Property
    Public Function GetValue(ByVal slot As ProgressRecord.ProgressSlot) As Integer
        ' Stays 0 for a number outside ProgressSlot, such as 2.
        Dim result As Integer = 0
        Select Case slot
            Case ProgressSlot.Id
                result = _id
            Case ProgressSlot.Value1
                result = _value1
            Case ProgressSlot.Value2
                result = _value2
            Case ProgressSlot.Value3
                result = _value3
            Case ProgressSlot.Value4
                result = _value4
            Case ProgressSlot.Value5
                result = _value5
            Case ProgressSlot.Value6
                result = _value6
            Case ProgressSlot.Value7
                result = _value7
            Case ProgressSlot.Value8
                result = _value8
            Case ProgressSlot.Value9
                result = _value9
            Case ProgressSlot.Value10
                result = _value10
        End Select
        Return result
    End Function
#End Region

End Class
