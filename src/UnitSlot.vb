Option Strict On
Option Explicit On


''' <summary>
''' Pairs a unit kind with a slot index. The kind is fixed at construction; the slot, read-only from
''' outside, is the turns left and only CountDown lowers it.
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
    ''' <summary>
    ''' Takes one turn off Slot and stops at 0, the value at which TickConditions drops the entry.
    ''' </summary>
    Public Sub CountDown()
        If _id > 0 Then _id -= 1
    End Sub
End Class
