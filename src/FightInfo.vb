' Holds one combatant's state for a single battle, built over either an enemy or a hero (RefInfo)
' and copying that character's stats at construction. Temporary modifiers (the T fields) sit on
' top of those stats and are read through GetStatus, which for heroes also adds live equipment
' bonuses and clamps the result. HP and MP changes to a hero are written back to the hero.
' ResetDamage keeps the last Damage in Damage_Prev, and the status flags feed IsMovable and
' CheckDeath.
Namespace Rpg
Public Class FightInfo
    Inherits StatusInfo

    Private Const SUBSTATUS_DEC_RATE As Double = 8 / 10

    Public Structure FightAction

        Public Act As FIGHT_ACT
        Public Index As Integer
        Public Obj As Integer

        ''' <summary>
        ''' The parameter order (index, act, object) differs from the field order, so callers must
        ''' pass the index first.
        ''' </summary>
        Public Sub SetAction(ByVal IndexIM As Integer, ByVal ActNum As FIGHT_ACT, ByVal ONum As Integer)
            Act = ActNum
            Index = IndexIM
            Obj = ONum
        End Sub

        Public Sub Reset()
            Act = FIGHT_ACT.NoAct
            Index = 0
            Obj = 0
        End Sub

    End Structure

    Public Structure FightDamage

        Public Value As Integer
        Public IsDamaged As Boolean
        Public IsMissed As Boolean

        Public Sub Reset()
            Value = 0
            IsDamaged = False
            IsMissed = False
        End Sub

    End Structure

    Private IsEnemy As Boolean

    Private TStr As Integer
    Private TDef As Integer
    Private TFast As Integer
    Private TMStr As Integer
    Private TMDef As Integer

    Public Poison As Boolean
    Public Paralysis As Boolean
    Public Confusion As Boolean
    Public Sleep As Boolean
    Public Death As Boolean

    Public Enum ABNORMALKIND
        ABN_POISON = 5
        ABN_PARALYSIS
        ABN_CONFUSION
        ABN_STOP
        ABN_DEATH
    End Enum

    Public Enum FIGHT_ACT
        NoAct
        Attack
        UseItem
        UseMagic
        Special
        Escape
        Wait
    End Enum

    Public Enum STATUSKIND
        HP
        MP
        TSTR
        TDEF
        TFAST
        TMSTR
        TMDEF
        STR
        DEF
        FAST
        MSTR
        MDEF
    End Enum

    Public Action As FightAction
    Public Damage As FightDamage
    Public Damage_Prev As FightDamage

    Public Sub New(ByVal aIsEnemy As Boolean, ByVal aRef As Integer)

        IsEnemy = aIsEnemy
        Ref = aRef

        ' Enemies enter at full HP and MP, while heroes carry their current HP and MP into the
        ' fight.
        If IsEnemy Then
            RefInfo = Enemy(Ref)
            HP = RefInfo.MHP
            MP = RefInfo.MMP
        Else
            RefInfo = Heroes.Hero(Ref)
            HP = CType(RefInfo, HeroInfo).HP
            MP = CType(RefInfo, HeroInfo).MP
        End If

        Name = RefInfo.Name
        MHP = RefInfo.MHP
        MMP = RefInfo.MMP

        ' Only base stats are copied. A hero's equipment bonus is read live in GetEffectiveStatus
        ' instead.
        Str = RefInfo.Str
        Def = RefInfo.Def
        Fast = RefInfo.Fast
        MStr = RefInfo.MStr
        MDef = RefInfo.MDef

        DFire = RefInfo.DFire
        DWater = RefInfo.DWater
        DThunder = RefInfo.DThunder
        DWind = RefInfo.DWind

    End Sub

    ''' <summary>
    ''' Cases compare by underlying value, so a FightInfo kind such as TSTR (2) passed here reaches
    ''' its branch. HP and MP are clamped by the base class, and for a hero the same raw value is
    ''' also sent to the hero, which clamps it against its own maxima.
    ''' </summary>
    Public Overrides Sub SetStatus(ByVal sk As StatusInfo.STATUSKIND, ByVal num As Integer)

        Select Case sk
            Case FightInfo.STATUSKIND.HP, FightInfo.STATUSKIND.MP
                MyBase.SetStatus(sk, num)
                If Not (IsEnemy) Then Heroes.Hero(Ref).SetStatus(sk, num)

            Case FightInfo.STATUSKIND.TSTR
                TStr = num
            Case FightInfo.STATUSKIND.TDEF
                TDef = num
            Case FightInfo.STATUSKIND.TFAST
                TFast = num
            Case FightInfo.STATUSKIND.TMSTR
                TMStr = num
            Case FightInfo.STATUSKIND.TMDEF
                TMDef = num
        End Select

    End Sub

    ''' <summary>
    ''' HP and MP have the values 0 and 1 in both enums, so the cast keeps their meaning before
    ''' dispatching to the overload.
    ''' </summary>
    Public Overrides Function GetStatus(ByVal sk As StatusInfo.STATUSKIND) As Integer

        Return GetStatus(CType(sk, FightInfo.STATUSKIND))

    End Function

    Public Overloads Function GetStatus(ByVal skf As FightInfo.STATUSKIND) As Integer

        Select Case skf
            Case FightInfo.STATUSKIND.HP, FightInfo.STATUSKIND.MP
                GetStatus = MyBase.GetStatus(skf)

            Case FightInfo.STATUSKIND.TSTR
                GetStatus = TStr
            Case FightInfo.STATUSKIND.TDEF
                GetStatus = TDef
            Case FightInfo.STATUSKIND.TFAST
                GetStatus = TFast
            Case FightInfo.STATUSKIND.TMSTR
                GetStatus = TMStr
            Case FightInfo.STATUSKIND.TMDEF
                GetStatus = TMDef

            Case Else
                GetStatus = GetEffectiveStatus(skf)
        End Select

    End Function

    ''' <summary>
    ''' Adds the base stat to its temporary modifier, plus the live equipment bonus for heroes. It
    ''' then floors the result at 0, and FAST at 1. For example, Fast 5 with TFast -8 gives -3,
    ''' which becomes 0 and then 1. Kinds other than the five stats leave ret at 0.
    ''' </summary>
    Private Function GetEffectiveStatus(ByVal skf As FightInfo.STATUSKIND) As Integer

        Dim ret As Integer

        If IsEnemy Then
            Select Case skf
                Case FightInfo.STATUSKIND.STR
                    ret = Str + TStr
                Case FightInfo.STATUSKIND.DEF
                    ret = Def + TDef
                Case FightInfo.STATUSKIND.FAST
                    ret = Fast + TFast
                Case FightInfo.STATUSKIND.MSTR
                    ret = MStr + TMStr
                Case FightInfo.STATUSKIND.MDEF
                    ret = MDef + TMDef
            End Select
        Else
            Select Case skf
                Case FightInfo.STATUSKIND.STR
                    ret = Str + TStr + Heroes.Hero(Ref).EStr
                Case FightInfo.STATUSKIND.DEF
                    ret = Def + TDef + Heroes.Hero(Ref).EDef
                Case FightInfo.STATUSKIND.FAST
                    ret = Fast + TFast + Heroes.Hero(Ref).EFast
                Case FightInfo.STATUSKIND.MSTR
                    ret = MStr + TMStr + Heroes.Hero(Ref).EMStr
                Case FightInfo.STATUSKIND.MDEF
                    ret = MDef + TMDef + Heroes.Hero(Ref).EMDef
            End Select
        End If

        If ret < 0 Then ret = 0
        If skf = FightInfo.STATUSKIND.FAST And ret < 1 Then ret = 1
        Return ret

    End Function

    ''' <summary>
    ''' Each product is rounded back to Integer. A modifier of 10 therefore decays to 8, 6, 5, 4, 3
    ''' and 2, then holds at 2 because 1.6 rounds back to 2.
    ''' </summary>
    Public Sub WeakenSubStatus()
        TStr *= SUBSTATUS_DEC_RATE
        TDef *= SUBSTATUS_DEC_RATE
        TFast *= SUBSTATUS_DEC_RATE
        TMStr *= SUBSTATUS_DEC_RATE
        TMDef *= SUBSTATUS_DEC_RATE
    End Sub

    Public Sub ResetSubStatus()
        TStr = 0
        TDef = 0
        TFast = 0
        TMStr = 0
        TMDef = 0
    End Sub

    Public Sub SetAbnormal(ByVal MKind As ABNORMALKIND)

        Select Case MKind
            Case FightInfo.ABNORMALKIND.ABN_POISON
                Poison = True
            Case FightInfo.ABNORMALKIND.ABN_PARALYSIS
                Paralysis = True
            Case FightInfo.ABNORMALKIND.ABN_CONFUSION
                Confusion = True
            Case FightInfo.ABNORMALKIND.ABN_STOP
                Sleep = True
            Case FightInfo.ABNORMALKIND.ABN_DEATH
                ' Death is expressed as HP 0. The Death flag itself changes only when CheckDeath
                ' runs.
                SetStatus(StatusInfo.STATUSKIND.HP, 0)
        End Select

    End Sub

    Public Sub SetDefAbnormal()
        RefInfo.SetDefAbnormal(Me)
    End Sub

    Public Sub CheckDeath()

        Death = (HP <= 0)

        If Death Then ResetSubStatus()

    End Sub

    Public Function IsMovable() As Boolean
        ' Paralysis and confusion do not stop a combatant here; only death or sleep does.
        Return Not (Death Or Sleep)
    End Function

    Public Sub ResetAction()
        Action.Reset()
    End Sub

    Public Sub ResetDamage()
        ' Damage is a structure, so this copies it before the reset. Swapping the two lines would
        ' leave Damage_Prev empty.
        Damage_Prev = Damage
        Damage.Reset()
    End Sub

    Public Overrides Function GetAfterDamageHP() As Integer
        Dim ret As Integer = 0

        ret = RefInfo.GetAfterDamageHP
        ' A living poisoned combatant gets a tenth of max HP added to the referenced value: MHP
        ' 120 adds 12. Halves round to even, so MHP 95 adds 10.
        If (Not (Death) And Poison) Then ret += CInt(RefInfo.MHP / 10)

        Return ret
    End Function

    Public Overrides Function GetAfterDamageMP() As Integer
        Return RefInfo.GetAfterDamageMP
    End Function

    Public Overrides Function GetAttackStyle() As Integer
        Return RefInfo.GetAttackStyle()
    End Function

    Public Overrides Function GetSize() As Integer
        Return RefInfo.GetSize()
    End Function

    Public Overrides Function IsBoss() As Boolean
        Return RefInfo.IsBoss
    End Function

End Class
End Namespace
