' Models one enemy as a CharaInfo, with attack style, size, boss flag, default abnormal setup and
' after-damage HP and MP all answered by the EnemyData it is built with, keyed by Ref.
' ApplyHeroStatus can instead fill its stats from a hero.
Namespace Rpg
Public Class EnemyInfo
    Inherits CharaInfo

    Private Const APPLY_HPMP_RATE As Double = 8

    Private enemydat As EnemyData

    Public Ref As Integer
    Public GetExp As Integer
    Public GetMoney As Integer

    Public AppliedHero As HeroInfo

    Public Sub New(ByVal aEnemyDat As EnemyData)
        enemydat = aEnemyDat
    End Sub

    Public Sub ApplyHeroStatus(ByVal ch As HeroInfo)

        AppliedHero = ch

        ' Max HP and MP are eight times the hero's, so a hero with MHP 40 gives 320. The combat
        ' stats take base plus equipment bonus, so the enemy's Str already includes the hero's
        ' EStr.
        MHP = ch.MHP * APPLY_HPMP_RATE
        MMP = ch.MMP * APPLY_HPMP_RATE
        Str = ch.Str + ch.EStr
        Def = ch.Def + ch.EDef
        Fast = ch.Fast + ch.EFast
        MStr = ch.MStr + ch.EMStr
        MDef = ch.MDef + ch.EMDef

        DFire = ch.DFire
        DWater = ch.DWater
        DThunder = ch.DThunder
        DWind = ch.DWind

    End Sub

    Public Overrides Function GetAttackStyle() As Integer
        Return enemydat.GetAttackStyleByEnemy(Ref)
    End Function

    Public Overrides Function GetSize() As Integer
        Return enemydat.GetSize(Ref)
    End Function

    Public Overrides Function IsBoss() As Boolean
        Return enemydat.IsBoss(Ref)
    End Function

    Public Overrides Sub SetDefAbnormal(ByVal refFight As FightInfo)
        enemydat.SetDefAbnormal(refFight)
    End Sub

    Public Overrides Function GetAfterDamageHP() As Integer
        Return enemydat.GetAfterDamageHP(Me)
    End Function

    Public Overrides Function GetAfterDamageMP() As Integer
        Return enemydat.GetAfterDamageMP(Me)
    End Function

End Class
End Namespace
