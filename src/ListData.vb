''' <summary>
''' Holds three record types read from delimited text. CharacterStats3 parses a 15-field
''' comma-separated row into fixed stats and keeps completion and progress in two BoundedCounter
''' objects, which it saves and restores as semicolon-separated text. SessionData keeps six settable
''' integers, saved and restored the same way, and reads five of them by ActionType number.
''' MaterialInfo parses a 10-field row and reads each field by Element number. In Load and Parse the
''' integer fields convert implicitly from text, so a non-numeric field raises InvalidCastException
''' and a short row raises IndexOutOfRangeException.
''' </summary>
Public Class CharacterStats3

    Private grade As Integer
    Private rank As Integer
    Private title As String
    Private strength As Integer
    Private speed As Integer
    Private stamina As Integer
    Private spirit As Integer
    Private technique As Integer
    Private power As Integer
    Private guard As Integer
    Private evasion As Integer
    Private wisdom As Integer
    Private charm As Integer
    Private luck As Integer
    Private fortune As Integer
    ''' <summary>
    ''' Values equal the Load field index plus one; 3 is skipped because field 2 is the title
    ''' string, so Strength (4) reads fields(3) and Fortune (15) reads fields(14).
    ''' </summary>
    Enum StatKind
        Grade = 1
        Rank
        Strength = 4
        Speed
        Stamina
        Spirit
        Technique
        Power
        Guard
        Evasion
        Wisdom
        Charm
        Luck
        Fortune
    End Enum
    '保存
    Private completeCounter As BoundedCounter
    Private progressCounter As BoundedCounter
    ''' <summary>
    ''' Writes grade, completion and progress as "grade;complete;progress"; grade 3 with completion
    ''' 1 and progress 5 gives "3;1;5".
    ''' </summary>
    Public Function Serialize() As String
        Dim parts(4) As String
        parts(0) = grade
        parts(1) = ";"
        parts(2) = completeCounter.ReadValue
        parts(3) = ";"
        parts(4) = progressCounter.ReadValue
        Return String.Concat(parts)
    End Function
    ''' <summary>
    ''' Part 0 is skipped because grade comes from Load; parts 1 and 2 go into the counters, so
    ''' "3;1;5" restores completion 1 and progress 5. Fewer than three parts raise
    ''' IndexOutOfRangeException, and non-numeric parts raise InvalidCastException.
    ''' </summary>
    Public Sub Deserialize(val As String)
        Dim values() As String = val.Split(";")
        completeCounter.WriteValue(CInt(values(1)))
        progressCounter.WriteValue(CInt(values(2)))
    End Sub

    ''' <summary>
    ''' Adds 1 to progress through BoundedCounter.Advance; completion is not touched.
    ''' </summary>
    Public Sub Advance()
        progressCounter.Advance(1)
    End Sub
    Public Sub Reset()
        completeCounter.WriteValue(0)
        progressCounter.WriteValue(0)
    End Sub
    ''' <summary>
    ''' After this, IsComplete reads True, because it tests for a stored value of exactly 1; Reset
    ''' sets both counters back to 0.
    ''' </summary>
    Public Sub Begin()
        completeCounter.WriteValue(1)
    End Sub
    ''' <summary>
    ''' Takes CharacterStats2.StatKind, not this class's StatKind, so the numbers are read as that
    ''' type's members. Each listed member returns one of this record's stats; grade, rank,
    ''' strength, speed, stamina and spirit are never returned here, and any unlisted member yields
    ''' 1, whereas GetStatValue yields 0.
    ''' </summary>
    Public Function GetStat(ByVal kind As CharacterStats2.StatKind) As Integer
        Select Case kind
            Case CharacterStats2.StatKind.Hp
                Return technique
            Case CharacterStats2.StatKind.Attack
                Return power
            Case CharacterStats2.StatKind.Evasion
                Return wisdom
            Case CharacterStats2.StatKind.Defense
                Return evasion
            Case CharacterStats2.StatKind.Accuracy
                Return guard
            Case CharacterStats2.StatKind.MagicAttack
                Return charm
            Case CharacterStats2.StatKind.MagicDefense
                Return luck
            Case CharacterStats2.StatKind.Agility
                Return fortune
            Case Else
                Return 1
        End Select
    End Function

    Public ReadOnly Property Progress As Integer
        Get
            Return progressCounter.ReadValue
        End Get
    End Property
    ''' <summary>
    ''' True only for a completion value of exactly 1; 0 or any other number gives False.
    ''' </summary>
    Public ReadOnly Property IsComplete As Boolean
        Get
            If completeCounter.ReadValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Needs at least 15 comma-separated fields; field 2 is kept as text and the other fields
    ''' convert to Integer.
    ''' </summary>
    Public Sub Load(ByVal val As String)
        Dim fields() As String = val.Split(",")
        grade = fields(0)
        rank = fields(1)
        title = fields(2)
        strength = fields(3)
        speed = fields(4)
        stamina = fields(5)
        spirit = fields(6)

        technique = fields(7)
        power = fields(8)
        guard = fields(9)
        evasion = fields(10)
        wisdom = fields(11)
        charm = fields(12)
        luck = fields(13)
        fortune = fields(14)

        '保存変数
        completeCounter = New BoundedCounter(title, 0, "")
        progressCounter = New BoundedCounter(title, 0, "")
    End Sub

    Public ReadOnly Property Grade2 As Integer
        Get
            Return grade
        End Get
    End Property
    Public ReadOnly Property Rank2 As Integer
        Get
            Return rank
        End Get
    End Property
    Public ReadOnly Property Title2 As String
        Get
            Return title
        End Get
    End Property
    Public ReadOnly Property Strength2 As Integer
        Get
            Return strength
        End Get
    End Property
    Public ReadOnly Property Speed2 As Integer
        Get
            Return speed
        End Get
    End Property
    Public ReadOnly Property Stamina2 As Integer
        Get
            Return stamina
        End Get
    End Property
    Public ReadOnly Property Spirit2 As Integer
        Get
            Return spirit
        End Get
    End Property
    Public ReadOnly Property Technique2 As Integer
        Get
            Return technique
        End Get
    End Property
    Public ReadOnly Property Power2 As Integer
        Get
            Return power
        End Get
    End Property
    Public ReadOnly Property Guard2 As Integer
        Get
            Return guard
        End Get
    End Property
    Public ReadOnly Property Evasion2 As Integer
        Get
            Return evasion
        End Get
    End Property
    Public ReadOnly Property Wisdom2 As Integer
        Get
            Return wisdom
        End Get
    End Property
    Public ReadOnly Property Charm2 As Integer
        Get
            Return charm
        End Get
    End Property
    Public ReadOnly Property Luck2 As Integer
        Get
            Return luck
        End Get
    End Property
    Public ReadOnly Property Fortune2 As Integer
        Get
            Return fortune
        End Get
    End Property

    ''' <summary>
    ''' Reads by this class's own StatKind; 3, which has no member, and any other unlisted number
    ''' return 0.
    ''' </summary>
    Public Function GetStatValue(ByVal kind As CharacterStats3.StatKind) As Integer
        Dim returnV As Integer = 0
        Select Case kind
            Case StatKind.Grade
                returnV = grade
            Case StatKind.Rank
                returnV = rank
            Case StatKind.Strength
                returnV = strength

            Case StatKind.Speed
                returnV = speed
            Case StatKind.Stamina
                returnV = stamina
            Case StatKind.Spirit
                returnV = spirit
            Case StatKind.Technique
                returnV = technique
            Case StatKind.Power
                returnV = power
            Case StatKind.Guard
                returnV = guard
            Case StatKind.Evasion
                returnV = evasion
            Case StatKind.Wisdom
                returnV = wisdom
            Case StatKind.Charm
                returnV = charm
            Case StatKind.Luck
                returnV = luck
            Case StatKind.Fortune
                returnV = fortune
        End Select
        Return returnV
    End Function

