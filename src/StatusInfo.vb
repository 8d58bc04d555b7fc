' Adds current HP and MP to a CharaInfo, along with clamping setters and the Ref index and RefInfo
' link used by subclasses.
Namespace Rpg
Public Class StatusInfo
    Inherits CharaInfo

    Public Ref As Integer

    Protected RefInfo As CharaInfo

    Public HP As Integer
    Public MP As Integer

    Public Enum STATUSKIND
        HP
        MP
    End Enum

    Public Overridable Sub SetStatus(ByVal sk As STATUSKIND, ByVal num As Integer)
        Select Case sk
            Case STATUSKIND.HP
                ' Clamps into the range 0 to max: with MHP 50, 73 stores 50 and -4 stores 0.
                If num > MHP Then HP = MHP Else If num < 0 Then HP = 0 Else HP = num
            Case STATUSKIND.MP
                If num > MMP Then MP = MMP Else If num < 0 Then MP = 0 Else MP = num
        End Select

    End Sub

    Public Overridable Function GetStatus(ByVal sk As STATUSKIND) As Integer
        Select Case sk
            Case STATUSKIND.HP
                Return HP
            Case STATUSKIND.MP
                Return MP
        End Select
    End Function

    Public Sub AddStatus(ByVal sk As STATUSKIND, ByVal num As Integer)
        ' Goes through the overridable pair, so on a FightInfo the result also reaches the hero.
        SetStatus(sk, GetStatus(sk) + num)
    End Sub

End Class
End Namespace
