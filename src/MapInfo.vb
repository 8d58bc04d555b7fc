' Holds one map as a grid of MapChipInfo cells plus the people standing on it, and keeps each
' cell's Through flag in step with them: AddPeople and MovePeople block the square a person ends
' on, RemovePeople and MovePeople free the square they leave. People are found by coordinates
' through PSearch, a linear scan, whose index the coordinate overloads of RemovePeople, SetPeople
' and MovePeople hand to their index overloads. InitPeople must run before any people method,
' since People is Nothing until then.
Namespace Rpg
Public Class MapInfo

    '基本的には、保存対象ではない

    'チップ
    Public Chip(,) As MapChipInfo
    Public ChipBase As MapChipInfo

    'マップのﾃﾞｰﾀ
    Public MapSize As Size

    '人
    '値無しだとNothingになってしまうため、初期化する必要がある
    Private People() As PeopleInfo

    'チップ情報と人情報の初期化
    Public Sub New(ByVal w As Integer, ByVal h As Integer, ByVal b As Byte)
        ' Chip indices run from 0 to w - 1 and 0 to h - 1, and MapSize keeps w and h, so IsIn
        ' accepts x from 0 to 39 on a 40-wide map.
        ReDim Chip(w - 1, h - 1)
        Me.MapSize = New Size(w, h)
        Me.ChipBase.Ref = b
    End Sub

    'Poepleを初期化する
    Public Sub InitPeople(ByVal num As Integer)
        If num <= 0 Then
            ' ReDim People(-1) makes an empty array, so Length is 0 and PSearch's loop runs no
            ' times.
            ReDim People(-1)
        Else
            ReDim People(num - 1)
        End If
    End Sub

    '座標の中が存在するか
    Public Function IsIn(ByVal xnum As Integer, ByVal ynum As Integer) As Boolean
        Return xnum >= 0 And xnum < Me.MapSize.Width _
            And ynum >= 0 And ynum < Me.MapSize.Height
    End Function

    Public Structure MapChipInfo
        Public Ref As Byte  'メインのチップ画像
        Public Through As Boolean   '通過可能ならTrue

        '全体的な山とか
        Public Hill As Byte
    End Structure

    '*****************************************************
    '* 人の情報を扱える
    '*****************************************************

    Public Structure PeopleInfo
        Public Ref As Byte
        Public Location As Point
    End Structure

    '位置指定で配列の場所を返す
    Public Function PSearch(ByVal xnum As Integer, ByVal ynum As Integer) As Integer

        ' Scans every entry and keeps the last match, or -1 if none. AddPeople refuses a taken
        ' square, so normally at most one matches.
        Dim ret As Integer = -1
        Dim i As Integer

        For i = 0 To People.Length - 1
            If People(i).Location.X = xnum And People(i).Location.Y = ynum Then
                ret = i
            End If
        Next

        Return ret

    End Function

    '人を追加
    'MapEditorが使用
    Public Sub AddPeople(ByVal datanum As Integer, ByVal xnum As Integer, ByVal ynum As Integer)

        Dim index As Integer = PSearch(xnum, ynum)

        If index >= 0 Then    '同じ場所がある時は変更出来ない
            Exit Sub
        End If

        '領域に1を追加
        ReDim Preserve People(People.Length)

        ' The array has just grown by one, so the new person takes the last slot. datanum must fit
        ' in a Byte because Ref is one, and the coordinates must lie inside Chip.
        Dim cnt As Integer = People.Length - 1

        People(cnt).Ref = datanum
        People(cnt).Location.X = xnum
        People(cnt).Location.Y = ynum

        'すり抜けられない
        Chip(People(cnt).Location.X, People(cnt).Location.Y).Through = False

    End Sub

    '人を削除
    '指定範囲内に居なくなった
    'カギを使った時に削除
    Public Sub RemovePeople(ByVal xnum As Integer, ByVal ynum As Integer)
        RemovePeople(PSearch(xnum, ynum))
    End Sub
    Private Sub RemovePeople(ByVal index As Integer)

        Dim i As Integer

        If index = -1 Then    'ない場合は何もしない
            Exit Sub
        End If

        ' The freed square becomes passable whatever it was before the person arrived.
        Chip(People(index).Location.X, People(index).Location.Y).Through = True

        If People.Length = 1 Then
            ReDim People(-1)
            Exit Sub
        End If

        ' Copies every entry except index, shifting later ones down: removing index 1 from four
        ' people leaves old entries 0, 2, 3 at 0, 1, 2.
        Dim tmp((People.Length - 2)) As PeopleInfo
        For i = 0 To People.Length - 1
            If i > index Then
                tmp(i - 1).Ref = People(i).Ref
                tmp(i - 1).Location.X = People(i).Location.X
                tmp(i - 1).Location.Y = People(i).Location.Y
            ElseIf i < index Then
                tmp(i).Ref = People(i).Ref
                tmp(i).Location.X = People(i).Location.X
                tmp(i).Location.Y = People(i).Location.Y
            End If
        Next

        ReDim People((People.Length - 2))
        For i = 0 To People.Length - 1
            People(i).Ref = tmp(i).Ref
            People(i).Location.X = tmp(i).Location.X
            People(i).Location.Y = tmp(i).Location.Y
        Next

    End Sub

    '座標指定で人の情報を返す
    Public Function GetPeople(ByVal xnum As Integer, ByVal ynum As Integer) As PeopleInfo
        ' A square with nobody gives index -1, which throws IndexOutOfRangeException.
        Return People(PSearch(xnum, ynum))
    End Function
    Public Function GetPeople(ByVal index As Integer) As PeopleInfo
        Return People(index)
    End Function
    Public Function GetPeopleLen() As Integer
        Return People.Length
    End Function

    '座標指定で人の情報をセット
    Public Sub SetPeople(ByVal datanum As Integer, ByVal xnum As Integer, ByVal ynum As Integer)
        SetPeople(datanum, PSearch(xnum, ynum))
    End Sub
    Public Sub SetPeople(ByVal datanum As Integer, ByVal index As Integer)
        If index >= 0 Then
            People(index).Ref = datanum
        End If
    End Sub
    Public Sub SetPeopleDirection(ByVal datanum As Integer, ByVal drc As Integer, ByVal index As Integer)
        If mdlMain.mapdat.IsDirectionChangeable(datanum) Then
            ' Acts on mdlMain.Map rather than on this instance. (datanum \ 4) * 4 finds the start
            ' of a block of four and drc is added, so datanum 102 with drc 1 gives 101.
            mdlMain.Map.SetPeople((datanum \ 4) * 4 + drc, index)
        End If
    End Sub

    '人の位置を動かす
    Public Sub SetPeopleLocation(ByVal index As Integer, ByVal x As Integer, ByVal y As Integer)
        ' Unlike MovePeople, this leaves Through unchanged on both the old and new squares.
        People(index).Location = New Point(x, y)
    End Sub

    '人を動かす
    Public Sub MovePeople(ByVal xnum As Integer, ByVal ynum As Integer, _
        ByVal xmove As Integer, ByVal ymove As Integer)
        MovePeople(PSearch(xnum, ynum), xmove, ymove)
    End Sub
    Public Sub MovePeople(ByVal index As Integer, ByVal xmove As Integer, ByVal ymove As Integer)
        If index < 0 Then
            Exit Sub
        End If
        '以前のすり抜け情報を元に戻す
        Chip(People(index).Location.X, People(index).Location.Y).Through = True
        '情報を動かし
        People(index).Location = New Point(People(index).Location.X + xmove, _
            People(index).Location.Y + ymove)
        '新しい場所はすり抜けられない
        Chip(People(index).Location.X, People(index).Location.Y).Through = False
    End Sub

End Class
End Namespace
