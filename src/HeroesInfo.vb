Namespace Rpg
Public Class HeroesInfo
    'お供の情報
    Public Hero() As HeroInfo 'Tip:()を入れないと配列と判断されない
    ''' <summary>
    ''' Number of heroes in the party; AddHero and RemoveHeroArr keep Hero sized so that its upper
    ''' bound is HeroLen - 1.
    ''' </summary>
    Public HeroLen As Integer
    'お供たちの持ち物の情報
    Public Structure THave
        Public Index As Integer
        Public Num As Integer
    End Structure
    Public HItem() As THave
    Public HItemLen As Integer
    Public HMoney As Long
    'お供交代時の情報
    Private HeroTemp() As HeroInfo
    Private HeroTempLen As Integer


    'コンストラクタ
    Public Sub New()
        InitializeHeroes()
    End Sub

    '初期化
    Public Sub InitializeHeroes()
        ' ReDim to -1 gives empty arrays rather than Nothing, so the growth code with ReDim
        ' Preserve and the loops up to Len - 1 work from the start.
        ReDim Hero(-1)
        HeroLen = 0
        ReDim HeroTemp(-1)
        HeroTempLen = 0
        ReDim HItem(-1)
        HItemLen = 0
        HMoney = 0
    End Sub

    Public Sub AddHero(ByVal charanum As Integer, ByVal lvnum As Integer)
        ReDim Preserve Hero(HeroLen)
        Hero(HeroLen) = New HeroInfo(herodat)
        ' Level has to be set before SetHeroStatusByLevel, which derives the status from it.
        Hero(HeroLen).Level = lvnum
        Hero(HeroLen).Exp = 0
        Hero(HeroLen).Ref = charanum
        Hero(HeroLen).SetHeroStatusByLevel(True)
        Hero(HeroLen).InitLearnedMagic()
        HeroLen = HeroLen + 1
    End Sub

    Public Sub ExchangeHero(ByVal h1 As Integer, ByVal h2 As Integer)
        ' Swaps only the references in the two slots; nothing is copied.
        Dim y As HeroInfo = Hero(h1)
        Hero(h1) = Hero(h2)
        Hero(h2) = y
    End Sub

    'RemoveHeroArr<From:RemovePlace>
    Private Sub RemoveHeroArr(ByRef arr() As HeroInfo, ByRef alen As Integer, ByVal index As Integer)
        ' Zero or one element leaves an empty array.
        If alen <= 1 Then ReDim arr(-1) : GoTo Skip
        Dim HeroTmp(alen - 1 - 1) As HeroInfo
        Dim i As Integer
        ' Builds a copy without the element at index. For example, with alen 3 and index 1, slot 0
        ' takes arr(0) and slot 1 takes arr(2), so [a,b,c] becomes [a,c] and alen becomes 2.
        For i = 0 To alen - 2
            If i >= index Then
                HeroTmp(i) = arr(i + 1)
            ElseIf i < index Then
                HeroTmp(i) = arr(i)
            End If
        Next
        ReDim arr(alen - 1 - 1)
        For i = 0 To alen - 2
            arr(i) = HeroTmp(i)
        Next
