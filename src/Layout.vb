Public Class Point3
    Private _x As Integer
    Private _y As Integer
    Private _z As Integer
    ''' <summary>
    ''' タイプ番号,bgデータ番号,パラメータ（未使用）
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Parse(ByVal line As String)
        Dim text As String = line
        Dim parts As String()
        parts = text.Split(",")
        ' Each field is converted implicitly from text, so a line such as "3,12,0" gives X=3, Y=12
        ' and Z=0; a line with fewer than three commas-separated parts throws on the missing
        ' index, a non-numeric part throws on conversion, and any parts after the third are
        ' ignored.
        _x = parts(0)
        _y = parts(1)
        _z = parts(2)
    End Sub

    ''' <summary>
    ''' Members are numbered from 1, while Parse reads its columns from index 0, so First selects
    ''' column 0.
    ''' </summary>
    Public Enum Axis
        First = 1
        Second = 2
        Third = 3
    End Enum
    Public ReadOnly Property X As Integer
        Get
            Return _x
        End Get
    End Property
    Public ReadOnly Property Y As Integer
        Get
            Return _y
        End Get
    End Property
    Public ReadOnly Property Z As Integer
        Get
            Return _z
        End Get
    End Property
    ''' <summary>
    ''' First is X (the type number the record is keyed by), Second is Y (the bg data number) and
    ''' Third is Z (the parameter). Any other number returns 0.
    ''' </summary>
    Public Function GetStatus(ByVal axis As Axis) As Integer
        Dim result As Integer = 0
        Select Case axis
            Case Axis.First
                result = _x
            Case Axis.Second
                result = _y
            Case Axis.Third
                result = _z
        End Select
        Return result
    End Function
End Class

Public Class Layout
    Private _slot0 As Integer
    Private _slot1 As Integer
    Private _slot2 As Integer
    Private _slot3 As Integer
    Private _slot4 As Integer
    Private _slot5 As Integer
    Private _slot6 As Integer
    Private _slot7 As Integer
    Private _slot8 As Integer
    Private _slot9 As Integer
    Private _slot10 As Integer
    Private _slot11 As Integer
    Private _slot12 As Integer
    ''' <summary>
    ''' オバケタイプ,登場イベントタイプ,登場条件針路線１（未使用）,登場条件針路転換１（未使用）,登場条件針路現在値１（未使用）,登場条件針路線２（未使用）,登場条件針路転換２（未使用）,登場条件針路現在値２（未使用）,登場条件針路線３（未使用）,登場条件針路転換３（未使用）,登場条件針路現在値３（未使用）,登場条件灯台ビーコンID１（未使用）,登場条件灯台ビーコンID２（未使用）
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Parse(ByVal line As String)
        Dim text As String = line
        Dim parts As String()
        ' Needs at least thirteen comma-separated parts; parts(0) to parts(12) fill _slot0 to
        ' _slot12 in order, extra parts are ignored, and a shorter line throws before the later
        ' fields are set.
        parts = text.Split(",")
        _slot0 = parts(0)
        _slot1 = parts(1)
        _slot2 = parts(2)
        _slot3 = parts(3)
        _slot4 = parts(4)
        _slot5 = parts(5)
        _slot6 = parts(6)
        _slot7 = parts(7)
        _slot8 = parts(8)
        _slot9 = parts(9)
        _slot10 = parts(10)
        _slot11 = parts(11)
        _slot12 = parts(12)
    End Sub

    ''' <summary>
    ''' Thirteen members valued 1 to 13, the same count as the thirteen columns Parse stores, which
    ''' are numbered from 0 in the field names.
    ''' </summary>
    Public Enum SlotIndex
        Slot1 = 1 '体験版（おばけ）
        Slot2 = 2 '雪女（おばけ）
        Slot3 = 3 '一つ目小僧（おばけ）
        Slot4 = 4 '子泣き爺（おばけ）
        Slot5 = 5 '一反木綿（おばけ）
        Slot6 = 6 '幽霊（おばけ）
        Slot7 = 7 'ネクロマンサー（おばけ）
        Slot8 = 8 '波？？？（おばけ）
        Slot9 = 9 '牙？？？？（おばけ）
        Slot10 = 10 '妖霊（おばけ）
        Slot11 = 11 '影（おばけ）
        Slot12 = 12 '異空間へのポータル
        Slot13 = 13 '体験版リザルト
    End Enum
    Public ReadOnly Property Slot0 As Integer
        Get
            Return _slot0
        End Get
    End Property
    Public ReadOnly Property Slot1 As Integer
        Get
            Return _slot1
        End Get
    End Property
    Public ReadOnly Property Slot2 As Integer
        Get
            Return _slot2
        End Get
    End Property
    Public ReadOnly Property Slot3 As Integer
        Get
            Return _slot3
        End Get
    End Property
    Public ReadOnly Property Slot4 As Integer
        Get
            Return _slot4
        End Get
    End Property
    Public ReadOnly Property Slot5 As Integer
        Get
            Return _slot5
        End Get
    End Property
    Public ReadOnly Property Slot6 As Integer
        Get
            Return _slot6
        End Get
    End Property
    Public ReadOnly Property Slot7 As Integer
        Get
            Return _slot7
        End Get
    End Property
    Public ReadOnly Property Slot8 As Integer
        Get
            Return _slot8
        End Get
    End Property
    Public ReadOnly Property Slot9 As Integer
        Get
            Return _slot9
        End Get
    End Property
    Public ReadOnly Property Slot10 As Integer
        Get
            Return _slot10
        End Get
    End Property
    Public ReadOnly Property Slot11 As Integer
        Get
            Return _slot11
        End Get
    End Property
    Public ReadOnly Property Slot12 As Integer
        Get
            Return _slot12
        End Get
    End Property
