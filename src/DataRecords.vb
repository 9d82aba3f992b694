#Region "Player"
''' <summary>
''' プレイヤー情報
''' </summary>
''' <remarks></remarks>
Public Class UnitData
    ''' <summary>
    ''' オブジェクト内容の保存
    ''' </summary>
    ''' <remarks></remarks>
    'プレイヤー.ID   
    Dim IdxValue As Integer
    'プレイヤー.名前
    Dim Name As String
    '　現在の所属
    Dim PresentPlace As String

    ''' <summary>
    ''' Integer columns 3 to 14 of a ParseLine record, kept in column order. Each has exactly one
    ''' read-only property, and all of them except IntValueLv can also be read through GetStat.
    ''' </summary>
    Dim IntValueLv As Integer
    Dim IntValueSP As Integer
    Dim IntValueST As Integer
    Dim IntValueMG As Integer
    Dim IntValueMA As Integer
    Dim IntValueST2 As Integer
    Dim IntValueST3 As Integer
    Dim IntValueST4 As Integer
    Dim IntValueST5 As Integer
    Dim IntValueB1 As Integer
    Dim IntValueB2 As Integer
    Dim IntValueXp As Integer

    ''' <summary>
    ''' Maps a zero-based stat index onto the integer columns from column 4 onward. For example, idx
    ''' 0 returns column 4 and idx 10 returns column 14, so the ParseLine column is always idx plus
    ''' 4. Column 3 has no index here and can be read only through MaxHp.
    ''' </summary>
    Public Function GetStat(ByVal idx As Integer) As Integer
        Dim ReturnIntValue As Integer
        Select Case idx
            Case 0
                ReturnIntValue = IntValueSP
            Case 1
                ReturnIntValue = IntValueST
            Case 2
                ReturnIntValue = IntValueMG
            Case 3
                ReturnIntValue = IntValueMA
            Case 4
                ReturnIntValue = IntValueST2
            Case 5
                ReturnIntValue = IntValueST3
            Case 6
                ReturnIntValue = IntValueST4
            Case 7
                ReturnIntValue = IntValueST5
            Case 8
                ReturnIntValue = IntValueB1
            Case 9
                ReturnIntValue = IntValueB2
            Case 10
                ReturnIntValue = IntValueXp
            ' Any index outside 0 to 10, negatives included, gives 0 rather than an error. Callers
            ' therefore cannot tell an unknown index from a stat that is stored as zero.
            Case Else
                ReturnIntValue = 0
        End Select

        Return ReturnIntValue

    End Function
    ''' <summary>
    ''' データの登録
    ''' </summary>
    ''' <param name="IntRecord">保存するデータ</param>
    ''' <remarks></remarks>
    Public Sub ParseLine(ByVal IntRecord As String)
        ' Splits one comma-separated record and fills every field from a fixed position. The line
        ' needs at least 15 fields, numbered 0 to 14. With fewer, an IndexOutOfRangeException is
        ' raised partway through, after the earlier fields have already been overwritten. Fields
        ' after 14 are ignored.
        Dim CeList() As String
        CeList = IntRecord.Split(","c)
        ' Storing the split strings in Integer fields uses Visual Basic's implicit
        ' String-to-Integer conversion. Non-numeric text, such as an empty field, throws
        ' InvalidCastException.
        IdxValue = CeList(0)
        ' Name and PresentPlace keep the raw text, including any surrounding spaces, because the
        ' split does not trim.
        Name = CeList(1)
        PresentPlace = CeList(2)
        IntValueLv = CeList(3)
        IntValueSP = CeList(4)
        IntValueST = CeList(5)
        IntValueMG = CeList(6)
        IntValueMA = CeList(7)
        IntValueST2 = CeList(8)
        IntValueST3 = CeList(9)
        IntValueST4 = CeList(10)
        IntValueST5 = CeList(11)
        IntValueB1 = CeList(12)
        IntValueB2 = CeList(13)
        IntValueXp = CeList(14)
    End Sub
    ''' <summary>
    ''' プレイヤーID
    ''' </summary>
    Public ReadOnly Property UnitId As Integer
        Get
            Return IdxValue
        End Get
    End Property
    ''' <summary>
    ''' プレイヤー名
    ''' </summary>
    Public ReadOnly Property UnitName As String
        Get
            Return Name
        End Get
    End Property
    ''' <summary>
    ''' プレイヤーの現在の所属
    ''' </summary>
    Public ReadOnly Property UnitGroup As String
        Get
            Return PresentPlace
        End Get
    End Property
    ''' <summary>
    ''' パラメータ001レベル
    ''' </summary>
    Public ReadOnly Property MaxHp As Integer
        Get
            ' Reads column 3, the only integer column that GetStat cannot reach.
            Return IntValueLv
        End Get
    End Property
    ''' <summary>
    ''' パラメータ002SP
    ''' </summary>
    Public ReadOnly Property Attack As Integer
        Get
            ' Reads column 4, which GetStat(0) also returns. The properties below read columns 5
            ' to 14 in the same order as GetStat indices 1 to 10.
            Return IntValueSP
        End Get
    End Property
    ''' <summary>
    ''' パラメータ003ST
    ''' </summary>
    Public ReadOnly Property Defense As Integer
        Get
            Return IntValueST
        End Get
    End Property
    ''' <summary>
    ''' パラメータ004ＭＧ
    ''' </summary>
    Public ReadOnly Property Speed As Integer
        Get
            Return IntValueMG
        End Get
    End Property
    ''' <summary>
    ''' パラメータ005MA
    ''' </summary>
    Public ReadOnly Property Magic As Integer
        Get
            Return IntValueMA
        End Get
    End Property
    ''' <summary>
    ''' パラメータ006スキルレベル
    ''' </summary>
    Public ReadOnly Property MagicDefense As Integer
        Get
            Return IntValueST2
        End Get
    End Property
    ''' <summary>
    ''' パラメータ007スキルレベル
    ''' </summary>
    Public ReadOnly Property HitRate As Integer
        Get
            Return IntValueST3
        End Get
    End Property
    ''' <summary>
    ''' パラメータ008スキルレベル
    ''' </summary>
    Public ReadOnly Property Evasion As Integer
        Get
            Return IntValueST4
        End Get
    End Property
    ''' <summary>
    ''' パラメータ009スキルレベル
    ''' </summary>
    Public ReadOnly Property Critical As Integer
        Get
            Return IntValueST5
        End Get
    End Property
    ''' <summary>
    ''' パラメータ010フリー１
    ''' </summary>
    Public ReadOnly Property MoveRange As Integer
        Get
            Return IntValueB1
        End Get
    End Property
    ''' <summary>
    ''' パラメータ011フリー2
    ''' </summary>
    Public ReadOnly Property Cost As Integer
        Get
            Return IntValueB2
        End Get
    End Property
    ''' <summary>
    ''' パラメータ012魔術習得ポイント
    ''' </summary>
    Public ReadOnly Property Rank As Integer
        Get
            Return IntValueXp
        End Get
    End Property

    ''' <summary>
    ''' Each value is a ParseLine column plus one: Slot1 stands for column 0, and Slot4 to Slot15
    ''' stand for columns 3 to 14. The two text columns, 1 and 2, have no member. GetStat uses its
    ''' own zero-based index instead, so GetStat(CInt(UnitSlot.Slot5)) reads column 9, not column 4.
    ''' </summary>
    Public Enum UnitSlot As Integer
        Slot1 = 1
        Slot4 = 4
        Slot5 = 5
        Slot6 = 6
        Slot7 = 7
        Slot8 = 8
        Slot9 = 9
        Slot10 = 10
        Slot11 = 11
        Slot12 = 12
        Slot13 = 13
        Slot14 = 14
        Slot15 = 15
    End Enum
