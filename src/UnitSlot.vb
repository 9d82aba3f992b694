Option Strict On
Option Explicit On


''' <summary>
''' Pairs a unit kind with a slot index; both are fixed at construction and read-only afterwards.
''' </summary>
Public Class UnitSlot
    '味方情報取得用クラス
    Public Sub New(ByVal kind As Formation.ConditionKind, ByVal slotIndex As Integer)
        _hero = kind
        _id = slotIndex
    End Sub
    Private _hero As Formation.ConditionKind
    Public ReadOnly Property Unit As Formation.ConditionKind
        Get
            Return _hero
        End Get
    End Property
    Private _id As Integer
    Public ReadOnly Property Slot As Integer
        Get
            Return _id
        End Get
    End Property
End Class