End Class

Public Class Cell
    Private _row As Integer
    Private _column As Integer
    ''' <summary>
    ''' Holds the value exposed as Level and changed by Adjust; it is separate from _weight, which
    ''' is a plain stored number.
    ''' </summary>
    Private _counter As BoundedCounter
    Private _weight As Integer
    Private _id As Integer
    ''' <summary>
    ''' Writes id, row, column, weight and counter value in the order the string constructor reads
    ''' them back, e.g. id 5, row 2, column 7, weight 30, counter 40 gives "5;2;7;30;40".
    ''' </summary>
    Public Function Serialize() As String
        Dim parts(4) As String
        parts(0) = _id
        parts(1) = _row
        parts(2) = _column
        parts(3) = _weight
        parts(4) = _counter.ReadValue()
        Return Join(parts, ";")
    End Function
    Public Sub New(ByVal line As String)
        Dim text As String = line
        Dim parts As String()
        ' Expects the five semicolon-separated fields that Serialize produces; a shorter line
        ' throws on the missing index.
        parts = text.Split(";")
        _id = parts(0)
        _row = parts(1)          'マップX
        _column = parts(2)       'マップY
        _weight = parts(3)       '現在値
        ' The counter is named from row and column joined by a colon, so row 2 and column 7 give
        ' "2:7".
        _counter = New BoundedCounter(_row & ":" & _column, 0, "")
        ' Here Maximum is set to 100 before the saved level is written, whereas the other
        ' constructor writes 0 first and sets Maximum afterwards.
        _counter.Maximum = 100
        _counter.WriteValue(CInt(parts(4)))
    End Sub
    ''' <summary>
    ''' Builds a fresh cell whose counter starts at 0, as opposed to the string constructor, which
    ''' restores a saved counter value.
    ''' </summary>
    Public Sub New(ByVal cellId As Integer, ByVal cellRow As Integer, ByVal cellColumn As Integer, ByVal cellWeight As Integer)
        _id = cellId
        _row = cellRow 'マップX
        _column = cellColumn 'マップY
        _weight = cellWeight '現在値
        _counter = New BoundedCounter(cellRow & ":" & cellColumn, 0, "")
        _counter.WriteValue(0)
        _counter.Maximum = 100
    End Sub
    ''' <summary>
    ''' Passes the amount straight to the counter's Advance, so Level afterwards reports whatever
    ''' value the counter then holds.
    ''' </summary>
    Public Sub Adjust(ByVal amount As Integer)
        _counter.Advance(amount)
    End Sub
    Public ReadOnly Property Id As Integer
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property Row As Integer
        Get
            Return _row
        End Get
    End Property
    Public ReadOnly Property Column As Integer
        Get
            Return _column
        End Get
    End Property
    ''' <summary>
    ''' Reads the counter on each call rather than caching, so it reflects every Adjust made since
    ''' construction.
    ''' </summary>
    Public ReadOnly Property Level As Integer
        Get
            Return CInt(_counter.ReadValue())
        End Get
    End Property
    ''' <summary>
    ''' The only settable property; changing it leaves the counter and Level untouched, and
    ''' Serialize writes the new value.
    ''' </summary>
    Public Property Weight As Integer
        Get
            Return _weight
        End Get
        Set(ByVal value As Integer)
            _weight = value
        End Set
    End Property
End Class
