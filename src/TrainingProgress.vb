''' <summary>
''' Holds seven integer progress values parsed from a comma-separated row, plus a BoundedCounter
''' gauge. SetGauge, ResetGauge and GetGauge work on that gauge, and Serialize writes only the stage
''' and the gauge. GetProgressValue reads the seven values by ProgressKind number. Load has to run
''' before any gauge method or Serialize, because it creates the counter.
''' </summary>
Public Class TrainingProgress
    Private stageValue As Integer
    Private levelValue As Integer
    Private pointsValue As Integer
    Private bonusValue As Integer
    Private ratingValue As Integer
    Private streakValue As Integer
    Private tierValue As Integer
    Private counter As BoundedCounter
    ''' <summary>
    ''' TournamentWindow passes Tier (7) to GetSkillLevelValue, so these values must stay fixed.
    ''' </summary>
    Enum ProgressKind
        Stage = 1
        Level
        Points
        Bonus
        Rating
        Streak
        Tier
    End Enum
    ''' <summary>
    ''' Needs at least seven fields, each converted to Integer; the counter is built from the field
    ''' 1 text, the same text that becomes Level.
    ''' </summary>
    Public Sub Load(ByVal val As String)
        Dim fields() As String = val.Split(",")
        stageValue = fields(0)
        levelValue = fields(1)
        pointsValue = fields(2)
        bonusValue = fields(3)
        ratingValue = fields(4)
        streakValue = fields(5)
        tierValue = fields(6)
        counter = New BoundedCounter(fields(1), 0, "")
        ' Set on every Load, because each call builds a new counter.
        counter.Maximum = 19
    End Sub

    ''' <summary>
    ''' Stage 2 with a gauge of 7 gives "2;7"; the other six values are not written.
    ''' </summary>
    Public Function Serialize() As String
        Return CStr(stageValue) & ";" & counter.ReadValue
    End Function
    Public Sub SetGauge(ByVal val As String)
        ' CInt raises InvalidCastException for non-numeric text.
        counter.WriteValue(CInt(val))
    End Sub
    Public Sub ResetGauge()
        counter.WriteValue(0)
    End Sub
    Public Function GetGauge() As Integer
        Return counter.ReadValue
    End Function


    Public ReadOnly Property Stage As Integer
        Get
            Return stageValue
        End Get
    End Property
    Public ReadOnly Property Level As Integer
        Get
            Return levelValue
        End Get
    End Property
    Public ReadOnly Property Points As Integer
        Get
            Return pointsValue
        End Get
    End Property
    Public ReadOnly Property Bonus As Integer
        Get
            Return bonusValue
        End Get
    End Property
    Public ReadOnly Property Rating As Integer
        Get
            Return ratingValue
        End Get
    End Property
    Public ReadOnly Property Streak As Integer
        Get
            Return streakValue
        End Get
    End Property
    Public ReadOnly Property Tier As Integer
        Get
            Return tierValue
        End Get
    End Property

    Public Function GetProgressValue(ByVal kind As TrainingProgress.ProgressKind) As Integer
        ' Starting at 0 makes any number outside ProgressKind return 0; Stage (1) reads the first
        ' Load field and each later member reads the next field.
        Dim returnV As Integer = 0
        Select Case kind
            Case ProgressKind.Stage
                returnV = stageValue
            Case ProgressKind.Level
                returnV = levelValue
            Case ProgressKind.Points
                returnV = pointsValue
            Case ProgressKind.Bonus
                returnV = bonusValue
            Case ProgressKind.Rating
                returnV = ratingValue
            Case ProgressKind.Streak
                returnV = streakValue
            Case ProgressKind.Tier
                returnV = tierValue
        End Select
        Return returnV
    End Function
End Class
