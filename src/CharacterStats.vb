''' <summary>
''' Holds one slot's stats: an owner id, a Phase2 stage, four plain integer stats, and wins and
''' losses kept in two BoundedCounter objects. Serialize writes all eight values in a fixed order
''' joined by semicolons, and Deserialize reads them back from the same positions, so the two must
''' change together. GetStat and the properties read the fields directly, except that Wins and
''' Losses always go through the counters' ReadValue and WriteValue.
''' </summary>
Public Class CharacterStats
    Private mOwnerId As Integer
    Private mPhase As CharacterStats.Phase2
    Private mAttack As Integer
    Private mDefense As Integer
    Private mSpeed As Integer
    Private mStamina As Integer
    Private mWins As BoundedCounter
    Private mLosses As BoundedCounter

    Public Sub New(ByVal key As String)
        ' Both counters are built from the same key and are written 0 straight away, so a new slot
        ' reads 0 wins and 0 losses.
        mWins = New BoundedCounter(key, 0L, "")
        mWins.WriteValue(0L)
        mLosses = New BoundedCounter(key, 0L, "")
        mLosses.WriteValue(0L)
    End Sub

    Public Enum StatKind
        Attack = 1
        Defense = 2
        Speed = 3
        Stamina = 4
        Losses = 5
        Wins = 6
    End Enum
    Public Enum Phase2
        Stage0 = 0
        Stage1 = 1
        Stage2 = 2
        Stage3 = 3
        Stage4 = 4
        Stage5 = 5
        Stage6 = 6
        Stage7 = 7
        Stage8 = 8
        Stage9 = 9
    End Enum

    Public Function Serialize() As String
        ' Eight slots, indexes 0 to 7; e.g. owner 12, Stage1, stats 30/20/15/40, 3 wins and 1 loss
        ' give "12;1;30;20;15;40;3;1", with the enum converted implicitly to its number.
        Dim values(7) As String
        values(0) = mOwnerId
        values(1) = mPhase
        values(2) = mAttack
        values(3) = mDefense
        values(4) = mSpeed
        values(5) = mStamina
        values(6) = mWins.ReadValue
        values(7) = mLosses.ReadValue
        Return Join(values, ";")
    End Function

    Public Sub Deserialize(ByVal text As String)
        ' Expects the text Serialize produces: at least eight semicolon-separated fields in that
        ' order; a missing index or a non-numeric field throws, and any fields after the eighth
        ' are ignored.
        Dim parts() As String = text.Split(";")
        mOwnerId = parts(0)
        mPhase = parts(1)
        mAttack = parts(2)
        mDefense = parts(3)
        mSpeed = parts(4)
        mStamina = parts(5)
        mWins.WriteValue(CInt(parts(6)))
        mLosses.WriteValue(CInt(parts(7)))
    End Sub

    ' Empties the slot: no owner, phase Stage0 (free) and every value 0, the state New leaves it in.
    Public Sub Clear()
        mOwnerId = 0
        mPhase = Phase2.Stage0
        mAttack = 0
        mDefense = 0
        mSpeed = 0
        mStamina = 0
        mWins.WriteValue(0L)
        mLosses.WriteValue(0L)
    End Sub
    ''' <summary>
    ''' A kind outside the six StatKind members, such as 0, falls to Case Else and yields 0.
    ''' </summary>
    Public Function GetStat(ByVal kind As StatKind) As Integer
        Dim result As Integer

        Select Case kind
            Case StatKind.Speed
                result = mSpeed
            Case StatKind.Attack
                result = mAttack
            Case StatKind.Defense
                result = mDefense
            Case StatKind.Stamina
                result = mStamina
            Case StatKind.Losses
                result = mLosses.ReadValue
            Case StatKind.Wins
                result = mWins.ReadValue
            Case Else
                result = 0
        End Select
        Return result
    End Function
    Public Property OwnerId() As Integer
        Get
            Return mOwnerId
        End Get
        Set(ByVal value As Integer)
            mOwnerId = value
        End Set
    End Property
    Public Property Phase() As CharacterStats.Phase2
        Get
            Return mPhase
        End Get
        Set(ByVal value As CharacterStats.Phase2)
            mPhase = value
        End Set
    End Property
    Public Property Attack() As Integer
        Get
            Return mAttack
        End Get
        Set(ByVal value As Integer)
            mAttack = value
        End Set
    End Property
    Public Property Defense() As Integer
        Get
            Return mDefense
        End Get
        Set(ByVal value As Integer)
            mDefense = value
        End Set
    End Property
    Public Property Speed() As Integer
        Get
            Return mSpeed
        End Get
        Set(ByVal value As Integer)
            mSpeed = value
        End Set
    End Property
    Public Property Stamina() As Integer
        Get
            Return mStamina
        End Get
        Set(ByVal value As Integer)
            mStamina = value
        End Set
    End Property
    ''' <summary>
    ''' Wins and Losses have no integer field of their own, so these properties, GetStat and
    ''' Serialize all see the counter values.
    ''' </summary>
    Public Property Wins() As Integer
        Get
            Return mWins.ReadValue
        End Get
        Set(ByVal value As Integer)
            mWins.WriteValue(value)
        End Set
    End Property
    Public Property Losses() As Integer
        Get
            Return mLosses.ReadValue
        End Get
        Set(ByVal value As Integer)
            mLosses.WriteValue(value)
        End Set
    End Property
End Class
