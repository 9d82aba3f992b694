''' <summary>
''' Keeps four integers that travel as one backslash-separated line. New(text) splits the line and
''' reads the values in order, and ToSaveString joins them back the same way, so the two round-trip.
''' The parameterless constructor leaves all four at 0.
''' </summary>
Public Class GridRecord
#Region "メンバー変数"
    Private _value1 As Integer
    Private _value2 As Integer
    Private _value3 As Integer
    Private _value4 As Integer
#End Region

#Region "初期化()"
    Public Sub New()

    End Sub
    Public Sub New(ByVal text As String)
        ' In Visual Basic a backslash in a string literal is a plain character, not an escape, so
        ' this splits on a single backslash.
        Dim sp() As String = text.Split(CChar("\"))
        ' Needs four numeric parts; fewer throw IndexOutOfRangeException, and extra ones are
        ' ignored.
        _value1 = CInt(sp(0))
        _value2 = CInt(sp(1))
        _value3 = CInt(sp(2))
        _value4 = CInt(sp(3))
    End Sub
#End Region

#Region "プロパティ"
    Public Property Value1() As Integer
        Get
            Return _value1
        End Get
        Set(ByVal value As Integer)
            _value1 = value
        End Set
    End Property
    Public Property Value2() As Integer
        Get
            Return _value2
        End Get
        Set(ByVal value As Integer)
            _value2 = value
        End Set
    End Property
    Public Property Value3() As Integer
        Get
            Return _value3
        End Get
        Set(ByVal value As Integer)
            _value3 = value
        End Set
    End Property
    Public Property Value4() As Integer
        Get
            Return _value4
        End Get
        Set(ByVal value As Integer)
            _value4 = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Writes the four values joined by a backslash, the form New(text) reads back.
    ''' </summary>
    Public Function ToSaveString() As String
        ' For values 1, 2, 3 and -4 this gives 1\2\3\-4.
        Return _value1 & "\" & _value2 & "\" & _value3 & "\" & _value4
    End Function

End Class
