' Reads and writes the game's binary files in the data folder beside the program: numbered save
' slots, numbered maps, and the enemy, item and magic tables. It also registers the music files.
' Each scrambled byte passes through DataPut or DataGet, which step the shared key FRNum (times 3,
' Mod 256) before adding or subtracting it, so a writer and its reader must make the same calls in
' the same order. Every file starts with a raw seed byte that sets FRNum. The loaders fill shared
' state (Switch, SwitchB, Heroes, Map, Enemy, Item, Magic) instead of returning values, and since
' the key is shared, only one file can be in progress at a time.
Namespace Rpg
Module mdlDLoad
    ''' <summary>
    ''' Steps the key before each read, so after a seed of 5 the bytes are decoded with keys 15, 45,
    ''' 135 in turn. Adding 256 keeps the difference non-negative: a stored 215 with key 15 gives
    ''' (215+256-15) Mod 256 = 200.
    ''' </summary>
    Public Function DataGet(ByRef fs As System.IO.FileStream) As Byte
        Dim d As Byte

        FRNum = (FRNum * 3) Mod 256
        d = fs.ReadByte()

        d = (d + 256 - FRNum) Mod 256
        Return d
    End Function

    ''' <summary>
    ''' Mirror of DataGet: it steps the key the same way and then adds it, so 200 with key 15 is
    ''' written as 215.
    ''' </summary>
    Public Sub DataPut(ByVal Num As Byte, ByVal fs As System.IO.FileStream)
        FRNum = (FRNum * 3) Mod 256
        Num = (Num + FRNum) Mod 256
        fs.WriteByte(Num)
    End Sub

    Public Sub DataSave(ByVal Num As Integer)
        Dim j As Integer, k As Integer, Tmp As Integer
        Dim g As Byte
        Dim fs As System.IO.FileStream

        Dim f As String = ""
        ' Pads the slot number to two digits, so slot 3 becomes d03.dat.
        f = New String("0"c, 2 - Len(CType(Num, String))) & Num.ToString()

        f = System.Windows.Forms.Application.StartupPath & "\data\d" & f & ".dat"

        ' A fresh random seed for each save means the same data gives different bytes each time.
        ' The seed is written unscrambled so DataLoad can restart the same key sequence.
        FRNum = CInt(Int(Rnd() * 256))

        If Dir(f) <> "" Then
            Kill(f)
        End If

        Try
            ' Create the file. 
            fs = New System.IO.FileStream(f, System.IO.FileMode.Create)

            fs.WriteByte(CType(FRNum, Byte))

            ' Each Switch value is one scrambled byte, so values must fit in 0..255, and the array
            ' must have the same length when loading.
            For j = 0 To UBound(Switch)
                DataPut(Switch(j), fs)
            Next j

            ' Packs eight flags per byte, lowest bit first: with SwitchB(j) and SwitchB(j+2) set,
            ' the byte is 1+4 = 5. The inner loop reaches j+7, so SwitchB's element count must be
            ' a multiple of eight.
            For j = 0 To UBound(SwitchB) Step 8
                g = 0
                For k = j To j + 7
                    Tmp = 0
                    If SwitchB(k) Then
                        Tmp = 1
                    End If
                    g = CType(g + Tmp * 2 ^ (k - j), Byte)
                Next k
                DataPut(g, fs)
            Next

            DataPut(CType(Heroes.HeroLen, Byte), fs)

            For j = 0 To Heroes.HeroLen - 1
                DataPut(CType(Heroes.Hero(j).Level, Byte), fs)
                ' Exp is split into fields of 8, 7, 8 and 7 bits (32768 = 256*128, 8388608 =
                ' 32768*256), which keeps 30 bits. Exp 40000 gives bytes 64, 28, 1, 0, and
                ' DataLoad rebuilds 64 + 28*256 + 32768 = 40000.
                DataPut(CType(Heroes.Hero(j).Exp Mod 256, Byte), fs)
                DataPut(CType((Heroes.Hero(j).Exp \ 256) Mod 128, Byte), fs)
                DataPut(CType((Heroes.Hero(j).Exp \ 32768 Mod 256), Byte), fs)
                DataPut(CType((Heroes.Hero(j).Exp \ 8388608) Mod 128, Byte), fs)
                ' HP and MP are stored low byte first, and the high part must be under 256 for the
                ' byte conversion.
                DataPut(CType(Heroes.Hero(j).HP Mod 256, Byte), fs)
                DataPut(CType(Heroes.Hero(j).HP \ 256, Byte), fs)
                DataPut(CType(Heroes.Hero(j).MP Mod 256, Byte), fs)
                DataPut(CType(Heroes.Hero(j).MP \ 256, Byte), fs)

                ' DataLoad passes these six to SetEquipItem as slots 0 through 5 in this same
                ' order.
                DataPut(CType(Heroes.Hero(j).IArm, Byte), fs)
                DataPut(CType(Heroes.Hero(j).IArmor, Byte), fs)
                DataPut(CType(Heroes.Hero(j).IHelmet, Byte), fs)
                DataPut(CType(Heroes.Hero(j).IShield, Byte), fs)
                DataPut(CType(Heroes.Hero(j).IOrnament1, Byte), fs)
                DataPut(CType(Heroes.Hero(j).IOrnament2, Byte), fs)

                ' Ref comes last, so DataLoad must hold the earlier fields until it can add the
                ' hero with it.
                DataPut(CType(Heroes.Hero(j).Ref, Byte), fs)
            Next

            DataPut(PPlace.M, fs)
            DataPut(PPlace.X, fs)
            DataPut(PPlace.Y, fs)

            ' Option byte: bit 0 is sound, bit 1 is music and SpeedNum fills the higher bits.
            ' Sound and music on with speed 2 gives 1+2+8 = 11.
            g = 0
            If SoundBool Then
                g = 1
            End If
            If MidiBool Then
                g = CType(g + 2, Byte)
            End If
            g = CType(g + SpeedNum * 4, Byte)
            DataPut(g, fs)
            ' Money takes three bytes, low first.
            DataPut(CType(Heroes.HMoney Mod 256, Byte), fs)
            DataPut(CType(Heroes.HMoney \ 256 Mod 256, Byte), fs)
            DataPut(CType(Heroes.HMoney \ 65536, Byte), fs)
            DataPut(CType(Heroes.HItemLen, Byte), fs)

            ' Each item is an index byte followed by a two-byte count, low first.
            For j = 0 To Heroes.HItemLen - 1
                DataPut(CType(Heroes.HItem(j).Index, Byte), fs)
                DataPut(CType(Heroes.HItem(j).Num Mod 256, Byte), fs)
                DataPut(CType(Heroes.HItem(j).Num \ 256, Byte), fs)
            Next j
        Finally
            fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The inverse of DataSave: reads the bytes in the order DataSave wrote them. The place is
    ''' applied after the file is closed, because loading the map restarts the key. A row with no
    ''' file brings back the start choice.
    ''' </summary>
    Public Sub DataLoad(ByVal Num As Integer)
        Dim j As Integer, k As Integer, n As Integer
        Dim g As Byte
        Dim m As Byte, x As Byte, y As Byte
        Dim fs As System.IO.FileStream

        ' Builds the same padded path as DataSave, so a slot number names the same file for saving
        ' and loading.
        Dim f As String = New String("0"c, 2 - Len(CType(Num, String))) & Num.ToString()
        f = System.Windows.Forms.Application.StartupPath & "\data\d" & f & ".dat"
        If Dir(f) = "" Then
            ResetGame()
            Exit Sub
        End If

        Try
            fs = New System.IO.FileStream(f, System.IO.FileMode.Open)
            ' Reads the raw seed without DataGet, so the key sequence starts where the writer's
            ' did.
            FRNum = fs.ReadByte()

            ' Every read below pairs with one write in DataSave. One byte too many or too few
            ' shifts the key for every later byte.
            For j = 0 To UBound(Switch)
                Switch(j) = DataGet(fs)
            Next j
            For j = 0 To UBound(SwitchB) Step 8
                g = DataGet(fs)
                For k = 0 To 7
                    ' Bit k of each byte goes to SwitchB(j+k), reversing the packing in DataSave.
                    SwitchB(j + k) = (g And (1 << k)) <> 0
                Next k
            Next

            ' Clears the party so the heroes are rebuilt in saved order from index 0.
            Heroes.InitializeHeroes()
            n = DataGet(fs)
            For j = 0 To n - 1
                ' All fields are buffered first because Ref is last in the record, but AddHero
                ' needs it before Exp, HP, MP and equipment can be set.
                Dim lv As Integer = DataGet(fs)
                Dim exp As Integer = DataGet(fs)
                exp += DataGet(fs) * 256
                exp += DataGet(fs) * 32768
                exp += DataGet(fs) * 8388608
                Dim hp As Integer = DataGet(fs)
                hp += DataGet(fs) * 256
                Dim mp As Integer = DataGet(fs)
                mp += DataGet(fs) * 256
                Dim equip(5) As Integer
                For k = 0 To 5
                    equip(k) = DataGet(fs)
                Next k
                ' The values are then written to Hero(j), so the hero added on pass j must be the
                ' one at index j.
                AddHero(DataGet(fs), lv)
                Heroes.Hero(j).Exp = exp
                Heroes.Hero(j).HP = hp
                Heroes.Hero(j).MP = mp
                For k = 0 To 5
                    Heroes.Hero(j).SetEquipItem(k, equip(k))
                Next k
                ' Runs once all six slots are set.
                Heroes.Hero(j).SetEquipValue()
                heroespanel.ShowHPMP(j)
            Next j

            m = DataGet(fs)
            x = DataGet(fs)
            y = DataGet(fs)

            g = DataGet(fs)
            SetWaveBool((g And 1) <> 0)
            SetMidiBool((g And 2) <> 0)
            ' Dividing by 4 drops the two flag bits: 13 gives sound on, music off, speed 3.
            SpeedNum = g \ 4
            SpeedSet()

            Heroes.HMoney = DataGet(fs)
            Heroes.HMoney += DataGet(fs) * 256
            Heroes.HMoney += DataGet(fs) * 65536
            n = DataGet(fs)
            ' ReDim to n-1 gives exactly n slots. A count of zero yields an empty array.
            ReDim Heroes.HItem(n - 1)
            For j = 0 To n - 1
                Heroes.HItem(j).Index = DataGet(fs)
                Heroes.HItem(j).Num = DataGet(fs)
                Heroes.HItem(j).Num += DataGet(fs) * 256
            Next j
            Heroes.HItemLen = n
        Finally
            fs.Close()
        End Try

        MapMove(EMANI.NONE, m, x, y)
    End Sub

    Public Sub EnemyLoad()
        Dim f As String
        Dim g As Byte
        Dim fs As System.IO.FileStream

        f = System.Windows.Forms.Application.StartupPath & "\data\enemy.dat"
        Try
            fs = New System.IO.FileStream(f, System.IO.FileMode.Open)

            ' The seed is stepped once here and the count byte is read raw, so the first DataGet
            ' decodes with key seed*9 Mod 256.
            g = CType(fs.ReadByte, Byte)
            FRNum = (g * 3) Mod 256

            g = CType(fs.ReadByte, Byte)
            ' ReDim Enemy(g) makes g+1 entries, so the stored count is one less than the number of
            ' enemies.
            ReDim Enemy(g)

            ' Each record is 35 bytes: a 16-byte name and 19 bytes of stats. The 16-bit values are
            ' stored high byte first, unlike in the save file.
            For i = 0 To Enemy.Length - 1
                Enemy(i) = New EnemyInfo(MDLMain.enemydat)
                Dim TMPS As String = ""
                ' A name is eight UTF-16 characters of two bytes each, high byte first. Bytes 0
                ' and 65 give "A", and RTrim drops the space padding.
                For j = 1 To 8
                    Dim b As Long
                    b = CInt(DataGet(fs)) * 256
                    b = b + DataGet(fs)
                    TMPS = TMPS & ChrW(b)
                Next j
                Enemy(i).Name = RTrim(TMPS)
                Enemy(i).MHP = CInt(DataGet(fs)) * 256
                Enemy(i).MHP = Enemy(i).MHP + DataGet(fs)
                Enemy(i).MMP = CInt(DataGet(fs)) * 256
                Enemy(i).MMP = Enemy(i).MMP + DataGet(fs)
                Enemy(i).Str = CInt(DataGet(fs)) * 256
                Enemy(i).Str = Enemy(i).Str + DataGet(fs)
                Enemy(i).Def = CInt(DataGet(fs)) * 256
                Enemy(i).Def = Enemy(i).Def + DataGet(fs)
                Enemy(i).Fast = DataGet(fs)
                Enemy(i).MStr = CInt(DataGet(fs)) * 256
                Enemy(i).MStr = Enemy(i).MStr + DataGet(fs)
                Enemy(i).MDef = CInt(DataGet(fs)) * 256
                Enemy(i).MDef = Enemy(i).MDef + DataGet(fs)
                ' Each byte holds two resistances, one per nibble: 53 gives DFire 3 and DWater 5.
                g = DataGet(fs)
                Enemy(i).DFire = CType(g \ 16, Byte)
                Enemy(i).DWater = CType(g Mod 16, Byte)
                g = DataGet(fs)
                Enemy(i).DThunder = CType(g \ 16, Byte)
                Enemy(i).DWind = CType(g Mod 16, Byte)
                Enemy(i).GetExp = CInt(DataGet(fs)) * 256
                Enemy(i).GetExp = Enemy(i).GetExp + DataGet(fs)
                Enemy(i).GetMoney = CInt(DataGet(fs)) * 256
                Enemy(i).GetMoney = Enemy(i).GetMoney + DataGet(fs)
                ' Ref records the entry's own index in Enemy.
                Enemy(i).Ref = i
            Next i

        Finally
            fs.Close()

        End Try
    End Sub


    Public Sub FileLoad(ByVal MNum As Byte)
        Dim f As String
        Dim i As Integer
        Dim w As Integer, h As Integer
        Dim y As Integer, x As Integer
        Dim a As Byte
        Dim fs As System.IO.FileStream

        If Len(MNum) > 4 Then Exit Sub

        ' Pads the map number to four digits, so map 7 reads m0007.map.
        f = New String("0"c, 4 - Len(CType(MNum, String))) & MNum.ToString()
        f = System.Windows.Forms.Application.StartupPath & "\data\m" & f & ".map"

        Try
            fs = New System.IO.FileStream(f, System.IO.FileMode.Open)

            FRNum = fs.ReadByte()

            ' Width and height are decoded inline with the same key step as DataGet plus one, so
            ' each is stored one below its value. With key 30, a stored 40 gives (40+256-30+1) Mod
            ' 256 = 11.
            a = CType(fs.ReadByte(), Byte)
            FRNum = (FRNum * 3) Mod 256
            w = (a + 256 - FRNum + 1) Mod 256

            a = CType(fs.ReadByte, Byte)
            FRNum = (FRNum * 3) Mod 256
            h = (a + 256 - FRNum + 1) Mod 256

            Map = New MapInfo(w, h, DataGet(fs))

            ' Chips are stored row by row with x changing fastest, two bytes each.
            For y = 0 To h - 1
                For x = 0 To w - 1
                    Map.Chip(x, y).Ref = DataGet(fs)
                    ' Bit 0 is Through and the rest is Hill, so 7 gives Through True and Hill 3.
                    a = DataGet(fs)
                    If a Mod 2 = 1 Then
                        Map.Chip(x, y).Through = True
                    Else
                        Map.Chip(x, y).Through = False
                    End If
                    Map.Chip(x, y).Hill = CType(a \ 2, Byte)
                Next x
            Next y

            Map.InitPeople(DataGet(fs))

            For i = 0 To Map.GetPeopleLen() - 1
                ' Each person takes three bytes: a value for SetPeople, then X, then Y. Visual
                ' Basic evaluates arguments left to right, so the two DataGet calls read X before
                ' Y.
                Map.SetPeople(CInt(DataGet(fs)), i)
                Map.SetPeopleLocation(i, DataGet(fs), DataGet(fs))
                ' A chip with a person on it becomes impassable whatever its stored flag says.
                Map.Chip(Map.GetPeople(i).Location.X, Map.GetPeople(i).Location.Y).Through = False

            Next i

            mci.PlayFile(MDLMain.mapdat.GetMidiByMap(MNum), True)

        Finally
            fs.Close()

        End Try

        ' Runs only after the chips and people are complete and the file is closed.
        MDLMain.mapdat.RewriteMapInfoBySwitch(MNum)


    End Sub

    Public Sub ItemLoad()
        Dim f As String
        Dim g As Byte
        Dim fs As System.IO.FileStream

        f = System.Windows.Forms.Application.StartupPath & "\data\item.dat"

        ' Unlike EnemyLoad, a missing file returns quietly and leaves Item as it was.
        If Dir(f) = "" Then Exit Sub

        Try
            fs = New System.IO.FileStream(f, System.IO.FileMode.Open)
            ' Seed and count are handled as in EnemyLoad: the key is stepped once, the count is
            ' read raw, and Item gets count+1 entries.
            g = CType(fs.ReadByte, Byte)
            FRNum = (g * 3) Mod 256

            g = CType(fs.ReadByte, Byte)
            ReDim Item(g)
            For i = 0 To Item.Length - 1
                Dim TMPS As String = ""
                For j = 1 To 8
                    Dim b As Long
                    b = CInt(DataGet(fs)) * 256
                    b = b + DataGet(fs)
                    TMPS = TMPS & ChrW(b)
                Next j
                Item(i).Name = RTrim(TMPS)
                ' The low six bits are Kind, and the top two bits are the high part of a 10-bit
                ' Num. 130 gives Kind 2 and Num 512 plus the next byte.
                g = DataGet(fs)
                Item(i).Kind = CType(g Mod 64, Byte)
                Item(i).Num = (g \ 64) * 256
                Item(i).Num = Item(i).Num + DataGet(fs)
                Item(i).Price = CInt(DataGet(fs)) * 256
                Item(i).Price = Item(i).Price + DataGet(fs)
                TMPS = ""
                ' The comment is twelve two-byte characters decoded like the name, which makes
                ' each record 44 bytes.
                For j = 1 To 12
                    Dim b As Long
                    b = CInt(DataGet(fs)) * 256
                    b = b + DataGet(fs)
                    TMPS = TMPS & ChrW(b)
                Next j
                Item(i).Comment = RTrim(TMPS)
            Next i

        Finally
            fs.Close()
        End Try

    End Sub

    Public Sub MagicLoad()
        Dim f As String
        Dim g As Byte
        Dim fs As System.IO.FileStream

        f = System.Windows.Forms.Application.StartupPath & "\data\magic.dat"

        If Dir(f) = "" Then Exit Sub

        Try
            fs = New System.IO.FileStream(f, System.IO.FileMode.Open)
            g = CType(fs.ReadByte, Byte)
            FRNum = (g * 3) Mod 256

            g = CType(fs.ReadByte, Byte)
            ReDim Magic(g)
            For i = 0 To Magic.Length - 1
                Dim TMPS As String = ""
                For j = 1 To 8
                    Dim b As Long
                    b = CInt(DataGet(fs)) * 256
                    b = b + DataGet(fs)
                    TMPS = TMPS & ChrW(b)
                Next j
                Magic(i).Name = RTrim(TMPS)

                ' Num is 16 bits, high byte first. Each magic record is 20 bytes in all.
                Magic(i).Num = CInt(DataGet(fs)) * 256
                Magic(i).Num = Magic(i).Num + DataGet(fs)
                ' Split as in ItemLoad: the low six bits become the EMAGICKIND value and the top
                ' two bits become Mode.
                g = DataGet(fs)
                Magic(i).Kind = CType(g Mod 64, EMAGICKIND)

                Magic(i).Mode = CType(g \ 64, Byte)
                Magic(i).UseMP = DataGet(fs)


            Next i

        Finally
            fs.Close()
        End Try

    End Sub

    Public Sub LoadMidi()
        Dim p As String

        p = System.Windows.Forms.Application.StartupPath & "\data\"
        ' Registers six tunes from the data folder, each paired with an upper-case name.
        mci.AddFile(p & "field.mid", "FIELD", True, True)
        mci.AddFile(p & "city.mid", "CITY", True, True)
        mci.AddFile(p & "dungeon.mid", "DUNGEON", True, True)
        mci.AddFile(p & "battle.mid", "BATTLE", True, True)
        mci.AddFile(p & "battle_boss.mid", "BATTLE_BOSS", True, True)
        mci.AddFile(p & "battle_final.mid", "BATTLE_FINAL", True, True)

    End Sub
End Module
End Namespace