End Class
#End Region

#Region "MagicalGirl"
''' <summary>
''' プレイヤー情報 魔法少女
''' </summary>
''' <remarks></remarks>
Public Class ItemData
    ''' <summary>
    ''' オブジェクト内容の保存
    ''' </summary>
    ''' <remarks></remarks>
    'プレイヤー.ID   
    Dim IdxValue As Integer
    'プレイヤー.名前
    Dim Name As String

    ''' <summary>
    ''' Integer columns 2 to 5 of an ItemData record. Price, Quantity, Stock and Level read them
    ''' back, and so does GetField.
    ''' </summary>
    Dim IntValueBB As Integer
    Dim IntValueXP As Integer
    Dim IntValueLP As Integer
    Dim IntValueRP As Integer


    ''' <summary>
    ''' データの登録
    ''' </summary>
    ''' <param name="IntRecord">保存するデータ</param>
    ''' <remarks></remarks>
    Public Sub ParseLine(ByVal IntRecord As String)
        ' Expects at least 6 comma-separated fields. Fields 0 and 2 to 5 go through implicit
        ' String-to-Integer conversion, so non-numeric text throws InvalidCastException. A short
        ' line throws IndexOutOfRangeException.
        Dim CeList() As String
        CeList = IntRecord.Split(","c)
        IdxValue = CeList(0)
        Name = CeList(1)
        IntValueBB = CeList(2)
        IntValueXP = CeList(3)
        IntValueLP = CeList(4)
        IntValueRP = CeList(5)
    End Sub
    ''' <summary>
    ''' プレイヤーID
    ''' </summary>
    Public ReadOnly Property ItemId As Integer
        Get
            Return IdxValue
        End Get
    End Property

    ''' <summary>
    ''' プレイヤー名
    ''' </summary>
    Public ReadOnly Property ItemName As String
        Get
            Return Name
        End Get
    End Property
    ''' <summary>
    ''' 能力BB
    ''' </summary>
    Public ReadOnly Property Price As Integer
        Get
            Return IntValueBB
        End Get
    End Property
    ''' <summary>
    ''' 能力XP
    ''' </summary>
    Public ReadOnly Property Quantity As Integer
        Get
            Return IntValueXP
        End Get
    End Property
    ''' <summary>
    ''' 能力LP
    ''' </summary>
    Public ReadOnly Property Stock As Integer
        Get
            Return IntValueLP
        End Get
    End Property
    ''' <summary>
    ''' 能力RP
    ''' </summary>
    Public ReadOnly Property Level As Integer
        Get
            Return IntValueRP
        End Get
    End Property
    ''' <summary>
    ''' 種類を指定して値を返す
    ''' </summary>
    ''' <param name="category">ItemCategory, the ParseLine column plus one</param>
    Public Function GetField(ByVal category As ItemCategory) As Integer
        ' Column 1, the name, has no member. A value with no case returns 0.
        Dim value As Integer = 0
        Select Case category
            ' Example: after ParseLine("7,A,120,3,10,2"), GetField(Category1) returns 7 and
            ' GetField(Category4) returns 3, the value from column 3.
            Case ItemCategory.Category1
                value = IdxValue
            Case ItemCategory.Category3
                value = IntValueBB
            Case ItemCategory.Category4
                value = IntValueXP
            Case ItemCategory.Category5
                value = IntValueLP
            Case ItemCategory.Category6
                value = IntValueRP
        End Select
        Return value
    End Function

    Public Enum ItemCategory As Integer
        Category1 = 1
        Category3 = 3
        Category4 = 4
        Category5 = 5
        Category6 = 6
    End Enum
End Class
#End Region

#Region "Chest"
''' <summary>
''' Holds a two-column record, with column 0 exposed as MinLevel and column 1 as MaxLevel. Nothing
''' here checks that the first value is not larger than the second.
''' </summary>
Public Class LevelRange
    Dim IdxValue As Integer
    'チェストID

    Dim IntValueCount As Integer

    ''' <summary>
    ''' データの登録
    ''' </summary>
    ''' <param name="IntRecord">保存するデータ</param>
    ''' <remarks></remarks>
    Public Sub ParseLine(ByVal IntRecord As String)
        Dim CeList() As String
        CeList = IntRecord.Split(","c)
        ' Both columns are converted implicitly from text. A line with a single field throws
        ' IndexOutOfRangeException, and columns after 1 are ignored.
        IdxValue = CeList(0)
        IntValueCount = CeList(1)

    End Sub
    ''' <summary>
    ''' チェストID
    ''' </summary>
    Public ReadOnly Property MinLevel As Integer
        Get
            Return IdxValue
        End Get
    End Property

    ''' <summary>
    ''' 回数
    ''' </summary>
    Public ReadOnly Property MaxLevel As Integer
        Get
            Return IntValueCount
        End Get
    End Property
    ''' <summary>
    ''' Lower and Upper follow the column-plus-one numbering of the other record enums: Lower stands
    ''' for column 0 and Upper for column 1.
    ''' </summary>
    Public Enum RangeBound As Integer
        Lower = 1
        Upper = 2

    End Enum
End Class
#End Region

