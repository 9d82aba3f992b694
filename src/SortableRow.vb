''' <summary>
''' Holds one row of cells in three parallel arrays (text, integer value and an alternate string),
''' indexed from 0 to the size given at construction. Out-of-range reads return "" or 0 and
''' out-of-range writes are ignored, so RowComparer can ask for any column number without range
''' checks.
''' </summary>
Public Class SortableRow

    Dim texts() As String
    Dim values() As Integer
    Dim upperBound As Integer
    Dim alternates() As String

    Public Function JoinTexts(Optional ByVal separator As String = ";") As String
        Return String.Join(separator, texts)
    End Function

    Public Sub New(ByVal size As Integer)
        ' ReDim takes an upper bound, so New(3) makes four cells, indices 0 to 3.
        ReDim texts(size), values(size), alternates(size)
        upperBound = size
        For i As Integer = 0 To upperBound
            texts(i) = ""
            values(i) = 0
            ' Alternates start as "0", unlike texts, which start as "".
            alternates(i) = "0"
        Next
    End Sub

    ''' <summary>
    ''' As the default property it allows the row(i) form that RowComparer uses for its tie-break.
    ''' </summary>
    Default Public Property Value(ByVal index As Integer) As Integer
        Get
            If index < 0 OrElse index > upperBound Then
                Return 0
            Else
                Return values(index)
            End If
        End Get
        Set(ByVal newValue As Integer)
            If index >= 0 AndAlso index <= upperBound Then
                values(index) = newValue
            End If
        End Set
    End Property

    Public Function GetText(ByVal index As Integer) As String
        If index < 0 OrElse index > upperBound Then
            Return ""
        Else
            Return texts(index)
        End If
    End Function

    Public Sub SetText(ByVal index As Integer, ByVal newValue As String)
        If index >= 0 AndAlso index <= upperBound Then
            texts(index) = newValue
        End If
    End Sub

    Public Function GetAlternate(ByVal index As Integer) As String
        If index < 0 OrElse index > upperBound Then
            Return ""
        Else
            Return alternates(index)
        End If
    End Function

    Public Sub SetAlternate(ByVal index As Integer, ByVal newValue As String)
        If index >= 0 AndAlso index <= upperBound Then
            alternates(index) = newValue
        End If
    End Sub

End Class