Skip:
        alen = alen - 1 'これまた微妙。。
    End Sub
    Public Sub RemoveHero(ByVal index As Integer)
        Dim isNew As Boolean = True
        Dim i As Integer
        ' Looks for a hero with the same Ref already in HeroTemp. If there is one, the removed
        ' hero is not stored again, so HeroTemp holds at most one entry per Ref.
        For i = 0 To HeroTempLen - 1
            If HeroTemp(i).Ref = Hero(index).Ref Then isNew = False
            '移送先に２人以上送ると、全部取り戻す時に道が混乱する
            '何もなければ、ほとんどFor節は無いに等しいが...
        Next
        If isNew Then
            ReDim Preserve HeroTemp(HeroTempLen)
            HeroTemp(HeroTempLen) = Hero(index)
            HeroTempLen = HeroTempLen + 1
        End If
        ' The hero is dropped from the party whether or not it was stored.
        RemoveHeroArr(Hero, HeroLen, index)
    End Sub
    Private Sub GetBackHero(ByVal indexT As Integer)
        Dim isNew As Boolean = True
        Dim i As Integer
        For i = 0 To HeroLen - 1
            ' A Ref already in the party is not added a second time. In either case, the entry is
            ' still removed from HeroTemp below.
            If Hero(i).Ref = HeroTemp(indexT).Ref Then isNew = False
            '一行目と同じ理由
        Next
        If isNew Then
            ReDim Preserve Hero(HeroLen)
            Hero(HeroLen) = HeroTemp(indexT)
            HeroLen = HeroLen + 1
        End If
        RemoveHeroArr(HeroTemp, HeroTempLen, indexT)
    End Sub
    Public Sub GetBackHeroAll()
        Dim i As Integer
        ' Runs downward because each GetBackHero call removes entry i and shifts the later entries
        ' down. Going from the top keeps the lower indices valid. The last hero stored is appended
        ' first.
        For i = HeroTempLen - 1 To 0 Step -1
            GetBackHero(i)
        Next
    End Sub

    '英雄の順序を設定
    '(考えてみればコンサートの入場の時なんかに使うほか、あんまり意味無いかな…)
    Public Sub SortHeroByRef()
        Dim ref As Integer = 0 'Charac.Temp,ChrTemp
        Dim p As Integer
        Dim HeroTmp(HeroLen - 1) As HeroInfo
        p = 0
        For i As Integer = 0 To HeroLen - 1
            HeroTmp(i) = Hero(i)
        Next
        ' Fills the slots in ascending order of Ref, taking the first hero found for each value
        ' from 0 to 9999. For example, Refs [5,2,7] become [2,5,7].
        Do While p < HeroLen And ref < 10000
            For i As Integer = 0 To HeroLen - 1
                If HeroTmp(i).Ref = ref Then
                    Hero(p) = HeroTmp(i)
                    p += 1
                    Exit For
                End If
            Next
            ref += 1
        Loop
    End Sub

    '持ち物に追加
    Public Sub AddItem(ByVal index As Integer)
        Dim i As Integer
        ' Nothing for a Boolean is False.
        Dim isNew As Boolean = Nothing
        If HItemLen > 0 Then
            For i = 0 To UBound(HItem)
                If index = HItem(i).Index Then
                    HItem(i).Num = HItem(i).Num + 1
                    Exit For
                Else
                    ' isNew becomes True only when the scan reaches the last slot without a match.
                    If i = UBound(HItem) Then isNew = True
                End If
            Next
        End If
        ' Either the list is empty or the item is not in it, so a new slot is appended with a
        ' count of 1.
        If HItemLen = 0 Or isNew Then
            ReDim Preserve HItem(HItemLen)
            HItem(HItemLen).Index = index
            HItem(HItemLen).Num = 1
            HItemLen = HItemLen + 1
        End If
    End Sub
    '持ち物削除(@battlemap.ShowSmallMenu,menu.wtSellItem_Click)
    Public Sub RemoveItem(ByVal IndexH As Integer)
        Dim i As Integer
        ' IndexH is a slot position, as returned by SearchItem, not an item number. The -1 that
        ' SearchItem returns for an item not held is ignored here.
        If IndexH < 0 Then Exit Sub
        If HItemLen > 0 Then
            HItem(IndexH).Num = HItem(IndexH).Num - 1
            If HItem(IndexH).Num = 0 Then
                ' Removing the only slot leaves HItem as Nothing. HItemLen is then 0, so
                ' SearchItem and CountHItem skip their loops, and AddItem's ReDim Preserve creates
                ' the array again.
                If HItemLen = 1 Then
                    Erase HItem
                Else
                    Dim hitm(UBound(HItem) - 1) As THave
                    ' For example, [(3,2),(8,1),(4,5)] with IndexH 1 becomes [(3,2),(4,5)]: slot 1
                    ' is skipped and later slots move down by one.
                    For i = 0 To UBound(HItem)
                        If i > IndexH Then
                            hitm(i - 1).Index = HItem(i).Index
                            hitm(i - 1).Num = HItem(i).Num
                        ElseIf i < IndexH Then
                            hitm(i).Index = HItem(i).Index
                            hitm(i).Num = HItem(i).Num
                        End If
                    Next
                    ReDim HItem(UBound(HItem) - 1)
                    For i = 0 To UBound(HItem)
                        HItem(i).Index = hitm(i).Index
                        HItem(i).Num = hitm(i).Num
                    Next
                End If
                HItemLen = HItemLen - 1
            End If
        End If
    End Sub
    '持ち物数探索(itemLibrary.CheckEquipCondition)
    Public Function SearchItem(ByVal indexI As Integer) As Integer
        Dim i As Integer
        Dim ret As Integer = -1
        For i = 0 To HItemLen - 1
            If HItem(i).Index = indexI Then
                ret = i
                Exit For
            End If
        Next
        ' Returns the slot position, or -1 if the item is not held.
        Return ret
    End Function
    '持ち物数探索(itemLibrary.ShowItemList)
    Public Function CountHItem(ByVal indexI As Integer) As Integer
        Dim i As Integer
        Dim ret As Integer = 0
        For i = 0 To HItemLen - 1
            If HItem(i).Index = indexI Then
                ret = HItem(i).Num
                Exit For
            End If
        Next
        ' Returns the count held, or 0 if the item is not held.
        Return ret
    End Function

    '<order>お金関係
    Public Sub AddMoney(ByVal val As Integer)
        ' A negative val subtracts from the money.
        HMoney += val
    End Sub
End Class
End Namespace
