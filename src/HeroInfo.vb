' Holds a hero's lasting state: level, experience, six equipment slots, the equipment bonuses
' derived from them and the learned-magic list. Slot fields store item index plus one, with 0
' meaning empty. SetEquipValue turns the slots into the E bonus fields that FightInfo and
' EnemyInfo.ApplyHeroStatus read. InitLearnedMagic rebuilds HMagic through AddLearnedMagic, and
' GetRandomFightMagic picks from it. Per-hero rules such as attack style come from the HeroData
' given at construction.
Namespace Rpg
Public Class HeroInfo
    Inherits StatusInfo

    Private herodat As HeroData

    Public Level As Integer
    Public Exp As Integer

    Public Enum EQUIPKIND
        ARM
        ARMOR
        HELMET
        SHIELD
        ORNAMENT1
        ORNAMENT2
    End Enum
    Public IArm As Integer
    Public IArmor As Integer
    Public IHelmet As Integer
    Public IShield As Integer
    Public IOrnament1 As Integer
    Public IOrnament2 As Integer

    Public EStr As Integer
    Public EDef As Integer
    Public EFast As Integer
    Public EMStr As Integer
    Public EMDef As Integer

    ''' <summary>
    ''' Only the first HMagicLen entries count, since AddLearnedMagic resizes the array to exactly
    ''' that length.
    ''' </summary>
    Public HMagic() As Integer
    Public HMagicLen As Integer

    Public Sub New(ByVal aherodat As HeroData)
        herodat = aherodat
    End Sub

    Public Sub SetHeroStatusByLevel(ByVal newBool As Boolean)
        herodat.SetHeroStatusByLevel(Me, newBool)
    End Sub

    Public Function GetEquipItem(ByVal kind As EQUIPKIND) As Integer
        Select Case kind
            Case EQUIPKIND.ARM
                Return IArm
            Case EQUIPKIND.ARMOR
                Return IArmor
            Case EQUIPKIND.HELMET
                Return IHelmet
            Case EQUIPKIND.SHIELD
                Return IShield
            Case EQUIPKIND.ORNAMENT1
                Return IOrnament1
            Case EQUIPKIND.ORNAMENT2
                Return IOrnament2
        End Select
    End Function

    Public Sub SetEquipItem(ByVal kind As EQUIPKIND, ByVal num As Integer)
        Select Case kind
            Case EQUIPKIND.ARM
                IArm = num
            Case EQUIPKIND.ARMOR
                IArmor = num
            Case EQUIPKIND.HELMET
                IHelmet = num
            Case EQUIPKIND.SHIELD
                IShield = num
            Case EQUIPKIND.ORNAMENT1
                IOrnament1 = num
            Case EQUIPKIND.ORNAMENT2
                IOrnament2 = num
        End Select
    End Sub

    Public Sub SetEquipValue()
        Dim defSum As Integer = 0

        ' EStr comes only from the weapon, and EDef is the sum of armor, helmet and shield values.
        ' An empty slot adds nothing.
        If IArm > 0 Then EStr = Item(IArm - 1).Num Else EStr = 0
        If IArmor > 0 Then defSum += Item(IArmor - 1).Num
        If IHelmet > 0 Then defSum += Item(IHelmet - 1).Num
        If IShield > 0 Then defSum += Item(IShield - 1).Num

        EDef = defSum

        ' These calls receive the zero-based index, which is -1 for an empty slot.
        Call herodat.AddHeroStatusByArm(Me, IArm - 1)
        Call herodat.AddHeroStatusByProtector(Me, IArmor - 1)
        Call herodat.AddHeroStatusByProtector(Me, IHelmet - 1)
        Call herodat.AddHeroStatusByProtector(Me, IShield - 1)

        ' These are cleared after the arm and protector calls, so anything those calls left here
        ' is overwritten. Only the ornament calls below feed these three bonuses.
        EFast = 0
        EMStr = 0
        EMDef = 0

        For i As Integer = 0 To 1
            ' Enum arithmetic: ORNAMENT1 + 1 is ORNAMENT2.
            Dim e As Integer = GetEquipItem(EQUIPKIND.ORNAMENT1 + i)
            If e > 0 Then Call herodat.AddHeroStatusByOrnament(Me, e - 1)
        Next

    End Sub

    Public Function IsEquipped(ByVal refEqu As Integer)
        ' Compares a zero-based item index with every slot. An empty slot yields -1.
        Return IArm - 1 = refEqu Or IArmor - 1 = refEqu _
            Or IHelmet - 1 = refEqu Or IShield - 1 = refEqu _
            Or IOrnament1 - 1 = refEqu Or IOrnament2 - 1 = refEqu

    End Function

    Public Function InitLearnedMagic() As Integer
        Return InitLearnedMagic(Level)
    End Function

    ''' <summary>
    ''' Walks levels 1 to lv and inserts each new magic at the front, so later levels come first. It
    ''' then grows the array by one, leaving a spare trailing slot that the copy loop skips. For
    ''' levels giving 4, none and 7, the array becomes [4,0], then [7,4,0], and 7 and 4 are added.
    ''' The return value reflects level lv only: the magic learned there, or else -1, which also
    ''' holds when lv is 0.
    ''' </summary>
    Public Function InitLearnedMagic(ByVal lv As Integer) As Integer

        Dim nHMagic(0) As Integer

        Dim Rv As Integer
        Dim haveNew As Boolean

        For i As Integer = 1 To lv
            Rv = herodat.GetLearnedMagic(Ref, i)
            haveNew = (Rv >= 0)
            If haveNew Then

                For j As Integer = UBound(nHMagic) To 1 Step -1
                    nHMagic(j) = nHMagic(j - 1)
                Next

                nHMagic(0) = Rv
                ReDim Preserve nHMagic(UBound(nHMagic) + 2 - 1)

            End If
        Next

        Dim retValue As Integer

        If haveNew Then
            retValue = Rv
        Else
            retValue = -1
        End If

        ' Resetting the count is enough, because AddLearnedMagic truncates HMagic to the new
        ' length as it appends.
        HMagicLen = 0

        For i As Integer = 0 To UBound(nHMagic) - 1
            AddLearnedMagic(nHMagic(i))
        Next

        InitLearnedMagicSwitch()

        Return retValue

    End Function

    Private Sub InitLearnedMagicSwitch()

        Dim Rv() As Integer

        Rv = herodat.GetLearnedMagicBySwitch(Ref)

        For j As Integer = 0 To Rv.Length - 1
            AddLearnedMagic(Rv(j))
        Next

    End Sub

    ''' <summary>
    ''' Appends index unless it is already among the first HMagicLen entries, growing the array by
    ''' one.
    ''' </summary>
    Public Sub AddLearnedMagic(ByVal index As Integer)

        For i As Integer = 0 To HMagicLen - 1
            If HMagic(i) = index Then
                Return
            End If
        Next

        ReDim Preserve HMagic(HMagicLen + 1 - 1)
        HMagic(HMagicLen) = index
        HMagicLen += 1

    End Sub

    ''' <summary>
    ''' Gathers learned magic of the listed attack, recovery, status and stat kinds and picks one
    ''' uniformly; Rnd stays below 1, so the index runs from 0 to count-1. It returns -1 if none
    ''' qualify or if the pick costs more MP than the hero has, without trying another.
    ''' </summary>
    Public Function GetRandomFightMagic() As Integer

        Dim UsableMagic() As Integer
        Dim LenUsableMagic As Integer
        Dim Magicnum As Integer = -1

        For i As Integer = 0 To HMagicLen - 1
            With Magic(HMagic(i))
                Select Case .Kind
                    Case EMAGICKIND.ATK_FIRE, EMAGICKIND.ATK_ICE, EMAGICKIND.ATK_THUNDER, EMAGICKIND.ATK_WIND, _
                         EMAGICKIND.RECOVER, _
                         EMAGICKIND.STA_POISON, EMAGICKIND.STA_PARALYSIS, EMAGICKIND.STA_CONFUSION, _
                         EMAGICKIND.STA_STOP, EMAGICKIND.STA_DEATH, _
                         EMAGICKIND.SDN_STR, EMAGICKIND.SDN_DEF, EMAGICKIND.SDN_FAST, _
                         EMAGICKIND.SDN_MSTR, EMAGICKIND.SDN_MDEF, _
                         EMAGICKIND.SUP_STR, EMAGICKIND.SUP_DEF, EMAGICKIND.SUP_FAST, _
                         EMAGICKIND.SUP_MSTR, EMAGICKIND.SUP_MDEF
                        ReDim Preserve UsableMagic(LenUsableMagic + 1 - 1)
                        UsableMagic(LenUsableMagic) = HMagic(i)
                        LenUsableMagic += 1
                    Case Else
                End Select
            End With
        Next

        If LenUsableMagic > 0 Then
            Dim index As Integer
            index = Int(Rnd() * (LenUsableMagic))

            If MP >= Magic(UsableMagic(index)).UseMP Then
                Magicnum = UsableMagic(index)
            Else
                Magicnum = -1
            End If

        End If

        Return Magicnum

    End Function

    Public Overrides Function GetAttackStyle() As Integer
        Return herodat.GetAttackStyleByArm(IArm - 1)
    End Function

    Public Overrides Function GetSize() As Integer
        Return herodat.GetSize()
    End Function

    Public Overrides Function IsBoss() As Boolean
        Return herodat.IsBoss()
    End Function

    Public Overrides Function GetAfterDamageHP() As Integer
        Return herodat.GetAfterDamageHP(Me)
    End Function

    Public Overrides Function GetAfterDamageMP() As Integer
        Return herodat.GetAfterDamageMP(Me)
    End Function

End Class
End Namespace
