' Answers per-enemy questions by switching on an integer enemy ref: attack style, a size of 48 or
' 96, boss status, a status set on a FightInfo, after-damage HP and MP, and a randomly chosen
' fight magic. Each method is an independent lookup and the class keeps no state of its own, so
' callers may use them in any order. Most magic picks draw from VB's Rnd, so results follow the
' shared random sequence, and refs 49 to 52 hand the pick to the hero attached to Enemy(ref). A
' ref that no Case names gets punch style, size 48, no boss flag and no magic.
Namespace Rpg
Public Class EnemyData

    '用のデータ
    Public Function GetAttackStyleByEnemy(ByVal ref As Integer) As Integer
        ' The ten listed refs fight with SWORD; every other ref falls to PUNCH, including refs
        ' outside the known range.
        Select Case ref
            Case 16, 19, 26, 31, 35, 37, 49, 50, 51, 52 '彡サマ、亡霊、マミー、竜の騎士、竜牙兵、ミノタウロス、マクラの想い出
                Return ATTACK_STYLE.SWORD
            Case Else
                Return ATTACK_STYLE.PUNCH
        End Select

    End Function

    Public Function GetSize(ByVal ref As Integer) As Integer
        ' 48 is the result for every ref not named below; refs 7, 31 and 38 double it to 96.
        Dim length As Integer = 48
        Select Case ref
            Case 7, 31 'ヤマタ、ウルガモン
                length = 96
            Case 38 'ケルベロス　　2004/07/05
                length = 96
        End Select
        Return length
    End Function


    Public Function IsBoss(ByVal ref As Integer) As Boolean
        ' Starts False so that any ref without a Case counts as an ordinary enemy; 13 refs are
        ' marked as bosses below.
        Dim boss As Boolean = False
        Select Case ref
            Case 7 'クシナダ
                boss = True
            Case 16 'サマエル
                boss = True
            Case 23 '鬼
                boss = True
            Case 31 'カース戦士→ウルガモン
                boss = True
            Case 38 'ケルベロス
                boss = True
                '2004/07/05
            Case 39 ''エレカー
                boss = True
            Case 46 'ネクロズー
                boss = True
            Case 47 'ニセ剣士
                boss = True
            Case 49 'ヴァシリアス
                boss = True
            Case 50 '思い出
                boss = True
            Case 51 '闘う理由
                boss = True
            Case 52 '仲間である理由
                boss = True
            Case 59 '魔王
                boss = True
            Case Else
        End Select
        Return boss
    End Function

    ''' <summary>
    ''' Only ref 28 gets a status here: its FightInfo is flagged as confused, and every other ref is
    ''' left untouched. The return value is always 0 and carries no result.
    ''' </summary>
    Public Function SetDefAbnormal(ByVal ene As FightInfo) As Integer
        Select Case ene.Ref
            Case 28 'クロスボーン
                ene.Confusion = True
        End Select
        Return 0
    End Function


    ''' <summary>
    ''' Always returns 0 whatever enemy is passed; GetAfterDamageMP below does the same for MP.
    ''' </summary>
    Public Function GetAfterDamageHP(ByVal ene As EnemyInfo) As Integer
        Return 0
    End Function


    Public Function GetAfterDamageMP(ByVal ene As EnemyInfo) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns the magic number an enemy casts this turn, or -1 for no magic. Each Case draws
    ''' Int(Rnd() * n), a whole number from 0 to n - 1 with equal chance, and maps some of those
    ''' values to magic numbers while the rest leave -1. The size of n and how many values are
    ''' mapped set the odds, and refs with no Case never cast.
    ''' </summary>
    Public Function GetRandomFightMagic(ByVal ref As Integer) As Integer

        Dim magic As Integer = -1 '魔法なし

        Select Case ref
            Case 4 'マルゴス
                ' One chance in 16 of magic 0; ref 5 below uses the same odds for magic 1.
                If Int(Rnd() * 16) = 0 Then magic = 0
            Case 5 'ゴルドー
                If Int(Rnd() * 16) = 0 Then magic = 1
            Case 6, 7 'マンドレイク,キラーフラワー
                ' Int floors the Single from Rnd, so num is exactly 0 to 5 and the equality tests
                ' hold. Magics 0 and 1 each get 1 chance in 6, leaving 4 in 6 with no magic.
                Dim num As Single = Int(Rnd() * 6)
                If num = 0 Then
                    magic = 0
                ElseIf num = 1 Then
                    magic = 1
                End If
            Case 10 'アンデッド
                Dim num As Single = Int(Rnd() * 16)
                If num = 0 Then
                    magic = 0
                ElseIf num = 1 Then
                    magic = 1
                End If
            Case 12 'トロール
                If Int(Rnd() * 8) = 0 Then magic = 8
            Case 14 'ラミア
                If Int(Rnd() * 8) = 0 Then magic = 5

            Case 16 'サマエル
                ' Twelve outcomes: magics 0 and 1 take two values each (1 in 6), magics 5 and 8
                ' take one each (1 in 12), and values 6 to 11 give no magic, so half of all calls
                ' return -1.
                Dim num As Single = Int(Rnd() * 12)
                If num = 0 OrElse num = 1 Then
                    magic = 0
                ElseIf num = 2 OrElse num = 3 Then
                    magic = 1
                ElseIf num = 4 Then
                    magic = 5
                ElseIf num = 5 Then
                    magic = 8
                End If
            Case 17 'クランプス
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then
                    magic = 4
                ElseIf num = 1 Then
                    magic = 8
                End If
            Case 18 'ディアボロス
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then
                    magic = 0
                ElseIf num = 1 Then
                    magic = 5
                End If
            Case 20 'サキュバス
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then magic = 7
            Case 21 'ゴースト
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then magic = 2
            Case 22 'ガルーダ
                Dim num As Single = Int(Rnd() * 16)
                If num = 0 Then
                    magic = 0
                ElseIf num = 1 Then
                    magic = 1
                ElseIf num = 2 OrElse num = 3 Then
                    magic = 6
                End If
            Case 23 '鬼
                ' Values 0 to 6 map straight to magics 0 to 6, each at 1 in 10; values 7 to 9 give
                ' no magic, so this boss casts 7 turns in 10.
                Dim num As Single = Int(Rnd() * 10)
                If num = 0 Then
                    magic = 0
                ElseIf num = 1 Then
                    magic = 1
                ElseIf num = 2 Then
                    magic = 2
                ElseIf num = 3 Then
                    magic = 3
                ElseIf num = 4 Then
                    magic = 4
                ElseIf num = 5 Then
                    magic = 5
                ElseIf num = 6 Then
                    magic = 6
                End If
            Case 24 '饕餮
                Dim num As Single = Int(Rnd() * 6)
                If num = 0 Then
                    magic = 2
                ElseIf num = 1 Then
                    magic = 4
                End If
            Case 25 'アールマティ
                Dim num As Single = Int(Rnd() * 4)
                If num = 0 Then
                    magic = 3
                End If

            Case 26 'マミー
                Dim num As Single = Int(Rnd() * 12)
                If num = 0 Then
                    magic = 0
                ElseIf num = 1 Then
                    magic = 1
                ElseIf num = 2 Then
                    magic = 2
                ElseIf num = 3 Then
                    magic = 6
                End If
            Case 28 'クロスボーン
                ' No draw here: ref 28 casts magic 7 on every call, and ref 44 below does the
                ' same.
                magic = 7
            Case 29 'ストーン
                Dim num As Single = Int(Rnd() * 16)
                If num = 0 Then
                    magic = 5
                ElseIf num = 1 Then
                    magic = 6
                ElseIf num = 2 Then
                    magic = 7
                ElseIf num = 3 Then
                    magic = 8
                End If
            Case 30 'スケルトン呪
                Dim num As Single = Int(Rnd() * 4)
                If num = 0 Then
                    magic = 10
                End If
            Case 31 'カース戦士→ウルガモン
                ' Thirty outcomes, of which 0 to 10 cast: magics 2, 3 and 10 take two values each
                ' and magics 4 to 8 one each. The chance to cast is therefore 11 in 30, and 19
                ' turns in 30 return -1.
                Dim num As Single = Int(Rnd() * 30)
                If num = 0 OrElse num = 1 Then
                    magic = 2
                ElseIf num = 2 OrElse num = 3 Then
                    magic = 3
                ElseIf num = 4 Then
                    magic = 4
                ElseIf num = 5 Then
                    magic = 5
                ElseIf num = 6 Then
                    magic = 6
                ElseIf num = 7 Then
                    magic = 7
                ElseIf num = 8 Then
                    magic = 8
                ElseIf num = 9 OrElse num = 10 Then
                    magic = 10
                End If


            Case 33 'マッドヘッド
                Dim num As Single = Int(Rnd() * 5)
                If num = 0 Then
                    magic = 2
                ElseIf num = 1 Then
                    magic = 3
                ElseIf num = 2 Then
                    magic = 10
                End If
            Case 34 'ギーメル
                Dim num As Single = Int(Rnd() * 2)
                If num = 0 Then
                    magic = 19
                End If
            Case 35 'ドレイク
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then
                    magic = 2
                ElseIf num = 1 Then
                    magic = 3
                ElseIf num = 2 Then
                    magic = 7
                ElseIf num = 3 Then
                    magic = 10
                ElseIf num = 4 Then
                    magic = 22
                End If
            Case 36 '骨竜
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then
                    magic = 2
                ElseIf num = 1 Then
                    magic = 5
                ElseIf num = 2 Then
                    magic = 6
                ElseIf num = 3 Then
                    magic = 7
                ElseIf num = 4 Then
                    magic = 8
                ElseIf num = 5 Then
                    magic = 22
                End If
            Case 37 'ミノタウロス
                Dim num As Single = Int(Rnd() * 4)
                If num = 0 Then
                    magic = 9
                ElseIf num = 1 Then
                    magic = 10
                End If
            Case 38 'ケルベロス
                ' Values 0 to 6 all cast and only 7 gives -1, so this enemy casts 7 turns in 8,
                ' with magic 19 twice as likely as each other choice.
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then
                    magic = 3
                ElseIf num = 1 Then
                    magic = 9
                ElseIf num = 2 Then
                    magic = 10
                ElseIf num = 3 Then
                    magic = 17
                ElseIf num = 4 OrElse num = 5 Then
                    magic = 19
                ElseIf num = 6 Then
                    magic = 22
                End If
            Case 39 'エレカー
                Dim num As Single = Int(Rnd() * 3)
                If num = 0 Then
                    magic = 13
                ElseIf num = 1 Then
                    magic = 21
                End If
            Case 40 'アシッドスライム
                Dim num As Single = Int(Rnd() * 4)
                If num = 0 Then
                    magic = 8
                End If
            Case 41 'スモールシャーク
                Dim num As Single = Int(Rnd() * 3)
                If num = 0 Then
                    magic = 11
                ElseIf num = 1 Then
                    magic = 3
                End If
            Case 42 'レッドマン
                Dim num As Single = Int(Rnd() * 8)
                ' Seven of the eight values cast: magics 20 and 11 take two each, and magics 23,
                ' 17 and 6 one each; only 7 gives -1.
                If num = 0 OrElse num = 1 Then
                    magic = 20
                ElseIf num = 2 OrElse num = 3 Then
                    magic = 11
                ElseIf num = 4 Then
                    magic = 23
                ElseIf num = 5 Then
                    magic = 17
                ElseIf num = 6 Then
                    magic = 6
                End If
            Case 44 'インゲ
                magic = 7
            Case 45 'リリムの使い魔
                If Int(Rnd() * 2) = 0 Then magic = 20
            Case 46 'ネクロズー
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then
                    magic = 23
                ElseIf num = 1 Then
                    magic = 31
                ElseIf num = 2 Then
                    magic = 33
                ElseIf num = 3 Then
                    magic = 37
                ElseIf num = 4 OrElse num = 5 Then
                    magic = 13
                ElseIf num = 6 Then
                    magic = 20
                End If
            Case 47 'ニセ剣士
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then
                    magic = 8
                ElseIf num = 1 Then
                    magic = 9
                ElseIf num = 2 OrElse num = 3 Then
                    magic = 21
                ElseIf num = 4 Then
                    magic = 32
                ElseIf num = 5 Then
                    magic = 36
                End If
            Case 48 'レジストロール
                Dim num As Single = Int(Rnd() * 5)
                ' Every value from 0 to 4 has a Case, so ref 48 always casts, picking one of
                ' magics 24 to 28 at 1 chance in 5.
                Select Case num
                    Case 0
                        magic = 24
                    Case 1
                        magic = 25
                    Case 2
                        magic = 26
                    Case 3
                        magic = 27
                    Case 4
                        magic = 28
                End Select
            Case 49 'ヴァシリアス
                ' For refs 49 to 52 a first draw decides whether to cast, and the pick itself is
                ' whatever the hero attached to Enemy(ref) returns from its own
                ' GetRandomFightMagic. For this ref the first draw passes half the time.
                If Int(Rnd() * 2) = 0 Then magic = Enemy(ref).AppliedHero.GetRandomFightMagic()
            Case 50 '思い出
                If Int(Rnd() * 5) = 0 Then magic = Enemy(ref).AppliedHero.GetRandomFightMagic()
            Case 51 '闘う理由
                ' Int(Rnd() * 4) < 3 passes for 0, 1 or 2, so this ref hands off to the attached
                ' hero's pick 3 turns in 4.
                If Int(Rnd() * 4) < 3 Then magic = Enemy(ref).AppliedHero.GetRandomFightMagic()
            Case 52 '仲間である理由
                If Int(Rnd() * 2) = 0 Then magic = Enemy(ref).AppliedHero.GetRandomFightMagic()

            Case 53 '対人アルテマスター
                Dim num As Single = Int(Rnd() * 8)
                If num = 0 Then
                    magic = 12
                ElseIf num = 1 Then
                    magic = 22
                ElseIf num = 2 Then
                    magic = 14
                ElseIf num = 3 Then
                    magic = 25
                End If
            Case 55 'ファスト→スピード
                Dim num As Single = Int(Rnd() * 3)
                If num = 0 Then
                    magic = 20
                ElseIf num = 1 Then
                    magic = 24
                End If
            Case 56 '杖男
                Dim num As Single = Int(Rnd() * 3)
                If num = 0 Then
                    magic = 29
                End If
            Case 57 'アルティマヴァルキリア
                Dim num As Single = Int(Rnd() * 24)
                ' 24 outcomes: magics 13 and 23 take six values each (1 in 4), magic 9 takes four
                ' (1 in 6) and magic 26 one (1 in 24). Values 17 to 23 leave -1, 7 turns in 24.
                Select Case num
                    Case 0, 1, 2, 3, 4, 5
                        magic = 13
                    Case 6, 7, 8, 9, 10, 11
                        magic = 23
                    Case 12, 13, 14, 15
                        magic = 9
                    Case 16
                        magic = 26
                End Select
            Case 58 'グレートヴァルキリア
                Dim num As Single = Int(Rnd() * 12)
                ' Magics 21 and 13 take two values of 12 each and magic 23 takes one, so 5 turns
                ' in 12 cast.
                If num = 0 OrElse num = 1 Then
                    magic = 21
                ElseIf num = 2 OrElse num = 3 Then
                    magic = 13
                ElseIf num = 4 Then
                    magic = 23
                End If
            Case 59 '魔王
                ' 96 outcomes. Values 0 to 13 pick among magics 29 to 38, with 33 to 36 given two
                ' values each. Ranges 32 to 47, 48 to 63 and 64 to 79 give magics 13, 21 and 22 at
                ' 1 in 6 each. Values 14 to 31 and 80 to 95 leave -1, so 34 turns in 96 return no
                ' magic.
                Dim num As Single = Int(Rnd() * 96)
                If num = 0 Then
                    magic = 29
                ElseIf num = 1 Then
                    magic = 30
                ElseIf num = 2 Then
                    magic = 31
                ElseIf num = 3 Then
                    magic = 32
                ElseIf num = 4 OrElse num = 5 Then
                    magic = 33
                ElseIf num = 6 OrElse num = 7 Then
                    magic = 34
                ElseIf num = 8 OrElse num = 9 Then
                    magic = 35
                ElseIf num = 10 OrElse num = 11 Then
                    magic = 36
                ElseIf num = 12 Then
                    magic = 37
                ElseIf num = 13 Then
                    magic = 38
                ElseIf num >= 32 AndAlso num <= 47 Then
                    magic = 13
                ElseIf num >= 48 AndAlso num <= 63 Then
                    magic = 21
                ElseIf num >= 64 AndAlso num <= 79 Then
                    magic = 22
                End If

        End Select
        Return magic
    End Function

End Class
End Namespace