#Region "Clearing"
''' <summary>
''' 領地クリア状態
''' </summary>
''' <remarks></remarks>
Public Class SaveRecord
    ''' <summary>
    ''' オブジェクト内容の保存
    ''' </summary>
    ''' <remarks></remarks>
    'プレイヤー.ID   
    Dim IdxValue As Integer
    'プレイヤー.名前
    Dim Name As String

    ''' <summary>
    ''' Integer columns 2 to 16 of a SaveRecord line, kept in column order. Each one is read back by
    ''' one property and by GetField.
    ''' </summary>
    Dim IntValueHABI As Integer
    Dim IntValueLv As Integer
    Dim IntValueSP As Integer
    Dim IntValueST As Integer
    Dim IntValueMG As Integer
    Dim IntValueMA As Integer
    Dim IntValueST2 As Integer
    Dim IntValueST3 As Integer
    Dim IntValueST4 As Integer
    Dim IntValueST5 As Integer
    Dim IntValueB1 As Integer
    Dim IntValueB2 As Integer
    Dim IntValueXp As Integer
    Dim IntValueProt As Integer
    Dim IntValueAward As Integer
    Dim BoolCleared As Boolean

    ''' <summary>
    ''' Per-record counters and timestamp text. ParseLine creates them, Start and Reset overwrite
    ''' them, and Serialize and LoadCounters carry them to and from text. They are Nothing until
    ''' ParseLine runs, so every member that uses them needs ParseLine to have been called first.
    ''' </summary>
    Private obj_shTime As BoundedCounter
    Private obj_shDate As BoundedCounter
    Private str_Date As String

    ''' <summary>
    ''' Writes four semicolon-joined parts in the order LoadCounters reads them: the id, the two
    ''' counter readings and the timestamp text. For example, a record with id 5 whose counters read
    ''' 1 and 3 and whose stamp is empty gives "5;1;3;".
    ''' </summary>
    Public Function Serialize() As String
        Dim SaveData(3) As String

        SaveData(0) = IdxValue
        SaveData(1) = obj_shTime.ReadValue()
        SaveData(2) = obj_shDate.ReadValue()
        SaveData(3) = str_Date

        Return Join(SaveData, ";")
    End Function
    ''' <summary>
    ''' Reads a line produced by Serialize. Part 0, the id, is skipped and not compared with this
    ''' record, so the caller must pair each line with the right record. Parts 1 and 2 must be
    ''' integer text for CInt. The line needs all four parts, or indexing part 3 throws.
    ''' </summary>
    Public Sub LoadCounters(ByVal RoadLine As String)
        Dim splitWord() As String
        splitWord = RoadLine.Split(";"c)
        ' Writes into the counters that ParseLine created, so calling this before ParseLine fails
        ' on a Nothing reference.
        obj_shTime.WriteValue(CInt(splitWord(1)))
        obj_shDate.WriteValue(CInt(splitWord(2)))
        str_Date = splitWord(3)
    End Sub
    ''' <summary>
    ''' データの登録
    ''' </summary>
    ''' <param name="IntRecord">保存するデータ</param>
    ''' <remarks></remarks>
    Public Sub ParseLine(ByVal IntRecord As String)
        ' Needs at least 18 comma-separated fields, numbered 0 to 17. Each call rebuilds both
        ' counters and clears the timestamp, which discards any state set by Start or
        ' LoadCounters. Call LoadCounters after ParseLine, not before.
        Dim CeList() As String
        CeList = IntRecord.Split(","c)
        IdxValue = CeList(0)
        Name = CeList(1)
        IntValueHABI = CeList(2)
        IntValueLv = CeList(3)
        IntValueSP = CeList(4)
        IntValueST = CeList(5)
        IntValueMG = CeList(6)
        IntValueMA = CeList(7)
        IntValueST2 = CeList(8)
        IntValueST3 = CeList(9)
        IntValueST4 = CeList(10)
        IntValueST5 = CeList(11)
        IntValueB1 = CeList(12)
        IntValueB2 = CeList(13)
        IntValueXp = CeList(14)
        IntValueProt = CeList(15)
        IntValueAward = CeList(16)
        ' Implicit String-to-Boolean conversion accepts "True" or "False" in any letter case. It
        ' also accepts numeric text, where any nonzero value means True. Any other text throws
        ' InvalidCastException.
        BoolCleared = CeList(17)

        ' Both counters are built with the record name and the same remaining arguments, then
        ' written to 0. Reset restores this same state.
        obj_shTime = New BoundedCounter(Name, 0, "")
        obj_shTime.WriteValue(0)
        obj_shDate = New BoundedCounter(Name, 0, "")
        obj_shDate.WriteValue(0)
        str_Date = ""

    End Sub
    ''' <summary>
    ''' データ初期化[クリア]
    ''' </summary>
    Public Sub Start(ByVal CT As Integer)
        ' Writes 1 into the counter that IsActive compares with 1, stores CT in the counter that
        ' Value reads, and stamps the current local time.
        obj_shTime.WriteValue(1)
        obj_shDate.WriteValue(CT)
        ' The "yyyyMMddHHmmss" pattern always produces 14 characters. That is exactly the length
        ' TimestampText needs to reformat the stamp.
        str_Date = Now.ToString("yyyyMMddHHmmss")
    End Sub
    ''' <summary>
    ''' データ初期化[取消]
    ''' </summary>
    Public Sub Reset()
        ' Puts the counters and the stamp back to the values ParseLine sets, so the record carries
        ' the same state as right after parsing.
        obj_shTime.WriteValue(0)
        obj_shDate.WriteValue(0)
        str_Date = ""
    End Sub
    ''' <summary>
    ''' CDを参照
    ''' </summary>
    Public ReadOnly Property Value As Integer
        Get
            ' Reads the counter that Start fills with CT and that ParseLine and Reset set to 0.
            ' CInt converts whatever ReadValue returns.
            Return CInt(obj_shDate.ReadValue())
        End Get
    End Property
    ''' <summary>
    ''' プレイヤーID
    ''' </summary>
    Public ReadOnly Property RecordId As Integer
        Get
            Return IdxValue
        End Get
    End Property
    ''' <summary>
    ''' 記録日時
    ''' </summary>
    Public ReadOnly Property TimestampText As String
        Get
            ' Only a stamp of exactly 14 characters, as written by Start, is reformatted. The
            ' empty text left by ParseLine or Reset, or a loaded stamp of any other length,
            ' returns "データなし".
            Select Case str_Date.Length
                Case 14
                    ' Cuts at offsets 0, 4, 6, 8, 10 and 12 with lengths 4 and then 2, turning
                    ' yyyyMMddHHmmss into yyyy/MM/dd HH:mm:ss. The cut is by position only, so 14
                    ' characters of any kind are reformatted.
                    Return _
                        str_Date.Substring(0, 4) & "/" _
                        & str_Date.Substring(4, 2) & "/" _
                        & str_Date.Substring(6, 2) & " " _
                        & str_Date.Substring(8, 2) & ":" _
                        & str_Date.Substring(10, 2) & ":" _
                        & str_Date.Substring(12, 2)
                Case Else
                    Return "データなし"
            End Select
        End Get
    End Property
    ''' <summary>
    '''  データ型[bool]でクリア状態を返却する 値が1の時、Trueを返す
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsActive As Boolean
        Get
            ' Only a counter reading of exactly 1 counts as active. A reading of 0, or any other
            ' number, gives False.
            If obj_shTime.ReadValue() = 1 Then
                Return True
            Else : Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Reads column 2. The properties that follow read columns 3 to 16 in order, which is the same
    ''' order GetField uses.
    ''' </summary>
    Public ReadOnly Property Level As Integer
        Get
            Return IntValueHABI
        End Get
    End Property
    ''' <summary>
    ''' プレイヤー名
    ''' </summary>
    Public ReadOnly Property RecordName As String
        Get
            Return Name
        End Get
    End Property
    ''' <summary>
    ''' パラメータ001レベル
    ''' </summary>
    Public ReadOnly Property Experience As Integer
        Get
            Return IntValueLv
        End Get
    End Property
    ''' <summary>
    ''' パラメータ002SP
    ''' </summary>
    Public ReadOnly Property Gold As Integer
        Get
            Return IntValueSP
        End Get
    End Property
    ''' <summary>
    ''' パラメータ003ST
    ''' </summary>
    Public ReadOnly Property Turns As Integer
        Get
            Return IntValueST
        End Get
    End Property
    ''' <summary>
    ''' パラメータ004ＭＧ
    ''' </summary>
    Public ReadOnly Property Stage As Integer
        Get
            Return IntValueMG
        End Get
    End Property
    ''' <summary>
    ''' パラメータ005MA
    ''' </summary>
    Public ReadOnly Property Chapter As Integer
        Get
            Return IntValueMA
        End Get
    End Property
    ''' <summary>
    ''' パラメータ006スキルレベル
    ''' </summary>
    Public ReadOnly Property Rounds As Integer
        Get
            Return IntValueST2
        End Get
    End Property
    ''' <summary>
    ''' パラメータ007スキルレベル
    ''' </summary>
    Public ReadOnly Property Plays As Integer
        Get
            Return IntValueST3
        End Get
    End Property
    ''' <summary>
    ''' パラメータ008スキルレベル
    ''' </summary>
    Public ReadOnly Property Rank As Integer
        Get
            Return IntValueST4
        End Get
    End Property
    ''' <summary>
    ''' パラメータ009スキルレベル
    ''' </summary>
    Public ReadOnly Property Bonus As Integer
        Get
            Return IntValueST5
        End Get
    End Property
    ''' <summary>
    ''' パラメータ010フリー１
    ''' </summary>
    Public ReadOnly Property Combo As Integer
        Get
            Return IntValueB1
        End Get
    End Property
    ''' <summary>
    ''' パラメータ011フリー2
    ''' </summary>
    Public ReadOnly Property Misses As Integer
        Get
            Return IntValueB2
        End Get
    End Property
    ''' <summary>
    ''' パラメータ012魔術習得ポイント
    ''' </summary>
    Public ReadOnly Property Hits As Integer
        Get
            Return IntValueXp
        End Get
    End Property
    ''' <summary>
    ''' パラメータ013保護ポイント
    ''' </summary>
    Public ReadOnly Property Score As Integer
        Get
            Return IntValueProt
        End Get
    End Property
    ''' <summary>
    ''' パラメータ014上級専用Award
    ''' </summary>
    Public ReadOnly Property Stars As Integer
        Get
            Return IntValueAward
        End Get
    End Property

    ''' <summary>
    ''' Returns column 17 as converted by ParseLine. This flag is separate from IsActive, which
    ''' depends on the counters that Start and Reset change.
    ''' </summary>
    Public ReadOnly Property IsCleared As Boolean
        Get
            Return BoolCleared
        End Get
    End Property

    ''' <summary>
    ''' Returns the integer column chosen by a RecordField whose value is the column number plus
    ''' one. For example, GetField(RecordField.Gold), whose value is 5, returns column 4. Any value
    ''' without a case, including 2 for the name column, returns 0. The Boolean in column 17 cannot
    ''' be read here.
    ''' </summary>
    Public Function GetField(ByVal field As RecordField) As Integer
        Dim ReturnIntValue As Integer = 0
        Select Case field
            Case RecordField.RecordId
                ReturnIntValue = IdxValue
            Case RecordField.Level
                ReturnIntValue = IntValueHABI
            Case RecordField.Experience
                ReturnIntValue = IntValueLv
            Case RecordField.Gold
                ReturnIntValue = IntValueSP
            Case RecordField.Turns
                ReturnIntValue = IntValueST
            Case RecordField.Stage
                ReturnIntValue = IntValueMG
            Case RecordField.Chapter
                ReturnIntValue = IntValueMA
            Case RecordField.Rounds
                ReturnIntValue = IntValueST2
            Case RecordField.Plays
                ReturnIntValue = IntValueST3
            Case RecordField.Rank
                ReturnIntValue = IntValueST4
            Case RecordField.Bonus
                ReturnIntValue = IntValueST5
            Case RecordField.Combo
                ReturnIntValue = IntValueB1
            Case RecordField.Misses
                ReturnIntValue = IntValueB2
            Case RecordField.Hits
                ReturnIntValue = IntValueXp
            Case RecordField.Score
                ReturnIntValue = IntValueProt
            Case RecordField.Stars
                ReturnIntValue = IntValueAward
        End Select

        Return ReturnIntValue

    End Function

    ''' <summary>
    ''' The values 1 and 3 to 17 are ParseLine columns 0 and 2 to 16, each plus one. The name column
    ''' (value 2) and the cleared flag (value 18) are left out.
    ''' </summary>
    Public Enum RecordField As Integer
        RecordId = 1
        Level = 3
        Experience = 4
        Gold = 5
        Turns = 6
        Stage = 7
        Chapter = 8
        Rounds = 9
        Plays = 10
        Rank = 11
        Bonus = 12
        Combo = 13
        Misses = 14
        Hits = 15
        Score = 16
        Stars = 17
    End Enum
