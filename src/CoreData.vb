''' <summary>
''' Holds one core's progression state, mostly in BoundedCounter fields: thirteen stats, six
''' attack/guard pairs, rank with experience, a bonus, an embedded flag and a level, plus a plain ID
''' and grade. Serialize packs this into ten ';'-separated parts. The string constructor reads the
''' same layout back, running Initialize first so every counter exists with its defaults before
''' loaded values overwrite them. AddExperience raises rank up to 5, and RefreshBonus raises the
''' level and moves the bonus up or down. Stat slots 8 and 9 share a single counter as opposite
''' directions of one scale.
''' </summary>
Public Class CoreData
    ''' <summary>
    ''' Indices 0 to 12; StatSlot values index it directly except Slot9, which maps to index 8, so
    ''' indices 0 and 9 are touched only by Initialize, Serialize and loading.
    ''' </summary>
    Private status(12) As BoundedCounter
    Private coreRank As BoundedCounter
    Private exp As BoundedCounter
    ''' <summary>
    ''' Indexed 0 to 5 by range block; an attack value above 0 marks the block as set, see
    ''' TryGetRange.
    ''' </summary>
    Private attack(5) As BoundedCounter
    Private guard(5) As BoundedCounter
    Private bonus As BoundedCounter
    Private embedded As BoundedCounter
    Private coreId As Integer
    Private coreGrade As Integer
    Private coreLv As BoundedCounter

    Private Const PRstatMax As Integer = 32 '能力値は32まで
    ''' <summary>
    ''' The name s labels every counter. Stats get Maximum 32 and Minimum 1 and start at 1, except
    ''' slots 8, 10, 11 and 12, which start at 16.
    ''' </summary>
    Private Sub Initialize(ByVal s As String)
        For i As Integer = 0 To 12
            Me.status(i) = New BoundedCounter(s, 0, "")
            Me.status(i).WriteValue(1)
            Me.status(i).Maximum = PRstatMax
            Me.status(i).Minimum = 1
        Next
        Me.status(10).WriteValue(16)
        Me.status(11).WriteValue(16)
        Me.status(8).WriteValue(16)
        Me.status(12).WriteValue(16)

        For i As Integer = 0 To 5
            Me.attack(i) = New BoundedCounter(s, 0, "")
            Me.guard(i) = New BoundedCounter(s, 0, "")
            Me.attack(i).WriteValue(0)
            Me.guard(i).WriteValue(0)
        Next
        Me.coreRank = New BoundedCounter(s, 0, "")
        ' The counter allows up to 99, but loading cuts rank to 5 and AddExperience stops at 5.
        Me.coreRank.Maximum = 99
        Me.coreRank.WriteValue(1)
        Me.exp = New BoundedCounter(s, 0, "")
        Me.exp.WriteValue(0)
        Me.bonus = New BoundedCounter(s, 0, "")
        Me.bonus.WriteValue(0)
        Me.bonus.Maximum = 10
        Me.embedded = New BoundedCounter(s, 0, "")
        Me.embedded.WriteValue(0)
        Me.coreLv = New BoundedCounter(s, 0, "")
        Me.coreLv.WriteValue(0)
    End Sub
    ''' <summary>
    ''' Layout is id;exp;bonus;embedded;rank;grade;stats;attacks;guards;level, with each list
    ''' backslash-joined; a fresh core's stats part is 1\1\1\1\1\1\1\1\16\1\16\16\16.
    ''' </summary>
    Public Function Serialize() As String
        Dim s(9) As String
        s(0) = Me.coreId
        s(1) = Me.exp.ReadValue
        s(2) = Me.bonus.ReadValue
        s(3) = Me.embedded.ReadValue
        s(4) = Me.coreRank.ReadValue
        s(5) = Me.coreGrade
        For i As Integer = 0 To 12
            s(6) = s(6) & Me.status(i).ReadValue & "\"
        Next
        ' Drops the trailing backslash the loop appends after the last value.
        s(6) = Helpers.RemoveLastChar(s(6))
        For i As Integer = 0 To 5
            s(7) = s(7) & Me.attack(i).ReadValue & "\"
            s(8) = s(8) & Me.guard(i).ReadValue & "\"
        Next
        s(7) = Helpers.RemoveLastChar(s(7))
        s(8) = Helpers.RemoveLastChar(s(8))
        s(9) = Me.coreLv.ReadValue
        Return Join(s, ";") '文字列連結
    End Function
    Public Sub New(ByVal datadata As String) 'ロードなど既存のデータを初期化する
        Dim d As String = datadata
        Dim detadata() As String '分割データ
        detadata = d.Split(";")
        ' Only a string with exactly ten parts, the shape Serialize writes, is read; any other
        ' count sets nothing.
        If detadata.Length = 10 Then
            Me.coreId = detadata(0)
            ' Initialize must come before the writes below because it creates the counters.
            Initialize("ID" & Me.coreId)
            Me.exp.WriteValue(CInt(detadata(1)))
            Me.bonus.WriteValue(CInt(detadata(2)))
            Me.embedded.WriteValue(CInt(detadata(3)))
            Me.coreRank.WriteValue(CInt(detadata(4)))
            ' Loaded ranks above 5 are cut to 5, the top rank AddExperience can reach.
            If Me.coreRank.ReadValue > 5 Then
                Me.coreRank.WriteValue(5)
            End If
            Me.coreGrade = detadata(5)
            ' An empty list keeps the Initialize defaults; values are written by position, so a
            ' shorter list leaves the later slots at their defaults.
            If detadata(6) <> "" Then
                Dim s() As String
                s = detadata(6).Split("\")
                For i As Integer = 0 To s.Length - 1
                    Me.status(i).WriteValue(CInt(s(i)))
                Next
            End If

            If detadata(7) <> "" Then
                Dim s() As String
                s = detadata(7).Split("\")
                For i As Integer = 0 To s.Length - 1
                    Me.attack(i).WriteValue(CInt(s(i)))
                Next
            End If
            If detadata(8) <> "" Then
                Dim s() As String
                s = detadata(8).Split("\")
                For i As Integer = 0 To s.Length - 1
                    Me.guard(i).WriteValue(CInt(s(i)))
                Next
            End If
            Me.coreLv.WriteValue(CInt(detadata(9)))
        End If
    End Sub
    ''' <summary>
    ''' Slot8 and Slot9 are the two ends of the counter at index 8: adding to Slot8 lowers it and
    ''' adding to Slot9 raises it.
    ''' </summary>
    Public Sub AddToStat(ByVal s As StatSlot, ByVal num As Integer)
        If s = StatSlot.Slot8 Then
            Me.status(8).Retreat(num)
        ElseIf s = StatSlot.Slot9 Then
            Me.status(8).Advance(num)
        Else
            Me.status(s).Advance(num)
        End If
    End Sub
    ''' <summary>
    ''' Mirror of AddToStat: subtracting from Slot8 raises index 8 and subtracting from Slot9 lowers
    ''' it.
    ''' </summary>
    Public Sub SubtractFromStat(ByVal s As StatSlot, ByVal num As Integer)
        If s = StatSlot.Slot8 Then
            Me.status(8).Advance(num)
        ElseIf s = StatSlot.Slot9 Then
            Me.status(8).Retreat(num)
        Else
            Me.status(s).Retreat(num)
        End If
    End Sub

    ''' <summary>
    ''' At most one rank is gained per call. For example, rank 1 with 90 exp plus 30 reaches 120;
    ''' 100 is taken off, leaving 20, and rank becomes 2. Any surplus past the next threshold waits
    ''' for a later call.
    ''' </summary>
    Public Sub AddExperience(ByVal num As Integer)

        ' Past rank 4 the threshold function returns 0, which this guard keeps out of the
        ' comparison.
        If Me.coreRank.ReadValue >= 5 Then
            Exit Sub
        End If
        Me.exp.Advance(num)
        If Me.exp.ReadValue >= Pr_monsterNextLVBoader() Then
            Me.exp.Retreat(Pr_monsterNextLVBoader())
            Me.coreRank.Advance(1)
        End If
    End Sub

    ''' <summary>
    ''' Experience needed to leave the current rank: 100, 250, 500 and 1000 for ranks 1 to 4; any
    ''' other rank gives 0.
    ''' </summary>
    Private Function Pr_monsterNextLVBoader() As Integer 'ランクに応じた必要経験値を返す
        Dim i As Integer
        Dim s As Long = Me.coreRank.ReadValue
        Select Case s
            Case 1
                i = 100
            Case 2
                i = 250
            Case 3
                i = 500
            Case 4
                i = 1000
            Case Else
                i = 0
        End Select
        Return i
    End Function

    ''' <summary>
    ''' Integers outside the enum fall to Case Else and return 0.
    ''' </summary>
    Public Function GetStatValue(ByVal type As CoreAttribute) As Integer
        Dim i As Integer
        Select Case type
            Case CoreAttribute.Grade
                i = Me.coreGrade
            Case CoreAttribute.Progress
                i = Me.exp.ReadValue
            Case CoreAttribute.Rank
                i = Me.coreRank.ReadValue
            Case CoreAttribute.Bonus
                i = Me.bonus.ReadValue
            Case CoreAttribute.Level
                i = Me.coreLv.ReadValue
            Case Else
                i = 0
        End Select
        Return i
    End Function
    Public Sub SetRange(ByVal Rblock As Integer, ByVal icon As Integer, ByVal batinum As Integer)
        Me.attack(Rblock).WriteValue(icon)
        Me.guard(Rblock).WriteValue(batinum)
    End Sub
    ''' <summary>
    ''' Returns False and leaves icon and bati untouched when the block's attack value is 0 or less.
    ''' </summary>
    Public Function TryGetRange(ByVal Rblock As Integer, ByRef icon As Integer, ByRef bati As Integer) As Boolean
        Dim s As Boolean
        If Me.attack(Rblock).ReadValue > 0 Then
            s = True
            icon = Me.attack(Rblock).ReadValue
            bati = Me.guard(Rblock).ReadValue
        Else
            s = False
        End If
        Return s
    End Function
    ''' <summary>
    ''' Raises the level by one and clears the embedded flag, then compares n with the threshold for
    ''' the new level: 1, 2, 4, 6, 8, 12, 16, 24, 32, 48, 64, 80 and 112 for levels 1 to 13, and 160
    ''' otherwise. Going from level 2 to 3 the threshold is 4, so n = 5 raises the bonus by one and
    ''' n = 3 lowers it.
    ''' </summary>
    Public Sub RefreshBonus(ByVal n As Integer)
        Me.coreLv.Advance(1)
        Me.embedded.WriteValue(0)
        Dim s As Integer
        Select Case Me.coreLv.ReadValue
            Case 1
                s = 1
            Case 2
                s = 2
            Case 3
                s = 4
            Case 4
                s = 6
            Case 5
                s = 8
            Case 6
                s = 12
            Case 7
                s = 16
            Case 8
                s = 24
            Case 9
                s = 32
            Case 10
                s = 48
            Case 11
                s = 64
            Case 12
                s = 80
            Case 13
                s = 112
            Case Else
                s = 160
        End Select
        If n >= s Then
            Me.bonus.Advance(1)
        Else
            Me.bonus.Retreat(1)
        End If
    End Sub

    ''' <summary>
    ''' Default property, so a core reads as core(slot); Slot8 and Slot9 both return the shared
    ''' index 8 value.
    ''' </summary>
    Default Public ReadOnly Property Stat(ByVal s As StatSlot) As Integer
        Get
            Dim i As Integer
            Select Case s
                Case StatSlot.Slot8, StatSlot.Slot9
                    i = Me.status(8).ReadValue
                Case Else
                    i = Me.status(s).ReadValue
            End Select
            Return i
        End Get
    End Property
    Public ReadOnly Property Id As Integer
        Get
            Return Me.coreId
        End Get
    End Property
    Public ReadOnly Property Grade As Integer
        Get
            Return Me.coreGrade
        End Get
    End Property
    Public ReadOnly Property Rank As Integer
        Get
            Return Me.coreRank.ReadValue
        End Get
    End Property
    Public ReadOnly Property ProgressPercent As Integer
        Get
            Dim s As Integer
            If Me.coreRank.ReadValue < 5 Then
                ' The / gives a Double that is rounded on assignment, so 125 exp at rank 2 gives
                ' 125 / 250 * 100 = 50; rank 5 reports 100, so its zero threshold is never a
                ' divisor.
                s = Me.exp.ReadValue / Pr_monsterNextLVBoader() * 100
            Else
                s = 100
            End If
            Return s
        End Get
    End Property

    Public ReadOnly Property Level As Integer
        Get
            Return Me.coreLv.ReadValue
        End Get
    End Property

    Public Property IsEmbedded As Boolean
        Get
            Dim b As Boolean
            ' Only a stored value of exactly 1 counts as embedded.
            If Me.embedded.ReadValue = 1 Then
                b = True
            Else
                b = False
            End If
            Return b
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                Me.embedded.WriteValue(1)
            Else
                Me.embedded.WriteValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates a fresh core: the first argument becomes the ID, the second the grade, and the name
    ''' labels every counter in Initialize.
    ''' </summary>
    Public Sub New(ByVal atkLV As Integer, ByVal mp As Integer, ByVal name As String)
        Me.coreId = atkLV
        Me.coreGrade = mp
        Me.Initialize(name)
    End Sub

    Public Enum CoreAttribute As Integer
        Rank = 1
        Progress = 2
        Bonus = 3
        Grade = 4
        Level = 5
    End Enum
    ''' <summary>
    ''' Values 1 to 12 double as status array indices, with Slot9 redirected to index 8.
    ''' </summary>
    Public Enum StatSlot As Integer
        Slot1 = 1
        Slot2 = 2
        Slot3 = 3
        Slot4 = 4
        Slot5 = 5
        Slot6 = 6
        Slot7 = 7
        Slot8 = 8
        Slot9 = 9
        Slot10 = 10
        Slot11 = 11
        Slot12 = 12
    End Enum

End Class
