''' <summary>
''' Keeps an hours:minutes:seconds duration, read from and written as "h:m:s" text without zero
''' padding, so five minutes shows as "0:5:0". AddSeconds adds a raw second count with carries and
''' caps hours at 9999.
''' </summary>
Public Class ElapsedTime
    Dim hours As Integer
    Dim minutes As Integer
    Dim seconds As Integer

    '関数--------------------------
    Public Function FormatTime() As String
        Return hours & ":" & minutes & ":" & seconds
    End Function

    Public Sub Reset()
        hours = 0
        minutes = 0
        seconds = 0
    End Sub

    Public Sub Parse(ByVal text As String)
        Dim parts() As String
        parts = text.Split(":"c)
        ' Text without exactly two colons leaves the stored time unchanged.
        If UBound(parts) = 2 Then
            hours = CInt(parts(0))
            minutes = CInt(parts(1))
            seconds = CInt(parts(2))
        End If
    End Sub

    ''' <summary>
    ''' Carries at most once per field, which is enough while the stored minutes and seconds are
    ''' 0–59. Example: at 0:59:50, adding 75 splits into 0 h, 1 m and 15 s; 50+15 carries to 5 s and
    ''' 2 m, then 59+2 carries to 1 m and 1 h, giving "1:1:5".
    ''' </summary>
    Public Function AddSeconds(ByVal totalSeconds As Long) As Object
        Dim addHours As Integer = CInt(totalSeconds \ 3600)
        Dim addMinutes As Integer = CInt((totalSeconds - 3600 * addHours) \ 60)
        Dim addSecs As Integer = CInt(totalSeconds Mod 60)
        If seconds + addSecs > 59 Then
            addMinutes = addMinutes + 1
            seconds = seconds + (addSecs - 60)
        Else
            seconds = seconds + addSecs
        End If
        If minutes + addMinutes > 59 Then
            addHours = addHours + 1
            minutes = minutes + (addMinutes - 60)
        Else
            minutes = minutes + addMinutes
        End If
        hours = hours + addHours
        If hours > 9999 Then
            hours = 9999
        End If
        Return hours & ":" & minutes & ":" & seconds
    End Function

End Class