End Class
#End Region

#Region " RefMagicalGirl "
''' <summary>
''' Four integers that can be written to and read from text. The string constructor and Serialize
''' use the same semicolon-separated order, Left;Top;Width;Height, so New Viewport(v.Serialize())
''' restores v.
''' </summary>
Public Class Viewport
    ''' <summary>
    ''' Leaves all four values at 0.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' Needs at least four semicolon-separated parts, each accepted by CInt; extra parts are
    ''' ignored. For example, "10;20;300;200" gives Left 10, Top 20, Width 300 and Height 200.
    ''' </summary>
    Sub New(ByVal RoadLine As String)
        Dim splitWord() As String
        splitWord = RoadLine.Split(";"c)
        IntValueBB = CInt(splitWord(0))
        IntValueXp = CInt(splitWord(1))
        IntValueLp = CInt(splitWord(2))
        IntValueRp = CInt(splitWord(3))
    End Sub

    Public Function Serialize() As String

        Dim SaveData(3) As String

        ' Each Integer is converted to text implicitly before Join. Integer text never contains
        ' ";", so the four parts always split back apart cleanly.
        SaveData(0) = IntValueBB
        SaveData(1) = IntValueXp
        SaveData(2) = IntValueLp
        SaveData(3) = IntValueRp

        Return Join(SaveData, ";")

    End Function

    Dim IntValueBB As Integer
    Dim IntValueXp As Integer
    Dim IntValueLp As Integer
    Dim IntValueRp As Integer
    ''' <summary>
    '''　能力ＢＢ
    ''' </summary>
    Public Property Left As Integer
        Get
            ' Left, Top, Width and Height each read and write one backing field with no range
            ' check. Negative or zero sizes are stored exactly as given.
            Return IntValueBB
        End Get
        Set(ByVal value As Integer)
            IntValueBB = value
        End Set
    End Property
    ''' <summary>
    '''　能力XP
    ''' </summary>
    Public Property Top As Integer
        Get
            Return IntValueXp
        End Get
        Set(ByVal value As Integer)
            IntValueXp = value
        End Set
    End Property
    ''' <summary>
    '''　能力LP
    ''' </summary>
    Public Property Width As Integer
        Get
            Return IntValueLp
        End Get
        Set(ByVal value As Integer)
            IntValueLp = value
        End Set
    End Property
    ''' <summary>
    '''　能力RP
    ''' </summary>
    Public Property Height As Integer
        Get
            Return IntValueRp
        End Get
        Set(ByVal value As Integer)
            IntValueRp = value
        End Set
    End Property

End Class
''' <summary>
''' Loads every picture from one packed file into Globals.Images under fixed keys.
''' </summary>
Public Class TrialImageLoader

    ''' <summary>
    ''' Returns whether the pack file exists, and registers images only when it does. An error
    ''' during extraction or bitmap creation is not caught here, so it propagates as an exception
    ''' instead of becoming a False result.
    ''' </summary>
    Public Function ImageCreate() As Boolean
        Dim ReturnBool As Boolean
        ReturnBool = False
        Dim DataFilePath As String
        ' The pack is looked up in the Data folder under Application.StartupPath, the executable's
        ' folder, not under the current working directory.
        DataFilePath = Application.StartupPath & "\Data\mgcttrialimage.yrt"

        ' When FileExists reports False, nothing is read or registered and False is returned.
        ReturnBool = Globals.Files.FileExists(DataFilePath)
        If ReturnBool Then
            ' The whole pack is read into memory at once, and every range below is cut from this
            ' one array.
            Dim ImageFile() As Byte = Globals.Files.ReadAllBytes(DataFilePath)
            ' The ranges are contiguous, as in the sound pack: each start is the previous end plus 1.
            ' ExtractBytes restores bytes 4 to 7 of its range inside ImageFile itself, so a range may
            ' be cut only once. Keys that share one picture cut it once into a local array and build
            ' a Bitmap from that array for each key. Every key must be unique (the cache ignores case
            ' and keeps the first image of a duplicate key).
            Globals.Images.AddImage("メイン", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 0, 3439)))
            ' The offsets are fixed and contiguous. Resizing any picture in the pack therefore
            ' shifts every later start and end, and all of them must be updated together.
            Globals.Images.AddImage("メイン画面", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 3440, 6879)))
            Globals.Images.AddImage("闘技場", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 6880, 10320)))
            Globals.Images.AddImage("闘技場火属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 10321, 13760)))
            Globals.Images.AddImage("闘技場水属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 13761, 17201)))
            Globals.Images.AddImage("闘技場風属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 17202, 20641)))
            Globals.Images.AddImage("闘技場土属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 20642, 24081)))
            Globals.Images.AddImage("塔背景", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 24082, 30883)))
            Globals.Images.AddImage("塔枠", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 30884, 31246)))
            Globals.Images.AddImage("地上階", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 31247, 31610)))
            Globals.Images.AddImage("塔基礎", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 31611, 31800)))
            Globals.Images.AddImage("モンスター情報", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 31801, 32008)))
            Globals.Images.AddImage("モンスター詳細情報", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 32009, 32760)))
            Globals.Images.AddImage("塔詳細情報", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 32761, 33129)))
            Globals.Images.AddImage("トロフィ", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 33130, 33326)))
            Globals.Images.AddImage("メニュbase", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 33327, 33822)))
            Globals.Images.AddImage("メニュover", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 33823, 34318)))
            Globals.Images.AddImage("進行", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 34319, 35169)))
            ' One cut serves the three keys below. Each key still gets its own Bitmap object built
            ' from the shared array.
            Dim DropTargetImage() As Byte = Helpers.ExtractBytes(ImageFile, 35170, 35351)
            Globals.Images.AddImage("バイト", Helpers.BytesToBitmap(DropTargetImage))
            Globals.Images.AddImage("大会", Helpers.BytesToBitmap(DropTargetImage))
            Globals.Images.AddImage("探索", Helpers.BytesToBitmap(DropTargetImage))
            Globals.Images.AddImage("疲労", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 35352, 35452)))
            Globals.Images.AddImage("経験値", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 35453, 35553)))
            ' The six keys ランク1 to ランク6 all show this one picture.
            Dim RankImage() As Byte = Helpers.ExtractBytes(ImageFile, 35554, 35665)
            Globals.Images.AddImage("ランク1", Helpers.BytesToBitmap(RankImage))
            Globals.Images.AddImage("ランク2", Helpers.BytesToBitmap(RankImage))
            Globals.Images.AddImage("ランク3", Helpers.BytesToBitmap(RankImage))
            Globals.Images.AddImage("ランク4", Helpers.BytesToBitmap(RankImage))
            Globals.Images.AddImage("ランク5", Helpers.BytesToBitmap(RankImage))
            Globals.Images.AddImage("ランク6", Helpers.BytesToBitmap(RankImage))
            Globals.Images.AddImage("check", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 35666, 35779)))
            Globals.Images.AddImage("スクロール", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 35780, 36053)))
            Globals.Images.AddImage("素材", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 36054, 36207)))
            Globals.Images.AddImage("ランク", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 36208, 36343)))
            Globals.Images.AddImage("情報base", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 36344, 36742)))
            Globals.Images.AddImage("情報over", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 36743, 37141)))
            Globals.Images.AddImage("メッセージ画面1", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 37142, 38252)))
            Globals.Images.AddImage("メッセージ画面2", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 38253, 39362)))
            Globals.Images.AddImage("メッセージ画面3", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 39363, 40473)))
            Globals.Images.AddImage("メッセージ画面4", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 40474, 41583)))
            Globals.Images.AddImage("メッセージ画面5", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 41584, 42693)))
            Globals.Images.AddImage("発動base", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 42694, 42852)))
            Globals.Images.AddImage("発動over", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 42853, 43011)))
            Globals.Images.AddImage("体力", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 43012, 43132)))
            ' Five condition keys share this range, and the two keys after the next cut share that
            ' range in the same way.
            Dim ConditionImage() As Byte = Helpers.ExtractBytes(ImageFile, 43133, 43240)
            Globals.Images.AddImage("睡眠", Helpers.BytesToBitmap(ConditionImage))
            Globals.Images.AddImage("混乱", Helpers.BytesToBitmap(ConditionImage))
            Globals.Images.AddImage("暗闇", Helpers.BytesToBitmap(ConditionImage))
            Globals.Images.AddImage("毒", Helpers.BytesToBitmap(ConditionImage))
            Globals.Images.AddImage("麻痺", Helpers.BytesToBitmap(ConditionImage))
            Dim SkillKindImage() As Byte = Helpers.ExtractBytes(ImageFile, 43241, 43348)
            Globals.Images.AddImage("魔法", Helpers.BytesToBitmap(SkillKindImage))
            Globals.Images.AddImage("物理", Helpers.BytesToBitmap(SkillKindImage))
            Globals.Images.AddImage("無属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 43349, 43456)))
            Globals.Images.AddImage("火属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 43457, 43564)))
            Globals.Images.AddImage("水属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 43565, 43672)))
            Globals.Images.AddImage("風属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 43673, 43780)))
            Globals.Images.AddImage("土属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 43781, 43888)))
            Globals.Images.AddImage("作成", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 43889, 44192)))
            Globals.Images.AddImage("作成枠base", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 44193, 44511)))
            Globals.Images.AddImage("作成枠over", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 44512, 44829)))
            Globals.Images.AddImage("因子一覧", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 44830, 45098)))
            Globals.Images.AddImage("レシピ一覧", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 45099, 45355)))
            Globals.Images.AddImage("レシピ無属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 45356, 45464)))
            Globals.Images.AddImage("レシピ火属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 45465, 45573)))
            Globals.Images.AddImage("レシピ水属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 45574, 45682)))
            Globals.Images.AddImage("レシピ風属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 45683, 45791)))
            Globals.Images.AddImage("レシピ土属性", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 45792, 45900)))
            Globals.Images.AddImage("レシピ自由", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 45901, 46009)))
            Globals.Images.AddImage("無のマテリアル", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 46010, 46141)))
            Globals.Images.AddImage("火のマテリアル", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 46142, 46276)))
            Globals.Images.AddImage("水のマテリアル", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 46277, 46411)))
            Globals.Images.AddImage("風のマテリアル", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 46412, 46546)))
            Globals.Images.AddImage("土のマテリアル", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 46547, 46681)))
            ' Both ranges are cut once, before the loop, so the loop's 160 AddImage calls all
            ' reuse the same two arrays.
            Dim SpeciesImage() As Byte = Helpers.ExtractBytes(ImageFile, 46682, 46926)
            Dim ThumbnailImage() As Byte = Helpers.ExtractBytes(ImageFile, 46927, 47072)
            ' Every species (ids 1 to 80 of the game data, loaded before this) shares one placeholder
            ' picture and one thumbnail.
            For species As Integer = 1 To 80
                Globals.Images.AddImage(Globals.Items.GetCreatureName(species), Helpers.BytesToBitmap(SpeciesImage))
                Globals.Images.AddImage("縮小" & Globals.Items.GetCreatureName(species), Helpers.BytesToBitmap(ThumbnailImage))
            Next
            ' One cut serves 43 keys: eight facility names in five attribute forms each, plus
            ' three names without an attribute.
            Dim FacilityImage() As Byte = Helpers.ExtractBytes(ImageFile, 47073, 47262)
            Globals.Images.AddImage("無の個室", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("火の個室", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("水の個室", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("風の個室", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("土の個室", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("無の育成部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("火の育成部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("水の育成部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("風の育成部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("土の育成部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("無の訓練所", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("火の訓練所", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("水の訓練所", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("風の訓練所", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("土の訓練所", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("無の特訓部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("火の特訓部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("水の特訓部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("風の特訓部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("土の特訓部屋", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("無の道場", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("火の道場", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("水の道場", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("風の道場", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("土の道場", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("無の素材炉", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("火の素材炉", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("水の素材炉", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("風の素材炉", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("土の素材炉", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("無の加工装置", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("火の加工装置", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("水の加工装置", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("風の加工装置", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("土の加工装置", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("無の増幅陣", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("火の増幅陣", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("水の増幅陣", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("風の増幅陣", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("土の増幅陣", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("陳列棚", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("倉庫", Helpers.BytesToBitmap(FacilityImage))
            Globals.Images.AddImage("居住区", Helpers.BytesToBitmap(FacilityImage))
            ' The thirteen factor keys, 因子0 to 因子12, share this one picture.
            Dim FactorImage() As Byte = Helpers.ExtractBytes(ImageFile, 47263, 47375)
            Globals.Images.AddImage("因子0", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子1", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子2", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子3", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子4", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子5", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子6", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子7", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子8", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子9", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子10", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子11", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("因子12", Helpers.BytesToBitmap(FactorImage))
            Globals.Images.AddImage("効果牙", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 47376, 48004)))
            ' Ten effect keys share this range, while 効果牙 above and 効果爆発 below each have a range
            ' of their own.
            Dim EffectImage1() As Byte = Helpers.ExtractBytes(ImageFile, 48005, 48727)
            Globals.Images.AddImage("効果打撃", Helpers.BytesToBitmap(EffectImage1))
            Globals.Images.AddImage("効果斬撃", Helpers.BytesToBitmap(EffectImage1))
            Globals.Images.AddImage("効果炎", Helpers.BytesToBitmap(EffectImage1))
            Globals.Images.AddImage("効果水", Helpers.BytesToBitmap(EffectImage1))
            Globals.Images.AddImage("効果風", Helpers.BytesToBitmap(EffectImage1))
            Globals.Images.AddImage("効果岩", Helpers.BytesToBitmap(EffectImage1))
            Globals.Images.AddImage("効果魔弾", Helpers.BytesToBitmap(EffectImage1))
            Globals.Images.AddImage("効果強化", Helpers.BytesToBitmap(EffectImage1))
            Globals.Images.AddImage("効果妨害", Helpers.BytesToBitmap(EffectImage1))
            Globals.Images.AddImage("効果氷", Helpers.BytesToBitmap(EffectImage1))
            ' This is the last range cut from the pack. A picture appended to the pack would start
            ' at 50071.
            Globals.Images.AddImage("効果爆発", Helpers.BytesToBitmap(Helpers.ExtractBytes(ImageFile, 48728, 50070)))
        End If

        ' True here means the file existed and every registration above ran without an exception.
        Return ReturnBool

    End Function

End Class

''' <summary>
''' Loads the music and sound effects from one packed file into Globals.Sounds.
''' </summary>
Public Class TrialSoundLoader

    ''' <summary>
    ''' Returns whether the pack file exists, and registers sounds only when it does. A missing file
    ''' gives False without any message.
    ''' </summary>
    Public Function LoadSoundEffects() As Boolean
        Dim ReturnBool As Boolean
        ReturnBool = False
        Dim DataFilePath As String
        DataFilePath = Application.StartupPath & "\Data\mgcttrialsound.yrt"

        ReturnBool = Globals.Files.FileExists(DataFilePath)
        If ReturnBool Then
            ' The whole pack, over thirteen million bytes, stays in memory while the ranges are
            ' cut from it.
            Dim SoundFile() As Byte = Globals.Files.ReadAllBytes(DataFilePath)
            ' The ranges run back to back, as in the image pack: 1585413 starts right after the
            ' end 1585412. Growing or shrinking one sound shifts every later start and end. Music
            ' entries pass the size of their range as the last argument; here 0 to 1585412 gives
            ' 1585413.
            Globals.Sounds.AddSound("通常戦闘", Helpers.ExtractBytes(SoundFile, 0, 1585412), SoundEntry.SoundKind.Music, 1585413)
            ' Effect entries pass 0 as the last argument, where music entries pass the size of
            ' their range.
            Globals.Sounds.AddSound("お金", Helpers.ExtractBytes(SoundFile, 1585413, 1705316), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("トロフィ", Helpers.ExtractBytes(SoundFile, 1705317, 1738118), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("ランクアップ", Helpers.ExtractBytes(SoundFile, 1738119, 1791538), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("レベルアップ", Helpers.ExtractBytes(SoundFile, 1791539, 1858856), SoundEntry.SoundKind.Effect, 0)
            ' Size check: 3855288 - 1858857 + 1 = 1996432, which is the value passed. The same
            ' holds for every music entry, so keep this number in step whenever the range changes.
            Globals.Sounds.AddSound("夏", Helpers.ExtractBytes(SoundFile, 1858857, 3855288), SoundEntry.SoundKind.Music, 1996432)
            Globals.Sounds.AddSound("秋", Helpers.ExtractBytes(SoundFile, 3855289, 6804060), SoundEntry.SoundKind.Music, 2948772)
            Globals.Sounds.AddSound("春", Helpers.ExtractBytes(SoundFile, 6804061, 10047757), SoundEntry.SoundKind.Music, 3243697)
            Globals.Sounds.AddSound("冬", Helpers.ExtractBytes(SoundFile, 10047758, 11424423), SoundEntry.SoundKind.Music, 1376666)
            Globals.Sounds.AddSound("beep12", Helpers.ExtractBytes(SoundFile, 11424424, 11438719), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("bell01", Helpers.ExtractBytes(SoundFile, 11438720, 11445321), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("biri00", Helpers.ExtractBytes(SoundFile, 11445322, 11448477), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("biri02", Helpers.ExtractBytes(SoundFile, 11448478, 11454081), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("bom06", Helpers.ExtractBytes(SoundFile, 11454082, 11468019), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("bom15", Helpers.ExtractBytes(SoundFile, 11468020, 11551887), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("bom00", Helpers.ExtractBytes(SoundFile, 11551888, 11575637), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("bom01", Helpers.ExtractBytes(SoundFile, 11575638, 11596595), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("bom20_c", Helpers.ExtractBytes(SoundFile, 11596596, 11627298), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("bom32", Helpers.ExtractBytes(SoundFile, 11627299, 11698862), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("bosu16", Helpers.ExtractBytes(SoundFile, 11698863, 11706130), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("bosu25_b", Helpers.ExtractBytes(SoundFile, 11706131, 11738774), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("buble03", Helpers.ExtractBytes(SoundFile, 11738775, 11785328), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("burst00", Helpers.ExtractBytes(SoundFile, 11785329, 11816515), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("byoro06", Helpers.ExtractBytes(SoundFile, 11816516, 11830863), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("chari10", Helpers.ExtractBytes(SoundFile, 11830864, 11873061), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("close01", Helpers.ExtractBytes(SoundFile, 11873062, 11896537), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("cursor02", Helpers.ExtractBytes(SoundFile, 11896538, 11936017), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("cursor09", Helpers.ExtractBytes(SoundFile, 11936018, 11963281), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("cursor10", Helpers.ExtractBytes(SoundFile, 11963282, 11998877), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("cursor26", Helpers.ExtractBytes(SoundFile, 11998878, 12057569), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("don03", Helpers.ExtractBytes(SoundFile, 12057570, 12098461), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("don09_a", Helpers.ExtractBytes(SoundFile, 12098462, 12140253), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("don19", Helpers.ExtractBytes(SoundFile, 12140254, 12249019), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("don20", Helpers.ExtractBytes(SoundFile, 12249020, 12292605), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("eat05", Helpers.ExtractBytes(SoundFile, 12292606, 12335145), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("eco00", Helpers.ExtractBytes(SoundFile, 12335146, 12373563), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("eco01", Helpers.ExtractBytes(SoundFile, 12373564, 12408875), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("eco03", Helpers.ExtractBytes(SoundFile, 12408876, 12463959), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("fall04", Helpers.ExtractBytes(SoundFile, 12463960, 12580339), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("fire00", Helpers.ExtractBytes(SoundFile, 12580340, 12646943), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("fire01", Helpers.ExtractBytes(SoundFile, 12646944, 12715283), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("fire02", Helpers.ExtractBytes(SoundFile, 12715284, 12831807), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("freeze02", Helpers.ExtractBytes(SoundFile, 12831808, 12858439), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("gara00", Helpers.ExtractBytes(SoundFile, 12858440, 12889605), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("gas03", Helpers.ExtractBytes(SoundFile, 12889606, 12933425), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("gun00_r", Helpers.ExtractBytes(SoundFile, 12933426, 12949563), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("gun04", Helpers.ExtractBytes(SoundFile, 12949564, 12976151), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("gun05", Helpers.ExtractBytes(SoundFile, 12976152, 13002739), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("gun28", Helpers.ExtractBytes(SoundFile, 13002740, 13025718), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("hit18", Helpers.ExtractBytes(SoundFile, 13025719, 13034846), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("hit79", Helpers.ExtractBytes(SoundFile, 13034847, 13054274), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("kachi07", Helpers.ExtractBytes(SoundFile, 13054275, 13063772), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("mecha04", Helpers.ExtractBytes(SoundFile, 13063773, 13083840), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("mecha15", Helpers.ExtractBytes(SoundFile, 13083841, 13177068), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("mecha23_a", Helpers.ExtractBytes(SoundFile, 13177069, 13199964), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("mizu03", Helpers.ExtractBytes(SoundFile, 13199965, 13235968), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("power07", Helpers.ExtractBytes(SoundFile, 13235969, 13248266), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("puu26", Helpers.ExtractBytes(SoundFile, 13248267, 13267538), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("swing04", Helpers.ExtractBytes(SoundFile, 13267539, 13278548), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("swing10", Helpers.ExtractBytes(SoundFile, 13278549, 13294308), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("swing20", Helpers.ExtractBytes(SoundFile, 13294309, 13299989), SoundEntry.SoundKind.Effect, 0)
            Globals.Sounds.AddSound("swing41", Helpers.ExtractBytes(SoundFile, 13299990, 13392493), SoundEntry.SoundKind.Effect, 0)
            ' This is the last sound range, and its end, 13481625, is the highest offset used in
            ' the pack.
            Globals.Sounds.AddSound("water02", Helpers.ExtractBytes(SoundFile, 13392494, 13481625), SoundEntry.SoundKind.Effect, 0)
        End If

        ' Nothing about the file is checked beyond its existence. True means every AddSound call
        ' above ran without an exception.
        Return ReturnBool

    End Function

End Class

Public Class ReservedEntry
End Class

''' <summary>
''' Decodes a keyed data pack into 25 text sections and hands each section to the store that
''' receives it.
''' </summary>
Public Class TrialDataLoader
    ''' <summary>
    ''' Key is passed unchanged to Helpers.DecodeWithKey. Returns False without a message when the
    ''' file is missing. Returns False after showing a message box when the decoded text does not
    ''' split into exactly 25 sections.
    ''' </summary>
    Public Function LoadGameData(ByVal Key As String) As Boolean

        Dim ReturnBool As Boolean
        Dim DataFilePath As String
        DataFilePath = Application.StartupPath & "\Data\mgcttrialgamedata.yrt"

        ReturnBool = Globals.Files.FileExists(DataFilePath)
        If ReturnBool Then
            Dim fileBytes() As Byte = Globals.Files.ReadAllBytes(DataFilePath)
            Dim GameData() As String
            ' The decoded bytes are read as UTF-16 little-endian text (Encoding.Unicode). They
            ' must be in that encoding for the split below to find the separators.
            Dim decodedBytes As Byte() = Helpers.DecodeWithKey(fileBytes, Key)
            Dim dataText As String = System.Text.Encoding.Unicode.GetString(decodedBytes, 0, decodedBytes.Length)
            ' Sections are separated by ";", so no section's text may contain a semicolon. One
            ' extra or missing separator changes the count and triggers the message below.
            GameData = dataText.Split(";"c)

            ' The section count is the only check that decoding worked. Text that splits into 25
            ' parts passes this check even if a section's contents are malformed.
            If GameData.Length = 25 Then
                ' Sections are dispatched in index order, so each store receives its sections in
                ' ascending order. Every call passes the section index as well as the text.
                For section As Integer = 0 To GameData.Length - 1
                    Select Case section
                        ' Every index from 0 to 24 has exactly one target. Four go to Monsters
                        ' here, six to Trophies, two to Storage and one to Localizer. The
                        ' remaining twelve (3, 4, 7, 8, 10, 12, 13, 14, 17, 18, 19 and 20) go to
                        ' Items.
                        Case 0, 6, 15, 16
                            Globals.Monsters.ApplyDataSection(section, GameData(section))
                        Case 1, 2, 5, 9, 11, 21
                            Globals.Trophies.ImportSection(section, GameData(section))
                        Case 22, 23
                            Globals.Storage.LoadTable(section, GameData(section))
                        Case 24
                            ' Section 24 must be a single number. CInt throws if its text is not
                            ' numeric, and by then sections 0 to 23 have already been applied.
                            Globals.Localizer.WriteValue(CInt(GameData(section)))
                        Case Else
                            Globals.Items.LoadSection(section, GameData(section))
                    End Select
                Next
            Else
                ' The check runs before the loop, so nothing has been dispatched when this message
                ' appears.
                MsgBox("ゲームデータを正常に復号できませんでした")
                ReturnBool = False
            End If

        End If

        ' True only when the file existed and all 25 sections were dispatched without an
        ' exception.
        Return ReturnBool

    End Function

End Class
#End Region
