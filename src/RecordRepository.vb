''' <summary>
''' Holds two lookup tables loaded from text: skill rows as Point3 and unit rows as UnitRecord, each
''' keyed by "ID" plus the row's number. LoadTable picks the parser by table number, and the Get
''' functions read the tables back, returning "" or 0 when a key is missing. UnitRecord parses one
''' comma-separated line into fixed fields and exposes them through properties or GetStat.
''' </summary>
Public Class RecordRepository
    ''' <summary>
    ''' Skill table, keyed by "ID" plus Point3.X.
    ''' </summary>
    Private mWazaListOrigin As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Unit table, keyed by "ID" plus UnitRecord.Id.
    ''' </summary>
    Private mMonsterOrigin As Microsoft.VisualBasic.Collection
    Private Const strClass As String = "clsMngBattle "
    Public Sub New()
        mWazaListOrigin = New Microsoft.VisualBasic.Collection
        mMonsterOrigin = New Microsoft.VisualBasic.Collection
    End Sub
    Public Function GetUnitName(ByVal MonsterNo As Integer) As String
        Dim str As String = ""
        ' A missing key makes the Collection lookup throw; the empty Catch turns that into the
        ' default "" (0 in the numeric getters).
        Try
            Dim temp As UnitRecord = CType(mMonsterOrigin("ID" & CType(MonsterNo, String)), UnitRecord)
            str = temp.Name
        Catch ex As Exception
        End Try
        Return (str)
    End Function
    Public Function GetUnitSummary(ByVal MonsterNo As Integer) As String
        Dim str As String = ""
        Try
            Dim temp As UnitRecord = CType(mMonsterOrigin("ID" & CType(MonsterNo, String)), UnitRecord)
            str = temp.Summary
        Catch ex As Exception
        End Try
        Return (str)
    End Function
    Public Function GetUnitStat(ByVal MonsterNo As Integer, ByVal enumKind As UnitRecord.StatField) As Integer
        Dim str As Integer = 0
        Try
            Dim temp As UnitRecord = CType(mMonsterOrigin("ID" & CType(MonsterNo, String)), UnitRecord)
            str = temp.GetStat(enumKind)
        Catch ex As Exception
        End Try
        Return (str)
    End Function
    Public Function GetSkillStat(ByVal WazaNo As Integer, ByVal enumKind As Point3.Axis) As Integer
        Dim str As Integer = 0
        Try
            Dim temp As Point3 = CType(mWazaListOrigin("ID" & CType(WazaNo, String)), Point3)
            str = temp.GetStatus(enumKind)
        Catch ex As Exception
        End Try
        Return (str)
    End Function
    ''' <summary>
    ''' Looks in the unit table and returns Summary, the same field that GetUnitSummary returns.
    ''' </summary>
    Public Function GetUnitRemarks(ByVal WazaNo As Integer) As String
        Dim str As String = ""
        Try
            Dim temp As UnitRecord = CType(mMonsterOrigin("ID" & CType(WazaNo, String)), UnitRecord)
            str = temp.Summary
        Catch ex As Exception
        End Try
        Return (str)
    End Function
    'fileImportBattle
    Public Sub LoadTable(ByVal ID As Integer, ByRef str1 As String)
        Select Case ID
            Case 22
                clsMngBattle(str1)
            Case 23
                clsDataBaseMonsters(str1)
        End Select
    End Sub
    Private Sub clsMngBattle(ByVal str1 As String)
        ' CRLF is first collapsed to CR so that a single-character split handles both line
        ' endings. For example, "a\r\nb\r\n" splits into a, b and a trailing empty string, which
        ' the empty check skips.
        Dim str2 As String = str1.Replace(vbNewLine, vbCr)
        Dim column() As String
        Dim mWaza As Point3
        Dim i As Integer

        Dim strTemp(0) As Char
        strTemp(0) = vbCr
        column = str2.Split(strTemp)

        For i = 1 To column.Count

            If column(i - 1) <> "" Then
                mWaza = New Point3
                mWaza.Parse(column(i - 1))
                ' Collection.Add throws if the key already exists, so a repeated X stops the load
                ' with the earlier rows kept.
                mWazaListOrigin.Add(mWaza, "ID" & CType(mWaza.X, String))

                mWaza = Nothing
            End If
        Next
    End Sub
    Private Sub clsDataBaseMonsters(ByVal str1 As String)
        Dim str2 As String = str1.Replace(vbNewLine, vbCr)
        Dim column() As String
        Dim mMonster As UnitRecord
        Dim i As Integer

        Dim strTemp(0) As Char
        strTemp(0) = vbCr
        column = str2.Split(strTemp)

        For i = 1 To column.Count

            If column(i - 1) <> "" Then
                mMonster = New UnitRecord
                mMonster.ParseLine(column(i - 1))
                ' A repeated Id throws here in the same way, stopping the load with the earlier
                ' rows kept.
                mMonsterOrigin.Add(mMonster, "ID" & CType(mMonster.Id, String))

                mMonster = Nothing
            End If
        Next
    End Sub
End Class
Public Class UnitRecord
    Private mBaseNo As Integer
    Private mBaseName As String
    Private mAttack As Integer
    Private mDefense As Integer
    Private mHit As Integer
    Private mEvade As Integer
    Private mSummary As String
    ''' <summary>
    ''' Each numeric field's value is its column index plus one. The value 2 is skipped because
    ''' column 1 holds the text name.
    ''' </summary>
    Public Enum StatField
        Id = 1
        Attack = 3
        Defense = 4
        Hit = 5
        Evade = 6
    End Enum
    ''' <summary>
    ''' Expects at least seven comma-separated columns: id, name, attack, defense, hit, evade and
    ''' summary. Fewer columns or non-numeric numbers throw out of LoadTable, and a summary
    ''' containing a comma keeps only its first part. Example: 5,A,10,8,6,4,B gives Id 5, Attack 10,
    ''' Evade 4 and Summary B.
    ''' </summary>
    Public Sub ParseLine(ByVal str1 As String)
        Dim str2 As String = str1
        Dim column() As String
        Dim strTemp(0) As Char
        strTemp(0) = ","
        column = str2.Split(strTemp)
        mBaseNo = CType(column(0), Integer)
        mBaseName = CType(column(1), String)
        mAttack = CType(column(2), Integer)
        mDefense = CType(column(3), Integer)
        mHit = CType(column(4), Integer)
        mEvade = CType(column(5), Integer)

        mSummary = CType(column(6), String)

    End Sub
    Public ReadOnly Property Id() As Integer
        Get
            Return mBaseNo
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return mBaseName
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Return mAttack
        End Get
    End Property
    Public ReadOnly Property Defense() As Integer
        Get
            Return mDefense
        End Get
    End Property
    Public ReadOnly Property Hit() As Integer
        Get
            Return mHit
        End Get
    End Property
    Public ReadOnly Property Evade() As Integer
        Get
            Return mEvade
        End Get
    End Property
    Public ReadOnly Property Summary() As String
        Get
            Return mSummary
        End Get
    End Property
    ''' <summary>
    ''' Any StatField value not listed, such as 2, returns 0.
    ''' </summary>
    Public Function GetStat(ByVal enumKind As StatField) As Integer
        Select Case enumKind
            Case StatField.Id
                Return (mBaseNo)
            Case StatField.Attack
                Return (mAttack)
            Case StatField.Defense
                Return (mDefense)
            Case StatField.Hit
                Return (mHit)
            Case StatField.Evade
                Return (mEvade)
        End Select
        Return (0)
    End Function
End Class
