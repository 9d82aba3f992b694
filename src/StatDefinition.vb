''' <summary>
''' Holds one stat record parsed from a comma-separated line of seven fields: an integer id, a name
''' and five integers. The numbers can be read through named properties or through GetValue with a
''' StatField key, and the name only through StatName.
''' </summary>
Public Class StatDefinition

    Private _statId As Integer
    Private _statName As String
    Private _valueA As Integer
    Private _valueB As Integer
    Private _valueC As Integer
    Private _valueD As Integer
    Private _valueE As Integer
    Public Sub ParseFromString(_元 As String)

        ' Fewer than seven fields makes the indexing throw, and a non-numeric number field makes
        ' CInt throw; any extra fields are ignored.
        Dim _A() As String = _元.Split(","c)

        _statId = CInt(_A(0))
        _statName = _A(1)
        _valueA = CInt(_A(2))
        _valueB = CInt(_A(3))
        _valueC = CInt(_A(4))
        _valueD = CInt(_A(5))
        _valueE = CInt(_A(6))

    End Sub

    Public ReadOnly Property StatId() As Integer
        Get
            Return _statId
        End Get
    End Property
    Public ReadOnly Property StatName() As String
        Get
            Return _statName
        End Get
    End Property
    Public ReadOnly Property ValueA() As Integer
        Get
            Return _valueA
        End Get
    End Property
    Public ReadOnly Property ValueB() As Integer
        Get
            Return _valueB
        End Get
    End Property
    Public ReadOnly Property ValueC() As Integer
        Get
            Return _valueC
        End Get
    End Property
    Public ReadOnly Property ValueD() As Integer
        Get
            Return _valueD
        End Get
    End Property
    Public ReadOnly Property ValueE() As Integer
        Get
            Return _valueE
        End Get
    End Property
    ''' <summary>
    ''' 情報取得関数(一般)
    ''' </summary>
    Public Function GetValue(_引数 As StatField) As Integer
        ' An argument that matches no case returns 0, including 2, which is the position of the
        ' name column.
        Dim _A As Integer = 0
        Select Case _引数
            Case StatField.Id
                _A = _statId
            Case StatField.ValueA
                _A = _valueA
            Case StatField.ValueB
                _A = _valueB
            Case StatField.ValueC
                _A = _valueC
            Case StatField.ValueD
                _A = _valueD
            Case StatField.ValueE
                _A = _valueE
        End Select
        Return _A
    End Function


    ''' <summary>
    ''' The values are one-based column positions, so ValueA = 3 reads column index 2 of the parsed
    ''' line.
    ''' </summary>
    Public Enum StatField As Integer
        Id = 1
        ValueA = 3
        ValueB = 4
        ValueC = 5
        ValueD = 6
        ValueE = 7
    End Enum
End Class
