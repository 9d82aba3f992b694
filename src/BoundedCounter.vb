''' <summary>
''' Keeps an Int64 between Minimum and Maximum while holding it only in encoded form. WriteValue
''' clamps the number, turns its decimal text into UTF-16 bytes and passes them through
''' Helpers.EncodeWithKey with the stored key. It then scatters the result at distinct random slots
''' of a buffer filled with random bytes, recording each slot in positions. ReadValue gathers those
''' slots back in order, decodes them with the same key and parses the text. Both constructors size
''' the buffer and set the key before their first WriteValue, which needs both.
''' </summary>
Public Class BoundedCounter
    Dim storage() As Byte
    ''' <summary>
    ''' positions(i) is the storage index of the i-th encoded byte, and its length follows the
    ''' encoded length of the last write.
    ''' </summary>
    Dim positions() As Integer
    Dim cryptKey As String
    Dim maxValue As Int64 = 4294967296L
    Dim minValue As Int64 = 0
    Dim address As String

    '最大値
    Public Property Maximum As Int64
        Get
            Return maxValue
        End Get
        Set(ByVal value As Int64)
            ' Changing a bound does not touch the stored value; the new limit only applies on the
            ' next write.
            maxValue = value
        End Set
    End Property

    '最小値
    Public Property Minimum As Int64
        Get
            Return minValue
        End Get
        Set(ByVal value As Int64)
            minValue = value
        End Set
    End Property

    Public Sub Advance(ByVal amount As Int64)
        Dim current As Int64 = ReadValue()
        ' Saturates instead of going past the bound: with Maximum 4294967296 and a stored
        ' 4294967290, Advance(10) gives 4294967300, which is over, so Maximum is written.
        If current + amount > maxValue Then
            WriteValue(maxValue)
        Else
            WriteValue(current + amount)
        End If
    End Sub

    Public Sub Retreat(ByVal amount As Int64)
        Dim current As Int64 = ReadValue()
        If current - amount < minValue Then
            WriteValue(minValue)
        Else
            WriteValue(current - amount)
        End If
    End Sub

    Public Function ReadValue() As Int64
        '整理された配列を作る
        Dim ordered(UBound(positions)) As Byte
        For i As Integer = 0 To UBound(positions)
            ordered(i) = storage(positions(i))
        Next

        'ビット列変換と暗号解読
        Dim decoded() As Byte = Helpers.DecodeWithKey(ordered, cryptKey)

        '残った数値を返す
        Dim text As String = System.Text.Encoding.Unicode.GetString(decoded)
        Return CType(text, Long)

    End Function

    Public Sub WriteValue(ByVal value As Int64)
        Dim index As Integer
        Dim duplicate As Boolean

        ' Every write refills the whole buffer with noise first, so slots from the previous write
        ' no longer hold meaningful bytes.
        For index = 0 To UBound(storage)
            storage(index) = CType(Helpers.NextRandom(0, 255), Byte)
        Next

        '指定された数値制限
        If value > maxValue Then
            value = maxValue
        ElseIf value < minValue Then
            value = minValue
        End If

        'ビット列化して暗号化
        Dim plain() As Byte = System.Text.Encoding.Unicode.GetBytes(value.ToString())
        Dim encoded() As Byte = Helpers.EncodeWithKey(plain, cryptKey)
        ReDim positions(UBound(encoded))

        'カウンター配列への挿入点を決める
        For i As Integer = 0 To UBound(encoded)
            ' Redraws until the slot is unused by earlier bytes of this value, which requires
            ' storage to have at least as many slots as there are encoded bytes.
            Do
                duplicate = False
                index = Helpers.NextRandom(0, UBound(storage))

                If i > 0 Then
                    For j As Integer = 0 To i - 1
                        If positions(j) = index Then
                            duplicate = True
                            Exit For
                        End If
                    Next
                End If
            Loop Until Not duplicate
            storage(index) = encoded(i)
            positions(i) = index
        Next

    End Sub

    Public Sub New(ByVal saidaiti As Integer, ByRef angoukey As String, Optional ByVal syokiti As Int64 = 0, Optional ByVal ziusyo As String = "")
        ' ReDim takes an upper bound, so the buffer gets saidaiti + 1 slots.
        ReDim storage(saidaiti)
        cryptKey = angoukey
        address = ziusyo
        WriteValue(syokiti)
    End Sub

    Public Sub New(ByRef angoukey As String, Optional ByVal syokiti As Int64 = 0, Optional ByVal ziusyo As String = "")
        ReDim storage(250)
        cryptKey = angoukey
        address = ziusyo
        WriteValue(syokiti)
    End Sub
End Class
