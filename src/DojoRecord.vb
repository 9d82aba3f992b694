''' <summary>
''' Holds four integer stats parsed from one comma-separated record and returns them either through
''' the named read-only properties or through GetStat by DojoStat number. Load must run first; until
''' then every stat reads 0.
''' </summary>
Public Class DojoRecord
    Private powerValue As Integer
    Private techniqueValue As Integer
    Private spiritValue As Integer
    Private enduranceValue As Integer
    ''' <summary>
    ''' Each member's value is its Load field index plus one, so Endurance (4) reads fields(3);
    ''' DojoWindow passes Endurance to GetEquipmentValue.
    ''' </summary>
    Enum DojoStat
        Power = 1
        Technique
        Spirit
        Endurance
    End Enum
    ''' <summary>
    ''' Fields convert to Integer implicitly, so "3,5,2,8" gives Power 3 and Endurance 8; fewer than
    ''' four fields raise IndexOutOfRangeException, a non-numeric field raises InvalidCastException,
    ''' and extra fields are ignored.
    ''' </summary>
    Public Sub Load(ByVal val As String)
        Dim fields() As String = val.Split(",")
        powerValue = fields(0)
        techniqueValue = fields(1)
        spiritValue = fields(2)
        enduranceValue = fields(3)


    End Sub
    Public ReadOnly Property Power As Integer
        Get
            Return powerValue
        End Get
    End Property
    Public ReadOnly Property Technique As Integer
        Get
            Return techniqueValue

        End Get
    End Property
    Public ReadOnly Property Spirit As Integer
        Get
            Return spiritValue
        End Get
    End Property
    Public ReadOnly Property Endurance As Integer
        Get
            Return enduranceValue
        End Get
    End Property

    Public Function GetStat(ByVal kind As DojoRecord.DojoStat) As Integer
        ' Starting at 0 makes any number outside DojoStat return 0.
        Dim returnV As Integer = 0
        Select Case kind
            Case DojoStat.Power
                returnV = powerValue
            Case DojoStat.Technique
                returnV = techniqueValue
            Case DojoStat.Spirit
                returnV = spiritValue
            Case DojoStat.Endurance
                returnV = enduranceValue

        End Select
        Return returnV
    End Function

End Class
