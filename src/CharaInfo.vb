' Holds one combatant's name and stats, along with overridable hooks whose base bodies are empty
' and so return 0 or False, and a method that scales the core stats.
Namespace Rpg
Public Class CharaInfo

    Public Name As String
    Public MHP As Integer
    Public MMP As Integer
    Public Str As Integer
    Public Def As Integer
    Public Fast As Integer
    Public MStr As Integer
    Public MDef As Integer
    Public DFire As Byte
    Public DWater As Byte
    Public DThunder As Byte
    Public DWind As Byte

    Public Overridable Function GetAttackStyle() As Integer
    End Function


    Public Overridable Function GetSize() As Integer
    End Function


    Public Overridable Function IsBoss() As Boolean
    End Function


    Public Overridable Sub SetDefAbnormal(ByVal refFight As FightInfo)
    End Sub


    Public Overridable Function GetAfterDamageHP() As Integer
    End Function


    Public Overridable Function GetAfterDamageMP() As Integer
    End Function

    ''' <summary>
    ''' Multiplies the seven numeric stats by rate. CInt rounds to nearest, with halves going to
    ''' even, so rate 1.5 turns MHP 25 into 38. Name and the four elemental Byte fields stay
    ''' unchanged.
    ''' </summary>
    Public Sub ReinforceStatus(ByVal rate As Double)
        MHP = CInt(MHP * rate)
        MMP = CInt(MMP * rate)
        Str = CInt(Str * rate)
        Def = CInt(Def * rate)
        Fast = CInt(Fast * rate)
        MStr = CInt(MStr * rate)
        MDef = CInt(MDef * rate)
    End Sub

End Class
End Namespace
