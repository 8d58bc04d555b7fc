' Supplies per-hero rules for four heroes keyed by a ref from 0 to 3: magic learned at each level
' or granted by a switch, equipment bonuses added to a HeroInfo's E-prefixed stats, stats computed
' from level, and the experience curve. SetHeroStatusByLevel ties these together: it names the
' hero and fills its stats from growth formulas. For a new hero it also takes Exp from LVExp and
' refills HP and MP. ExpLV estimates a level from Exp and corrects the estimate with LVExp, so
' both rest on one curve.
Namespace Rpg
Public Class HeroData

    ''' <summary>
    ''' レベルアップで新たに取得する魔法を戻します
    ''' </summary>
    Public Function GetLearnedMagic(ByVal ref As Integer, ByVal level As Integer) As Integer
        ' -1 means no new magic at this level. Each hero learns at most one magic per level, and a
        ' ref outside 0 to 3 always gets -1.
        Dim magic As Integer = -1

        Select Case ref
            Case 0
                Select Case level
                    Case 2
                        magic = 0
                    Case 4
                        magic = 1
                    Case 7
                        magic = 4
                    Case 9
                        magic = 5
                    Case 10
                        magic = 2
                    Case 12
                        magic = 8
                    Case 14
                        magic = 3
                    Case 15
                        magic = 10
                    Case 16
                        magic = 19
                    Case 17
                        magic = 22
                    Case 18
                        magic = 11
                    Case 19
                        magic = 23
                    Case 21
                        magic = 20
                    Case 22
                        magic = 37
                    Case 23
                        magic = 13
                    Case 25
                        magic = 38
                End Select
            Case 1
                Select Case level
                    Case 4
                        magic = 8
                    Case 6
                        magic = 5
                    Case 8
                        magic = 16
                    Case 10
                        magic = 6
                    Case 12
                        magic = 14
                    Case 14
                        magic = 7
                    Case 15
                        magic = 15
                    Case 17
                        magic = 31
                    Case 18
                        magic = 17
                    Case 19
                        magic = 29
                    Case 20
                        magic = 35
                    Case 21
                        magic = 9
                    Case 22
                        magic = 30
                    Case 23
                        magic = 32
                    Case 25
                        magic = 34
                End Select
            Case 2
                Select Case level
                    Case 1
                        magic = 0
                    Case 3
                        magic = 1
                    Case 4
                        magic = 4
                    Case 6
                        magic = 5
                    Case 7
                        magic = 2
                    Case 9
                        magic = 3
                    Case 10
                        magic = 16
                    Case 11
                        magic = 10
                    Case 12
                        magic = 22
                    Case 13
                        magic = 19
                    Case 14
                        magic = 14
                    Case 15
                        magic = 23
                    Case 16
                        magic = 11
                    Case 17
                        magic = 20
                    Case 19
                        magic = 12
                    Case 21
                        magic = 21
                    Case 22
                        magic = 13
                    Case 23
                        magic = 33
                    Case 25
                        magic = 36
                End Select
            Case 3
                Select Case level
                    Case 2
                        magic = 0
                    Case 4
                        magic = 5
                    Case 5
                        magic = 1
                    Case 6
                        magic = 4
                    Case 7
                        magic = 8
                    Case 8
                        magic = 6
                    Case 9
                        magic = 2
                    Case 11
                        magic = 3
                    Case 13
                        magic = 7
                    Case 15
                        magic = 24
                    Case 16
                        magic = 11
                    Case 17
                        magic = 9
                    Case 18
                        magic = 20
                    Case 19
                        magic = 25
                    Case 20
                        magic = 22
                    Case 21
                        magic = 27
                    Case 22
                        magic = 26
                    Case 24
                        magic = 28
                End Select
        End Select

        Return magic
    End Function
    Public Function GetLearnedMagicBySwitch(ByVal ref As Integer) As Integer()
        ' Starts as an empty array, so a hero with no switch-granted magic gets zero elements, not
        ' Nothing; only ref 2 with SwitchB(40) set receives magic 18.
        Dim magic As Integer() = New Integer() {}
        Select Case ref
            Case 0

            Case 1

            Case 2
                If SwitchB(40) Then magic = New Integer() {18}

            Case 3

        End Select

        Return magic
    End Function
    Public Sub AddHeroStatusByArm(ByVal hero As HeroInfo, ByVal armRef As Integer)
        Select Case armRef
            Case 62 'ジャスティスデバイス
                ' Adds the hero's full base Str to EStr, so a hero with Str 40 gains 40 more.
                hero.EStr += hero.Str
        End Select
    End Sub


    Public Sub AddHeroStatusByProtector(ByVal hero As HeroInfo, ByVal prtRef As Integer)
        Select Case prtRef
            Case 61 'ウルフスレイヤー
                ' Def * 2 / 3 uses floating division, and CInt rounds halves to even. Def 10 gives
                ' 6.67, so EDef gains 7; MDef 20 gives 2.5, so EMDef gains 2.
                hero.EDef += CInt(hero.Def * 2 / 3)
                hero.EMDef += CInt(hero.MDef / 8)
        End Select
    End Sub


    Public Sub AddHeroStatusByOrnament(ByVal hero As HeroInfo, ByVal ornRef As Integer)
        ' The bonus size comes from the ornament item's Num, so ornaments sharing a Case body
        ' differ only in that value.
        Dim effect As Integer = Item(ornRef).Num
        Select Case ornRef
            Case 6 '素早さのオーブ
                hero.EFast += effect
            Case 7	'三つ目玉のオーブ
                hero.EMStr += effect
                hero.EMDef += effect
            Case 23 ' ミスリルの腕章
                hero.EFast += effect
            Case 30 ' 三つ目玉の腕章
                hero.EMStr += effect
                hero.EMDef += effect
            Case 42 ' 女神の腕章
                hero.EFast += effect
            Case 53 ' 神秘の腕章
                hero.EMStr += effect
                hero.EMDef += effect
                ' / is floating division in VB, not integer division, so effect 30 gives 5 here.
                ' Ref 67 below splits the same effect into 30, 15, 7.5, 7.5 and 5 across Str, Def,
                ' MStr, MDef and Fast.
                hero.EFast += effect / 6
            Case 67	' 闘王の腕章
                hero.EStr += effect
                hero.EDef += effect / 2
                hero.EMStr += effect / 4
                hero.EMDef += effect / 4
                hero.EFast += effect / 6
        End Select
    End Sub


    Public Sub SetHeroStatusByLevel(ByVal hero As HeroInfo, ByVal newBool As Boolean)
        Dim ref As Object, lv As Integer
        ' lv counts the levels gained above 1, so level 1 yields each hero's base values. Each
        ' further level multiplies HP and MP by 1.1, Str and Def by 1.12, and the rest by 1.11.
        ref = hero.Ref : lv = hero.Level - 1
        hero.Name = GetHeroName(ref)
        Select Case ref
            Case 0 'セウディ
                ' Int truncates: at level 2, hero 0 gets MHP Int(30.1 * 1.1) = Int(33.11) = 33 and
                ' Str Int(14.1 * 1.12) = Int(15.792) = 15.
                hero.MHP = Int(30.1 * (1.1 ^ lv))
                hero.MMP = Int(15.3 * (1.1 ^ lv))
                hero.Str = Int(14.1 * (1.12 ^ lv))
                hero.Def = Int(7.4 * (1.12 ^ lv))
                hero.Fast = Int(2 * (1.11 ^ lv))
                hero.MStr = Int(8 * (1.11 ^ lv))
                hero.MDef = Int(4.2 * (1.11 ^ lv))
            Case 1 'カマラ
                hero.MHP = Int(35.1 * (1.1 ^ lv))
                hero.MMP = Int(10.2 * (1.1 ^ lv))
                hero.Str = Int(16.2 * (1.12 ^ lv))
                hero.Def = Int(9.1 * (1.12 ^ lv))
                hero.Fast = Int(2.1 * (1.11 ^ lv))
                hero.MStr = Int(6.3 * (1.11 ^ lv))
                hero.MDef = Int(3.5 * (1.11 ^ lv))
            Case 2 'タニーナ
                hero.MHP = Int(25.1 * (1.1 ^ lv))
                hero.MMP = Int(18.3 * (1.1 ^ lv))
                hero.Str = Int(11.3 * (1.12 ^ lv))
                hero.Def = Int(6.5 * (1.12 ^ lv))
                hero.Fast = Int(2.3 * (1.11 ^ lv))
                hero.MStr = Int(10.9 * (1.11 ^ lv))
                hero.MDef = Int(6.5 * (1.11 ^ lv))
            Case 3 'カリオ
                hero.MHP = Int(32.2 * (1.1 ^ lv))
                hero.MMP = Int(14.4 * (1.1 ^ lv))
                hero.Str = Int(15.1 * (1.12 ^ lv))
                hero.Def = Int(6.2 * (1.12 ^ lv))
                hero.Fast = Int(3.2 * (1.11 ^ lv))
                hero.MStr = Int(7.5 * (1.11 ^ lv))
                hero.MDef = Int(4 * (1.11 ^ lv))
        End Select


        ' Only for a new hero: Exp is set to the exact threshold of its current level (0 at level
        ' 1), and HP and MP start full. Otherwise Exp, HP and MP keep their current values.
        If newBool Then
            hero.Exp = LVExp(ref, hero.Level)
            If hero.Level = 1 Then hero.Exp = 0
            hero.HP = hero.MHP : hero.MP = hero.MMP
        End If
        hero.Level = hero.Level
    End Sub
    ''' <summary>
    ''' Maps refs 0 to 3 to Chara1 through Chara4; any other ref leaves name unassigned, so Nothing
    ''' is returned.
    ''' </summary>
    Private Function GetHeroName(ByVal ref As Integer) As String
        Dim name As String

        Select Case ref
            Case 0
                name = Chara1
            Case 1
                name = Chara2
            Case 2
                name = Chara3
            Case 3
                name = Chara4
            Case Else

        End Select

        Return name

    End Function
    ''' <summary>
    ''' -1 is the no-arm value and gives PUNCH; every other arm ref gives SWORD.
    ''' </summary>
    Public Function GetAttackStyleByArm(ByVal ref As Integer) As Integer
        Select Case ref
            Case -1
                Return ATTACK_STYLE.PUNCH
            Case Else
                Return ATTACK_STYLE.SWORD
        End Select

    End Function
    ''' <summary>
    ''' Heroes share fixed answers here and below: size 48, never a boss, and 0 from both
    ''' after-damage hooks.
    ''' </summary>
    Public Function GetSize() As Integer
        Return 48
    End Function


    Public Function IsBoss() As Boolean
        Return False
    End Function


    Public Function GetAfterDamageHP(ByVal ch As HeroInfo) As Integer
        Return 0
    End Function


    Public Function GetAfterDamageMP(ByVal ch As HeroInfo) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Takes the floor of the fourth root of exp as the level, then steps down once if exp is below
    ''' LVExp for that level. Ref 1 with exp 20: the root 2.11 gives 2, and LVExp(1, 2) = 24 exceeds
    ''' 20, so the result is level 1. Exp 0 yields level 0 and is forced to 1.
    ''' </summary>
    Public Function ExpLV(ByVal ref As Integer, ByVal exp As Long) As Integer
        Dim level As Integer = Int(Math.Sqrt(Math.Sqrt(exp)))
        If exp < LVExp(ref, level) Then level -= 1
        If exp = 0 Then level = 1
        Return level
    End Function

    ''' <summary>
    ''' The threshold is level^4 + ref * level^3, so heroes with a higher ref need more Exp: ref 2
    ''' at level 3 needs 81 + 54 = 135. Level 1 is pinned to 0, so every hero starts there with no
    ''' Exp.
    ''' </summary>
    Public Function LVExp(ByVal ref As Integer, ByVal level As Integer) As Long
        Dim exp As Long = level ^ 4 + ref * (level ^ 3)
        If level = 1 Then exp = 0
        Return exp
    End Function

End Class
End Namespace