End Class

''' <summary>
''' Six integers kept as plain read-write properties; Serialize and Deserialize round-trip them as
''' six semicolon-separated parts in declaration order.
''' </summary>
Public Class SessionData
    Enum ActionType
        Physical = 1
        Mental
        Combat
        Support
        Special
    End Enum

    ''' <summary>
    ''' All six default to 0 until they are set or deserialized.
    ''' </summary>
    Private moraleValue As Integer
    Private fatigueValue As Integer
    Private focusValue As Integer
    Private energyValue As Integer
    Private hungerValue As Integer
    Private sleepValue As Integer

    Public Sub New()
    End Sub
    Public Function Serialize() As String
        Dim vals(5) As String
        vals(0) = moraleValue
        vals(1) = fatigueValue
        vals(2) = focusValue
        vals(3) = energyValue
        vals(4) = hungerValue
        vals(5) = sleepValue
        ' For example, morale 5, fatigue 2, focus 0, energy 7, hunger 1 and sleep 3 give
        ' "5;2;0;7;1;3".
        Return Join(vals, ";")
    End Function
    Public Sub Deserialize(ByVal text As String)
        Dim values() As String = text.Split(";")
        ' Text that does not split into exactly six parts is ignored and leaves every value as it
        ' was; with six parts, a non-numeric part raises InvalidCastException after the earlier
        ' parts have already been assigned.
        If values.Length = 6 Then
            moraleValue = values(0)
            fatigueValue = values(1)
            focusValue = values(2)
            energyValue = values(3)
            hungerValue = values(4)
            sleepValue = values(5)
        End If
    End Sub

    Property Morale As Integer
        Get
            Return moraleValue
        End Get
        Set(ByVal val As Integer)
            moraleValue = val
        End Set
    End Property

    Property Fatigue As Integer
        Get
            Return fatigueValue
        End Get
        Set(ByVal val As Integer)
            fatigueValue = val
        End Set
    End Property

    Property Focus As Integer
        Get
            Return focusValue
        End Get
        Set(ByVal val As Integer)
            focusValue = val
        End Set
    End Property

    Property Energy As Integer
        Get
            Return energyValue
        End Get
        Set(ByVal val As Integer)
            energyValue = val
        End Set
    End Property

    Property Hunger As Integer
        Get
            Return hungerValue
        End Get
        Set(ByVal val As Integer)
            hungerValue = val
        End Set
    End Property

    Property Sleep As Integer
        Get
            Return sleepValue
        End Get
        Set(ByVal val As Integer)
            sleepValue = val
        End Set
    End Property
    ''' <summary>
    ''' Reads a field by ActionType: Physical is the floor (Fatigue), Mental the slot (Focus),
    ''' Combat the facility kind (Energy), Support the occupant (Hunger) and Special the reserved
    ''' occupant (Sleep). The id (Morale) has no member, and any other number returns 0.
    ''' </summary>
    Public Function GetField(ByVal field As ActionType) As Integer
        Dim result As Integer = 0
        Select Case field
            Case ActionType.Physical
                result = fatigueValue
            Case ActionType.Mental
                result = focusValue
            Case ActionType.Combat
                result = energyValue
            Case ActionType.Support
                result = hungerValue
            Case ActionType.Special
                result = sleepValue
        End Select
        Return result
    End Function

