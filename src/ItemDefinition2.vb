''' <summary>
''' Holds one item record parsed from a comma-separated line, plus a counter-backed flag created
''' fresh at parse time. ParseFromString must run first, because it is the only place that creates
''' _flag, and SyncFlag, SetFlagOn, IsFlagSet and ToSaveString all read or write that counter. The
''' numeric fields can be read through read-only properties or through GetField with an ItemField
''' key.
''' </summary>
Public Class ItemDefinition2

    Private _id As Integer
    Private _name As String
    Private _category As Integer
    Private _price As Integer
    Private _level As Integer
    Private _rank As Integer
    Private _stock As Integer
    ''' <summary>
    ''' Stays Nothing until ParseFromString builds it, and this class only ever writes the values 0
    ''' and 1 to it.
    ''' </summary>
    Private _flag As BoundedCounter

    Private _limit As Integer

    ''' <summary>
    ''' 新規に初期値を入れ込む
    ''' </summary>
    Public Sub SyncFlag()
        ' The reset to 0 comes first, so every id other than 1 ends unflagged and id 1 ends with
        ' the value 1.
        _flag.WriteValue(0)
        If _id = 1 Then
            _flag.WriteValue(1)
        End If
    End Sub
    ''' <summary>
    ''' データを文字形式にて作成
    ''' </summary>
    Public Function ToSaveString() As String
        ' Writes only the id and the current counter value, joined by a semicolon: id 5 with the
        ' flag on gives "5;1".
        Return _id & ";" & _flag.ReadValue()
    End Function

    ''' <summary>
    ''' フラグを立てる
    ''' </summary>
    Public Sub SetFlagOn()
        _flag.WriteValue(1)
    End Sub

    ''' <summary>
    ''' Needs at least nine comma-separated fields or the indexing throws, and CInt throws on a
    ''' non-numeric field. Column index 7 is skipped, and the flag always starts at 0 whatever the
    ''' text holds.
    ''' </summary>
    Public Sub ParseFromString(_元 As String)

        Dim _A() As String = _元.Split(","c)

        _id = CInt(_A(0))
        _name = _A(1)
        _category = CInt(_A(2))
        _price = CInt(_A(3))
        _level = CInt(_A(4))
        _rank = CInt(_A(5))
        _stock = CInt(_A(6))
        _flag = New BoundedCounter(_name, 0, "")
        _flag.WriteValue(0)
        _limit = CInt(_A(8))
    End Sub


    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property Category() As Integer
        Get
            Return _category
        End Get
    End Property
    Public ReadOnly Property Price() As Integer
        Get
            Return _price
        End Get
    End Property
    Public ReadOnly Property Level() As Integer
        Get
            Return _level
        End Get
    End Property
    Public ReadOnly Property Rank() As Integer
        Get
            Return _rank
        End Get
    End Property
    Public ReadOnly Property Stock() As Integer
        Get
            Return _stock
        End Get
    End Property

    Public ReadOnly Property IsFlagSet() As Boolean
        Get
            ' Any stored value other than exactly 1 reads as not set.
            If _flag.ReadValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Limit() As Integer
        Get
            Return _limit
        End Get
    End Property
    ''' <summary>
    ''' 情報取得関数(一般)
    ''' </summary>
    Public Function GetField(_引数 As ItemField) As Integer
        ' Stays 0 when the argument matches no case, for example the value 2 cast to ItemField.
        Dim _A As Integer = 0
        Select Case _引数
            Case ItemField.Id
                _A = _id
            Case ItemField.Category
                _A = _category
            Case ItemField.Price
                _A = _price
            Case ItemField.Level
                _A = _level
            Case ItemField.Rank
                _A = _rank
            Case ItemField.Stock
                _A = _stock
            Case ItemField.Limit
                _A = _limit
        End Select
        Return _A
    End Function

    ''' <summary>
    ''' 参照受渡返し用
    ''' </summary>
    Public Enum ItemField As Integer
        Id = 1
        Category = 3
        Price = 4
        Level = 5
        Rank = 6
        Stock = 7
        Limit = 9
    End Enum


End Class
