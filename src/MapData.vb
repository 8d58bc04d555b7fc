' Maps the player's position to numbered areas, picks an encounter party for an area, and patches
' the loaded map to match story progress. GetMapArea reads mdlMain.PPlace and returns an area
' number from 1 to 23, or 0 when nothing matches, and GetPartyByMapArea handles the same 1 to 23
' range. RewriteMapInfoBySwitch reads counters in mdlMain.Switch and flags in mdlMain.SwitchB,
' then edits chips and people on mdlMain.Map through MapInfo's methods. The Byte constants are
' chip image values written to MapChipInfo.Ref, and the last three functions turn a number into a
' flag or a music name.
Namespace Rpg
Public Class MapData
    '[MapData] マップの書かれ方で選択されている領域を取得してみる

    Private Function InArea(ByVal sx As Integer, ByVal sy As Integer, _
        ByVal ex As Integer, ByVal ey As Integer) As Boolean

        '現在の座標を取得
        Dim x As Integer = mdlMain.PPlace.X
        ' Tests the position in the shared mdlMain.PPlace, not a parameter, against a rectangle
        ' given by its top-left (sx, sy) and bottom-right (ex, ey) corners.
        Dim y As Integer = mdlMain.PPlace.Y

        ' All four bounds are inclusive, so InArea(81, 42, 81, 44) is true only for x = 81 with y
        ' from 42 to 44.
        Return x >= sx And x <= ex And y >= sy And y <= ey
    End Function

    '当たっている領域を取得
    Public Function GetMapArea() As Integer

        ' The outer case is the map number PPlace.M. A map with no Case, or a position matching no
        ' rectangle, never assigns the return value, so the function returns 0.
        Select Case mdlMain.PPlace.M
            Case 1
                ' Map 1 is split into rectangles tested in order without ElseIf, so where two
                ' overlap the later test wins: (115, 36) lies in both the area-9 rectangle
                ' (105..116, 35..47) and the area-15 rectangle (115..169, 1..37), and returns 15.
                If InArea(0, 6, 22, 30) Then
                    GetMapArea = 1
                End If
                If InArea(26, 14, 64, 54) Then
                    GetMapArea = 4
                End If
                If InArea(59, 55, 65, 59) Then
                    GetMapArea = 4
                End If
                If InArea(65, 26, 80, 46) Then
                    GetMapArea = 4
                End If
                If InArea(74, 47, 80, 48) Then
                    GetMapArea = 4
                End If
                If InArea(81, 36, 84, 41) Then
                    GetMapArea = 4
                End If
                If InArea(81, 42, 81, 44) Then
                    GetMapArea = 4
                End If
                If InArea(43, 55, 57, 73) Then
                    GetMapArea = 6
                End If
                If InArea(58, 60, 71, 75) Then
                    GetMapArea = 6
                End If
                If InArea(68, 47, 73, 59) Then
                    GetMapArea = 6
                End If
                If InArea(74, 50, 80, 56) Then
                    GetMapArea = 6
                End If
                If InArea(81, 46, 81, 55) Then
                    GetMapArea = 6
                End If
                If InArea(82, 43, 91, 55) Then
                    GetMapArea = 6
                End If
                If InArea(85, 40, 89, 42) Then
                    GetMapArea = 6
                End If
                ' This small block sits just above the 85..89, 40..42 rectangle, so (85, 38) gives
                ' 7 while (85, 40) gives 6.
                If InArea(85, 38, 86, 39) Then
                    GetMapArea = 7
                End If
                If InArea(95, 43, 104, 47) Then
                    GetMapArea = 9
                End If
                If InArea(95, 48, 134, 94) Then
                    GetMapArea = 9
                End If
                If InArea(122, 95, 127, 97) Then
                    GetMapArea = 9
                End If
                If InArea(128, 95, 135, 98) Then
                    GetMapArea = 9
                End If
                If InArea(125, 99, 196, 184) Then
                    GetMapArea = 11
                End If
                If InArea(105, 35, 116, 47) Then
                    GetMapArea = 9
                End If
                If InArea(115, 1, 169, 37) Then
                    GetMapArea = 15
                End If
                If InArea(147, 38, 148, 39) Then
                    GetMapArea = 16
                End If
                If InArea(171, 13, 175, 15) Then
                    GetMapArea = 17
                End If
                If InArea(188, 185, 195, 195) Then
                    GetMapArea = 18
                End If
            Case 4
                GetMapArea = 2
            Case 6, 7, 8
                GetMapArea = 3
            Case 11, 12
                GetMapArea = 5
            Case 15, 16, 17, 18
                GetMapArea = 8
            Case 24
                ' Only the top-left 40 by 30 block of map 24 is area 10; any other square there
                ' returns 0, while maps 25 and 26 are area 10 everywhere.
                If InArea(0, 0, 39, 29) Then
                    GetMapArea = 10
                End If
            Case 25, 26
                GetMapArea = 10
            Case 34, 35, 36, 37, 38, 39
                GetMapArea = 12
            Case 40
                GetMapArea = 13
            Case 44
                GetMapArea = 14
            Case 53, 54, 55, 56, 57
                GetMapArea = 19
            Case 58
                ' Map 58 splits into four rectangles that do not overlap: x 22..34 with y 6..18
                ' gives 20, x 11..35 with y 19..38 gives 21, and both x 1..10 with y 19..38 and x
                ' 1..21 with y 1..18 give 22. Squares outside them, such as x 0, give 0.
                If InArea(22, 6, 34, 18) Then
                    GetMapArea = 20
                End If
                If InArea(11, 19, 35, 38) Then
                    GetMapArea = 21
                End If
                If InArea(1, 19, 10, 38) Then
                    GetMapArea = 22
                End If
                If InArea(1, 1, 21, 18) Then
                    GetMapArea = 22
                End If
            Case 61, 62, 63
                GetMapArea = 23
        End Select
    End Function

    ''' <summary>
    ''' Each area sets a lower bound t2 and an upper bound t1, and the result is drawn uniformly
    ''' from t2 to t1 inclusive. Every case shown sets both bounds equal, so the draw returns t2 and
    ''' the only randomness is the 1-in-20 override below.
    ''' </summary>
    Public Function GetPartyByMapArea(ByVal AreaNum As Integer) As Integer
        '当たっているマップに合わせたパーティの構成をランダムに決定します

        Dim t1 As Integer
        Dim t2 As Integer

        Select Case AreaNum
            Case 1
                t2 = 1
                t1 = 1
            Case 2
                t2 = 2
                t1 = 2
            Case 3
                t2 = 5
                t1 = 5
            Case 4
                t2 = 6
                t1 = 6
            Case 5
                t2 = 8
                t1 = 8
            Case 6
                t2 = 10
                t1 = 10
            Case 7
                t2 = 12
                t1 = 12
            Case 8
                t2 = 13
                t1 = 13
            Case 9
                t2 = 15
                t1 = 15
            Case 10
                t2 = 18
                t1 = 18
            Case 11
                t2 = 20
                t1 = 20
            Case 12
                t2 = 21
                t1 = 21
            Case 13
                t2 = 23
                t1 = 23
            Case 14
                t2 = 24
                t1 = 24
            Case 15
                t2 = 25
                t1 = 25
            Case 16
                t2 = 28
                t1 = 28
            Case 17
                t2 = 35
                t1 = 35
            Case 18
                t2 = 37
                t1 = 37
            Case 19
                t2 = 38
                t1 = 38
            Case 20
                t2 = 40
                t1 = 40
            Case 21
                t2 = 41
                t1 = 41
            Case 22
                t2 = 42
                t1 = 42
            Case 23
                t2 = 43
                t1 = 43
        End Select

        ' Rnd() is in [0, 1), so Int(Rnd() * n) runs from 0 to n - 1. For area 4, Int(Rnd() * 1) +
        ' 6 is always 6. An area outside 1..23, including 0, leaves both bounds at 0 and returns
        ' 0.
        GetPartyByMapArea = Int(Rnd() * (t1 - t2 + 1)) + t2

        'フィールド最初の場所じゃなければ
        '稀に"ギルド・クラン"が混ざる
        Select Case AreaNum
            ' Only areas 2, 9 and 15 can swap their usual party for 3, 16 or 26. A fresh Rnd() is
            ' drawn, and Int(Rnd() * 20) = 0 only when it is below 0.05, one roll in twenty.
            Case 2
                If Int(Rnd() * 20) = 0 Then
                    GetPartyByMapArea = 3
                End If
            Case 9
                If Int(Rnd() * 20) = 0 Then
                    GetPartyByMapArea = 16
                End If
            Case 15
                If Int(Rnd() * 20) = 0 Then
                    GetPartyByMapArea = 26
                End If
        End Select

    End Function

    ''' <summary>
    ''' Edits are written so repeating them changes nothing more: RemovePeople does nothing when
    ''' nobody stands on the square, AddPeople does nothing when someone already does, and SetPeople
    ''' skips empty squares. Calling this twice with the same switches leaves the map as after the
    ''' first call.
    ''' </summary>
    Public Sub RewriteMapInfoBySwitch(ByVal mnum As Byte)

        Select Case mnum
            Case 2
                If mdlMain.Switch(0) >= 17 Then
                    ' Ref and Through are separate fields of MapChipInfo, so each chip change sets
                    ' both; changing only Ref would leave passability as loaded.
                    mdlMain.Map.Chip(4, 18).Ref = MBuild
                    mdlMain.Map.Chip(4, 18).Through = True
                End If

                ' Below progress 3 the person at (24, 18) is added, and from 3 on removed, so the
                ' square follows the counter either way.
                If mdlMain.Switch(1) >= 3 Then
                    mdlMain.Map.RemovePeople(24, 18)
                Else
                    mdlMain.Map.AddPeople(20, 24, 18)
                End If
            Case 4
                If mdlMain.Switch(1) >= 4 Then
                    mdlMain.Map.RemovePeople(43, 14)
                End If
            Case 5
                If mdlMain.Switch(1) >= 6 Then
                    mdlMain.Map.Chip(6, 7).Ref = MDownS
                    mdlMain.Map.Chip(6, 7).Through = True
                    mdlMain.Map.Chip(8, 7).Ref = MDownS
                    mdlMain.Map.Chip(8, 7).Through = True
                End If
            Case 9
                If mdlMain.Switch(2) = 2 Then
                    mdlMain.Map.RemovePeople(24, 23)
                End If
            Case 10
                '伝説のレーザー取得
                If mdlMain.Switch(3) >= 2 Then
                    mdlMain.Map.RemovePeople(7, 11)
                End If
            Case 11
                If mdlMain.SwitchB(14) = True Then
                    mdlMain.Map.RemovePeople(14, 24)
                End If
            Case 12
                '女王いなくなる
                If mdlMain.Switch(3) >= 1 Then
                    mdlMain.Map.RemovePeople(26, 3)
                End If
            Case 13
                If mdlMain.Switch(4) >= 6 Then
                    mdlMain.Map.Chip(3, 4).Ref = MGreen
                    mdlMain.Map.Chip(3, 4).Through = True
                End If
            Case 14
                If mdlMain.Switch(4) >= 3 Then
                    mdlMain.Map.RemovePeople(7, 10)
                End If
            Case 18
                If mdlMain.Switch(4) >= 7 Then
                    mdlMain.Map.RemovePeople(10, 2)
                End If
            Case 21
                If mdlMain.SwitchB(23) = True Then
                    mdlMain.Map.Chip(45, 15).Ref = MDownS
                    mdlMain.Map.Chip(45, 15).Through = True
                End If
            Case 24
                ' All six squares of row 29 from x = 17 to 22 are cleared, and RemovePeople also
                ' makes each one passable.
                If mdlMain.Switch(5) >= 2 Then
                    mdlMain.Map.RemovePeople(17, 29)
                    mdlMain.Map.RemovePeople(18, 29)
                    mdlMain.Map.RemovePeople(19, 29)
                    mdlMain.Map.RemovePeople(20, 29)
                    mdlMain.Map.RemovePeople(21, 29)
                    mdlMain.Map.RemovePeople(22, 29)
                End If
            Case 25
                If mdlMain.Switch(6) >= 9 Then
                    mdlMain.Map.RemovePeople(32, 10)
                End If
            Case 26
                If mdlMain.SwitchB(32) = True Then
                    mdlMain.Map.Chip(38, 12).Ref = MDoor
                    mdlMain.Map.Chip(38, 12).Through = False
                End If
            Case 27
                '第3問答場所
                If mdlMain.Switch(9) > 0 Then
                    mdlMain.Map.RemovePeople(34, 1)
                    mdlMain.Map.Chip(7, 25).Ref = MCityUpS
                    mdlMain.Map.Chip(7, 25).Through = True
                    mdlMain.Map.RemovePeople(9, 7)
                    mdlMain.Map.RemovePeople(26, 16)
                    If mdlMain.Switch(9) >= 14 Then
                        mdlMain.Map.AddPeople(56, 31, 24)
                    Else
                        mdlMain.Map.AddPeople(68, 31, 24)
                    End If
                    mdlMain.Map.SetPeople(66, 16, 2)
                End If
            Case 29
                'まっ暗な少年
                If mdlMain.Switch(9) >= 13 Then
                    ' The person is removed before the wall is written, because RemovePeople sets
                    ' Through to True on that square; the other order would leave the wall
                    ' passable.
                    mdlMain.Map.RemovePeople(3, 24)
                    mdlMain.Map.Chip(3, 24).Ref = MDWall
                    mdlMain.Map.Chip(3, 24).Through = False
                End If
            Case 31
                If mdlMain.Switch(7) >= 2 Then
                    ' Only Through changes here; the chips at (4, 14) and (5, 14) keep the Ref the
                    ' map loaded with.
                    mdlMain.Map.Chip(4, 14).Through = True
                    mdlMain.Map.Chip(5, 14).Through = True
                End If
            Case 33
                If mdlMain.Switch(10) >= 9 Then
                    'ジョンソン追加
                    mdlMain.Map.AddPeople(72, 5, 6)
                End If
            Case 35
                If mdlMain.SwitchB(54) = True Then
                    mdlMain.Map.Chip(15, 9).Ref = MDungeon
                    mdlMain.Map.Chip(15, 9).Through = True

                    mdlMain.Map.Chip(10, 9).Ref = MDBarrel
                    mdlMain.Map.Chip(10, 9).Through = False
                End If
            Case 37
                If mdlMain.Switch(8) >= 3 Then
                    mdlMain.Map.Chip(15, 15).Ref = MDungeon
                    mdlMain.Map.Chip(15, 15).Through = True
                End If
            Case 45
                ' The >= 4 test comes first, so the ElseIf branch runs only at progress 2 or 3.
                ' From 4 on, SetPeople only rewrites the Ref of people already on these squares.
                If mdlMain.Switch(10) >= 4 Then
                    mdlMain.Map.SetPeople(100, 6, 5)
                    mdlMain.Map.SetPeople(100, 15, 5)
                    mdlMain.Map.SetPeople(100, 16, 5)
                    mdlMain.Map.SetPeople(100, 17, 5)

                    mdlMain.Map.SetPeople(102, 27, 9)

                    mdlMain.Map.SetPeople(100, 3, 24)
                    mdlMain.Map.SetPeople(101, 9, 22)
                    mdlMain.Map.SetPeople(103, 19, 24)
                    mdlMain.Map.SetPeople(100, 25, 23)
                ElseIf mdlMain.Switch(10) >= 2 Then
                    mdlMain.Map.RemovePeople(6, 5)
                    mdlMain.Map.RemovePeople(9, 22)
                    mdlMain.Map.RemovePeople(19, 24)
                    mdlMain.Map.RemovePeople(17, 5)
                End If
            Case 46
                '田舎道
                'モリスン
                If mdlMain.Switch(10) >= 4 Then
                    mdlMain.Map.SetPeople(100, 4, 6)
                    mdlMain.Map.SetPeople(102, 6, 6)

                    mdlMain.Map.SetPeople(100, 4, 23)
                    mdlMain.Map.SetPeople(103, 19, 24)
                    mdlMain.Map.SetPeople(64, 24, 23)
                ElseIf mdlMain.Switch(10) >= 2 Then
                    mdlMain.Map.RemovePeople(4, 6)
                    mdlMain.Map.RemovePeople(6, 6)

                    mdlMain.Map.RemovePeople(4, 23)
                    mdlMain.Map.RemovePeople(24, 23)

                    mdlMain.Map.RemovePeople(22, 24)
                End If
            Case 48
                '漂流者B,C
                If mdlMain.SwitchB(94) Then
                    mdlMain.Map.AddPeople(98, 4, 4)
                End If
                If mdlMain.SwitchB(95) Then
                    mdlMain.Map.AddPeople(99, 6, 4)
                End If
            Case 50
                '伝説の巨人の杖取得後
                If mdlMain.Switch(15) >= 1 Then
                    mdlMain.Map.Chip(5, 5).Ref = MWarp
                    mdlMain.Map.Chip(5, 5).Through = True
                End If
            Case 59
                '伝説の巨人の行動
                If mdlMain.Switch(15) >= 2 Then
                    ' MovePeople shifts the person at (14, 13) three squares to (17, 13), freeing
                    ' the old square and blocking the new one. The two Ifs are separate, so at
                    ' progress 3 both run.
                    mdlMain.Map.MovePeople(14, 13, 3, 0)
                    mdlMain.Map.Chip(17, 15).Ref = MGreen
                    mdlMain.Map.Chip(17, 15).Through = True
                End If
                If mdlMain.Switch(15) >= 3 Then
                    mdlMain.Map.RemovePeople(0, 7)
                    mdlMain.Map.Chip(0, 7).Ref = MDWall
                    mdlMain.Map.Chip(0, 7).Through = False
                End If
            Case 62
                If mdlMain.SwitchB(108) Then
                    ' Each of the five squares gets the MDungeon image here and is made passable
                    ' below; the two groups must list the same coordinates.
                    mdlMain.Map.Chip(7, 16).Ref = MDungeon
                    mdlMain.Map.Chip(12, 16).Ref = MDungeon
                    mdlMain.Map.Chip(16, 18).Ref = MDungeon
                    mdlMain.Map.Chip(19, 20).Ref = MDungeon
                    mdlMain.Map.Chip(22, 23).Ref = MDungeon

                    mdlMain.Map.Chip(7, 16).Through = True
                    mdlMain.Map.Chip(12, 16).Through = True
                    mdlMain.Map.Chip(16, 18).Through = True
                    mdlMain.Map.Chip(19, 20).Through = True
                    mdlMain.Map.Chip(22, 23).Through = True
                End If
        End Select

    End Sub


    ''' <summary>
    ''' Values stored into MapChipInfo.Ref; as Bytes they must stay within 0 to 255.
    ''' </summary>
    Public Const MDWall As Byte = 48
    Public Const MGreen As Byte = 80
    Public Const MYellow As Byte = 96
    Public Const MSnow As Byte = 112
    Public Const MDungeon As Byte = 128
    Public Const MBuild As Byte = 144
    Public Const MDBarrel As Byte = 131
    Public Const MDoor As Byte = 134
    Public Const MDTreasure As Byte = 133
    Public Const MDownS As Byte = 129
    Public Const MDunUpS As Byte = 130
    Public Const MCityUpS As Byte = 151
    Public Const MIce As Byte = 136
    Public Const MHall As Byte = 137
    Public Const MWarp As Byte = 138

    '当たり判定変えないやつ
    Public Function IsDirectionChangeable(ByVal ref As Integer) As Boolean
        ' Ref values 96 to 99, the four starting at MYellow, return False and every other value
        ' True. MapInfo.SetPeopleDirection checks this before rewriting a Ref to (Ref \ 4) * 4 +
        ' direction, so people in that block keep their Ref.
        Select Case ref
            Case MYellow, MYellow + 1, MYellow + 2, MYellow + 3
                Return False
        End Select
        Return True
    End Function

    '暗く見える
    Public Function IsDark(ByVal ref As Integer)
        ' True only for 40, 41 and 58 through 64; every other value, including 0, gives False.
        Select Case ref
            Case 40, 41
                Return True
            Case 58, 59, 60, 61, 62, 63, 64
                Return True
            Case Else
                Return False
        End Select
    End Function

    '場所により流れる音楽が違う
    Public Function GetMidiByMap(ByVal ref As Integer) As String

        ' Numbers in neither list, such as 1, 5, 31, 40 or 58, fall to Case Else and give "FIELD".
        ' Select Case takes the first matching Case, so a number placed in both lists would give
        ' "CITY".
        Select Case ref
            Case 2, 3, 9, 10, 13, 14, 19, 20, 21, 22, 23, 27, 28, 29, 30, 32, 33, 41, 42, 45, 46, 47, 59
                Return "CITY"
            Case 4, 6, 7, 8, 11, 12, 15, 16, 17, 18, 24, 25, 26, 34, 35, 36, 37, 38, 39, 43, 44, 49, 51, 52, 53, 54, 55, 56, 57, 61, 62, 63, 64
                Return "DUNGEON"
            Case Else
                Return "FIELD"
        End Select

    End Function


End Class
End Namespace