End Class

''' <summary>
''' Ten fields parsed from one comma-separated row, read either through the properties or by Element
''' number through GetField.
''' </summary>
Public Class MaterialInfo
    Private idValue As Integer
    Private nameValue As String
    Private categoryValue As Integer
    Private rarityValue As Integer
    Private costValue As Integer
    Private powerValue As Integer
    Private weightValue As Integer
    Private itemValue As Integer
    Private stockValue As Integer
    Private levelValue As Integer
    ''' <summary>
    ''' There is no member with value 2. FacilityWindow passes Fire (4) and Dark (8) to
    ''' Trophies.GetMaterialStat, so renumbering these members changes what that window reads.
    ''' </summary>
    Enum Element
        Neutral = 1
        Water = 3
        Fire = 4
        Wind
        Earth
        Light
        Dark
        Ice
        Thunder
    End Enum
    ''' <summary>
    ''' Needs at least ten fields; field 1 stays text and the other nine convert to Integer, so a
    ''' row starting "12,x,2" gives Id 12 and Category 2.
    ''' </summary>
    Public Sub Parse(ByVal val As String)
        Dim fields() As String = val.Split(",")
        idValue = fields(0)
        nameValue = fields(1)
        categoryValue = fields(2)
        rarityValue = fields(3)
        costValue = fields(4)
        powerValue = fields(5)
        weightValue = fields(6)
        itemValue = fields(7)
        stockValue = fields(8)
        levelValue = fields(9)
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Return idValue
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return nameValue
        End Get
    End Property
    Public ReadOnly Property Category As Integer
        Get
            Return categoryValue
        End Get
    End Property
    Public ReadOnly Property Rarity As Integer
        Get
            Return rarityValue
        End Get
    End Property
    Public ReadOnly Property Cost As Integer
        Get
            Return costValue
        End Get
    End Property
    Public ReadOnly Property Power As Integer
        Get
            Return powerValue
        End Get
    End Property
    Public ReadOnly Property Weight As Integer
        Get
            Return weightValue
        End Get
    End Property
    ''' <summary>
    ''' Returns itemValue, Parse field 7, which GetField also returns for Dark (8).
    ''' </summary>
    Public ReadOnly Property Value As Integer
        Get
            Return itemValue
        End Get
    End Property
    Public ReadOnly Property Stock As Integer
        Get
            Return stockValue
        End Get
    End Property
    Public ReadOnly Property Level As Integer
        Get
            Return levelValue
        End Get
    End Property
    ''' <summary>
    ''' Returns the field that an Element member numbers (the Parse field index plus one). The name
    ''' and any unlisted number return 0.
    ''' </summary>
    Public Function GetField(ByVal field As Element) As Integer
        Dim result As Integer = 0
        Select Case field
            Case Element.Neutral
                result = idValue
            Case Element.Water
                result = categoryValue
            Case Element.Fire
                result = rarityValue
            Case Element.Wind
                result = costValue
            Case Element.Earth
                result = powerValue
            Case Element.Light
                result = weightValue
            Case Element.Dark
                result = itemValue
            Case Element.Ice
                result = stockValue
            Case Element.Thunder
                result = levelValue
        End Select
        Return result
    End Function

End Class
