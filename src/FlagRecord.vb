''' <summary>
''' Loads an id, a label and seven Boolean flags from one comma-separated line and returns them
''' through read-only properties. GetId is the only slot lookup, and FlagSlot has only Id, so any
''' other slot number gives 0.
''' </summary>
Public Class FlagRecord
#Region "定数宣言"
    Public Enum FlagSlot
        ''' <summary>
        ''' 該当する章に設定されているBP
        ''' </summary>
        Id = &H1
    End Enum
#End Region

#Region "メンバー変数"
    Private _id As Integer
    Private _label As String
    Private _flag1 As Boolean
    Private _flag2 As Boolean
    Private _flag3 As Boolean
    Private _flag4 As Boolean
    Private _flag5 As Boolean
    Private _flag6 As Boolean
    Private _flag7 As Boolean
#End Region

#Region "初期化"
    Public Sub LoadFromText(ByVal text As String)
        '消費BP
        '代替の消費内容
        '材料あり
        '石の制限あり
        '発動用媒体としては不完全か[←を消せ]発動対象の制限あり[←を消せ]
        '発動媒体としては不完全か[←を消せ]UNUSED[←を消せ]
        '石を破壊するものあり
        '解除するかずあり
        '石の制限無視不可能[←を消せ]反作用制御は常に最大になる[←を消せ]
        Dim sp() As String = text.Split(CChar(","))
        ' Needs nine parts: the id, the label, then seven flags. Fewer parts throw
        ' IndexOutOfRangeException.
        _id = CInt(sp(0))
        ' A label containing a comma shifts every flag by one part.
        _label = CStr(sp(1))
        ' CBool accepts "True" or "False" in any case, and also numeric text, where "0" gives
        ' False and any other number, such as "1" or "-1", gives True. Anything else throws
        ' InvalidCastException.
        _flag1 = CBool(sp(2))
        _flag2 = CBool(sp(3))
        _flag3 = CBool(sp(4))
        _flag4 = CBool(sp(5))
        _flag5 = CBool(sp(6))
        _flag6 = CBool(sp(7))
        _flag7 = CBool(sp(8))
    End Sub
#End Region

#Region "プロパティ"
    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property Label() As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Flag1() As Boolean
        Get
            Return _flag1
        End Get
    End Property
    Public ReadOnly Property Flag2() As Boolean
        Get
            Return _flag2
        End Get
    End Property
    Public ReadOnly Property Flag3() As Boolean
        Get
            Return _flag3
        End Get
    End Property
    Public ReadOnly Property Flag4() As Boolean
        Get
            Return _flag4
        End Get
    End Property
    Public ReadOnly Property Flag5() As Boolean
        Get
            Return _flag5
        End Get
    End Property
    Public ReadOnly Property Flag6() As Boolean
        Get
            Return _flag6
        End Get
    End Property
    Public ReadOnly Property Flag7() As Boolean
        Get
            Return _flag7
        End Get
    End Property
    Public Function GetId(ByVal slot As FlagRecord.FlagSlot) As Integer
        ' Stays 0 unless the slot is Id, number 1.
        Dim result As Integer = 0
        Dim selected As FlagSlot = slot
        Select Case selected
            Case FlagSlot.Id
                result = _id
        End Select
        Return result
    End Function
#End Region


End Class
