' Builds the screens shown in frmMain's status frame (fraStatus) out of an array of labels that
' LLoad throws away and recreates on every call. Each Show routine sets the frame caption, calls
' LLoad for the label count it needs, and fills a left name column and a right value column. It
' highlights row 0 with ChosenColor and records StaMode along with StaCount, ChosenSta and PageNum
' (or MaxPage for paged lists). LLoad must run before any label index is written, and StaCount is
' set first because the label count is derived from it. StatusEvent turns menu choices into these
' screens, or, during a fight, records the acting character's command and calls SFight.
Namespace Rpg
Partial Module mdlStatus
    ''' <summary>
    ''' Rows per page in the item and magic lists, and the capacity of a shop's stock. With 30
    ''' inventory entries, MaxPage = ((30 - 1) \ 14) * 14 = 28, and the caption shows 28 \ 14 + 1 =
    ''' 3 pages.
    ''' </summary>
    Public Const SHOP_ITEM_NUM_MAX As Integer = 14

    ''' <summary>
    ''' Num is the upper bound, so Num + 1 labels result (indices 0 to Num). Every label starts at
    ''' the same spot (8,16) with empty black text, so each caller must reposition and fill the ones
    ''' it uses.
    ''' </summary>
    Public Sub LLoad(ByVal Num As Integer)

        Dim i As Integer

        ' Old labels are detached from the frame and disposed before the array is resized; without
        ' this the previous screen's controls would stay on the frame.
        For i = frmMain.lblStatus.Length - 1 To 0 Step -1

            ' Slots can be Nothing, for example on the first call, so only existing labels are
            ' removed.
            If frmMain.lblStatus(i) Is Nothing = False Then
                frmMain.fraStatus.Controls.Remove(frmMain.lblStatus(i))
                frmMain.lblStatus(i).Dispose()
            End If

        Next

        ' ReDim without Preserve discards the old references, which is safe only because the loop
        ' above already disposed them.
        ReDim frmMain.lblStatus(Num)

        For i = 0 To Num
            frmMain.lblStatus(i) = New Label
            frmMain.lblStatus(i).Font = frmMain.Font
            frmMain.lblStatus(i).BackColor = Color.Transparent
            frmMain.lblStatus(i).ForeColor = Color.FromArgb(0, 0, 0)
            frmMain.lblStatus(i).Text = ""
            frmMain.lblStatus(i).SetBounds(8, 16, 144, 16)
            frmMain.lblStatus(i).TextAlign = ContentAlignment.MiddleLeft
            frmMain.fraStatus.Controls.Add(frmMain.lblStatus(i))
        Next
    End Sub

    ''' <summary>
    ''' Mode chooses the main menu frame or the sub menu frame. Labels are stretched to the new
    ''' frame width only when the width actually changes, so repeated calls with the same width do
    ''' nothing.
    ''' </summary>
    Public Sub MenuWidthSet(ByVal WidthNum As Integer, ByVal Mode As Boolean)
        'modeがtrueならメインメニュー
        Dim I As Integer

        If Mode = True Then
            If frmMain.fraMenu.Width <> WidthNum Then
                frmMain.fraMenu.Width = WidthNum

                For I = 0 To frmMain.lblMenu.Length - 1
                    frmMain.lblMenu(I).Width = frmMain.fraMenu.Width
                Next
            End If
        Else
            If frmMain.fraMenuS.Width <> WidthNum Then
                frmMain.fraMenuS.Width = WidthNum

                For I = 0 To frmMain.lblMenuS.Length - 1
                    frmMain.lblMenuS(I).Width = frmMain.fraMenuS.Width
                Next
            End If
        End If
    End Sub

    Public Function OnOff(ByVal Bool As Boolean) As String
        OnOff = "OFF"
        If Bool = True Then OnOff = "ON"
    End Function

    ''' <summary>
    ''' Lays out 15 save slots. StaCount 15 gives LLoad(29), so 30 labels: 0 to 14 hold slot names
    ''' at x=8 and 15 to 29 hold "has data" or "no data" at x=152 on the same row.
    ''' </summary>
    Public Sub ShowData(ByVal Mode As Boolean)
        'modeがtrueならセーブ、falseでロード
        Dim I As Integer
        Dim DataPath As String

        If Mode Then
            frmMain.fraStatus.Text = "セーブ"
        Else
            frmMain.fraStatus.Text = "ロード"
        End If

        'データ一覧
        StaCount = 15
        LLoad(StaCount * 2 - 1)

        For I = 0 To StaCount - 1
            frmMain.lblStatus(I).Text = "データ" & (I + 1).ToString
            frmMain.lblStatus(I).SetBounds(8, 16 + 16 * I, 144, 16)

            ' Zero-pads the slot index to two digits: I=3 pads with 2 - 1 = 1 zero, giving "03"
            ' and data\d03.dat; I=12 pads with none, giving "12".
            DataPath = New String("0", 2 - Len(CStr(I))) & I.ToString
            DataPath = Application.StartupPath & "\data\d" & DataPath & ".dat"
            ' Dir returns an empty string when the path does not exist, so only the file's
            ' presence is checked and its contents are not read.
            If Dir(DataPath) <> "" Then
                frmMain.lblStatus(I + StaCount).Text = "データあり"
            Else
                frmMain.lblStatus(I + StaCount).Text = "データなし"
            End If
            frmMain.lblStatus(I + StaCount).SetBounds(152, 16 + 16 * I, 144, 16)

            ' Row 0 is highlighted because ChosenSta is reset to 0 below.
            If I = 0 Then
                frmMain.lblStatus(I).BackColor = ColorTranslator.FromWin32(ChosenColor)
                frmMain.lblStatus(I).ForeColor = Color.FromArgb(255, 255, 255)
            End If
            frmMain.lblStatus(I).Visible = True
            frmMain.lblStatus(I + StaCount).Visible = True
        Next

        frmMain.fraStatus.Visible = True
        PageNum = 0
        ChosenSta = 0
        ' StaMode 7 marks the save list and 8 the load list.
        If Mode = True Then
            StaMode = 7
        Else
            StaMode = 8
        End If
    End Sub

    ''' <summary>
    ''' Shows the six equipment slots of hero IndexP. LLoad(17) gives 18 labels: 0 to 5 item names
    ''' at x=72, 6 to 11 slot captions at x=8, and 12 to 17 the item's Num right-aligned at x=200.
    ''' The equip values are 1-based with 0 meaning empty, hence the "- 1" when indexing Item.
    ''' </summary>
    Public Sub ShowEquip(ByVal IndexP As Integer)
        Dim I As Integer

        frmMain.fraStatus.Text = "装備品（" & Heroes.Hero(IndexP).Name & "）"

        StaCount = 6
        LLoad(StaCount * 3 - 1)

        frmMain.lblStatus(6).Text = "武器"
        frmMain.lblStatus(7).Text = "鎧"
        frmMain.lblStatus(8).Text = "兜"
        frmMain.lblStatus(9).Text = "盾"
        frmMain.lblStatus(10).Text = "装飾品"
        frmMain.lblStatus(11).Text = "装飾品"

        '装備品一覧
        For I = 0 To 5
            If Heroes.Hero(IndexP).GetEquipItem(I) = 0 Then
                frmMain.lblStatus(I).Text = "なし"
            Else
                frmMain.lblStatus(I).Text = Item(Heroes.Hero(IndexP).GetEquipItem(I) - 1).Name
            End If
            If I = 0 Then
                frmMain.lblStatus(I).BackColor = ColorTranslator.FromWin32(ChosenColor)
                frmMain.lblStatus(I).ForeColor = Color.FromArgb(255, 255, 255)
            End If
            frmMain.lblStatus(I).SetBounds(72, 16 + 16 * I, 128, 16)
            frmMain.lblStatus(I).Visible = True
        Next

        '装備品説明
        For I = 0 To 5
            frmMain.lblStatus(I + StaCount).SetBounds(8, 16 + 16 * I, 64, 16)
            frmMain.lblStatus(I + StaCount).Visible = True
            If Heroes.Hero(IndexP).GetEquipItem(I) > 0 Then
                frmMain.lblStatus(I + StaCount * 2).Text = Item(Heroes.Hero(IndexP).GetEquipItem(I) - 1).Num
            End If
            frmMain.lblStatus(I + StaCount * 2).SetBounds(200, 16 + 16 * I, 64, 16)
            frmMain.lblStatus(I + StaCount * 2).TextAlign = ContentAlignment.MiddleRight
            frmMain.lblStatus(I + StaCount * 2).Visible = True
        Next

        ' UpdateShowEquip rewrites each slot's name and number. Only slot 0 is passed as chosen,
        ' so lblMain shows the first slot's comment.
        For I = 0 To 5
            UpdateShowEquip(IndexP, CType(I, HeroInfo.EQUIPKIND), I = 0)
        Next

        frmMain.fraStatus.Visible = True
        PageNum = 0
        ChosenSta = 0
        StaMode = 5
    End Sub

    ''' <summary>
    ''' ek is used directly as a label index. Its name label is ek and its number label is ek +
    ''' StaCount * 2; with ek = 2 (the third slot) and StaCount 6 these are labels 2 and 14. This
    ''' only lines up while ShowEquip's layout and StaCount = 6 are in place.
    ''' </summary>
    Public Sub UpdateShowEquip(ByVal indexP As Integer, ByVal ek As HeroInfo.EQUIPKIND, ByVal isChosen As Boolean)
        Dim itemNum As Integer = Heroes.Hero(indexP).GetEquipItem(ek)
        If itemNum > 0 Then
            frmMain.lblStatus(ek).Text = Item(itemNum - 1).Name
            frmMain.lblStatus(ek + StaCount * 2).Text = Item(itemNum - 1).Num
            If isChosen Then
                frmMain.lblMain.Text = "← " & Item(itemNum - 1).Comment & " →"
            End If
        Else
            ' An empty slot also clears the number column, so a removed item leaves no stale
            ' value.
            frmMain.lblStatus(ek).Text = "なし"
            frmMain.lblStatus(ek + StaCount * 2).Text = ""
            If isChosen Then
                frmMain.lblMain.Text = "← →"
            End If
        End If
    End Sub

    ''' <summary>
    ''' IndexS is the inventory index of the first row on the page, not a page number. Mode True
    ''' draws the shop variant with sell prices. Inventory entries index Item directly, with no
    ''' 1-based offset, unlike the equipment slots.
    ''' </summary>
    Public Sub ShowItem(ByVal IndexS As Integer, ByVal Mode As Boolean)
        'modeがTrueなら店
        Dim I As Integer

        If Heroes.HItemLen = 0 Then
            ' MaxPage holds the starting index of the last page, not a page count; an empty
            ' inventory still reports one page.
            MaxPage = 0
        Else
            MaxPage = ((Heroes.HItemLen - 1) \ SHOP_ITEM_NUM_MAX) * SHOP_ITEM_NUM_MAX
        End If

        '場所を示す文字
        If Mode = True Then
            frmMain.fraStatus.Text = "店(現在の所持金" & Heroes.HMoney & "サニー)(" & IndexS \ SHOP_ITEM_NUM_MAX + 1 & "/" & MaxPage \ SHOP_ITEM_NUM_MAX + 1 & ")"
        Else
            frmMain.fraStatus.Text = "アイテム(" & IndexS \ SHOP_ITEM_NUM_MAX + 1 & "/" & MaxPage \ SHOP_ITEM_NUM_MAX + 1 & ")"
        End If

        'アイテム一覧
        StaCount = Heroes.HItemLen - IndexS
        ' Limits rows to what remains from IndexS on, capped at one page. An IndexS past the end
        ' gives 0 and falls through to the empty message.
        If StaCount > SHOP_ITEM_NUM_MAX Then
            StaCount = SHOP_ITEM_NUM_MAX
        ElseIf StaCount <= 0 Then
            StaCount = 0
        End If
        ' For StaCount rows this makes 2 * StaCount + 1 labels. With 5 rows, labels 0 to 4 are
        ' names, 5 is "back" and 6 to 10 are the right column. With 0 rows it still makes label 0
        ' for the message.
        LLoad(StaCount * 2)

        If StaCount > 0 Then
            ChosenSta = 0
            If Mode = True Then
                ' ChosenSta is reset only when there are rows; with an empty list it keeps its old
                ' value.
                frmMain.lblMain.Text = Item(Heroes.HItem(IndexS).Index).Comment & vbCr & vbLf & "(" & Heroes.HItem(IndexS).Num & "個所持)"
            Else
                frmMain.lblMain.Text = Item(Heroes.HItem(IndexS).Index).Comment
            End If

            For I = 0 To StaCount - 1
                frmMain.lblStatus(I).Text = Item(Heroes.HItem(I + IndexS).Index).Name
                frmMain.lblStatus(I).SetBounds(8, 16 + 16 * I, 144, 16)

                If I = 0 Then
                    frmMain.lblStatus(I).BackColor = ColorTranslator.FromWin32(ChosenColor)
                    frmMain.lblStatus(I).ForeColor = Color.FromArgb(255, 255, 255)
                End If
                frmMain.lblStatus(I).Visible = True
            Next
            frmMain.lblStatus(StaCount).Text = "戻る"
            frmMain.lblStatus(StaCount).SetBounds(8, 16 + 16 * StaCount, 144, 16)
            frmMain.lblStatus(StaCount).Visible = True

            'アイテムの個数
            For I = 0 To StaCount - 1
                If Mode = True Then
                    ' The shop shows half of Price truncated by Int, so a price of 15 is listed as
                    ' 7.
                    frmMain.lblStatus(I + StaCount + 1).Text = Int(Item(Heroes.HItem(I + IndexS).Index).Price / 2)
                Else
                    frmMain.lblStatus(I + StaCount + 1).Text = Heroes.HItem(I + IndexS).Num & "個"
                End If
                frmMain.lblStatus(I + StaCount + 1).SetBounds(152, 16 + 16 * I, 112, 16)
                frmMain.lblStatus(I + StaCount + 1).TextAlign = ContentAlignment.MiddleRight
                frmMain.lblStatus(I + StaCount + 1).Visible = True
            Next
        Else
            ' The message label is widened to 256 so it spans both columns.
            frmMain.lblStatus(0).Text = "アイテムがありません"
            frmMain.lblStatus(0).SetBounds(8, 16, 256, 16)
            frmMain.lblStatus(0).Visible = True
        End If

        '戻るがあるのでプラス1
        If StaCount > 0 Then StaCount = StaCount + 1
        frmMain.fraStatus.Visible = True
        ' ShowSell overwrites this with 4 after calling here.
        StaMode = 1
    End Sub

    ''' <summary>
    ''' Same paging and layout as ShowItem, but it lists hero IndexP's spells with their MP cost in
    ''' the right column. HMagic entries index Magic directly.
    ''' </summary>
    Public Sub ShowMagic(ByVal IndexP As Integer, ByVal IndexS As Integer)
        Dim I As Integer

        If Heroes.Hero(IndexP).HMagicLen = 0 Then
            MaxPage = 0
        Else
            MaxPage = ((Heroes.Hero(IndexP).HMagicLen - 1) \ SHOP_ITEM_NUM_MAX) * SHOP_ITEM_NUM_MAX
        End If

        '場所を示す文字
        frmMain.fraStatus.Text = "魔法(" & IndexS \ SHOP_ITEM_NUM_MAX + 1 & "/" & MaxPage \ SHOP_ITEM_NUM_MAX + 1 & ")"

        '魔法一覧
        StaCount = Heroes.Hero(IndexP).HMagicLen - IndexS
        If StaCount > SHOP_ITEM_NUM_MAX Then
            StaCount = SHOP_ITEM_NUM_MAX
        ElseIf StaCount <= 0 Then
            StaCount = 0
        End If
        ' Labels 0 to StaCount-1 are spell names, StaCount is "back", and StaCount+1 onward are MP
        ' costs.
        LLoad(StaCount * 2)

        If StaCount > 0 Then
            ChosenSta = 0

            For I = 0 To StaCount - 1
                frmMain.lblStatus(I).Text = Magic(Heroes.Hero(IndexP).HMagic(IndexS + I)).Name
                frmMain.lblStatus(I).SetBounds(8, 16 + 16 * I, 144, 16)

                If I = 0 Then
                    frmMain.lblStatus(I).BackColor = ColorTranslator.FromWin32(ChosenColor)
                    frmMain.lblStatus(I).ForeColor = Color.FromArgb(255, 255, 255)
                End If
                frmMain.lblStatus(I).Visible = True
            Next
            frmMain.lblStatus(StaCount).Text = "戻る"
            frmMain.lblStatus(StaCount).SetBounds(8, 16 + 16 * StaCount, 144, 16)
            frmMain.lblStatus(StaCount).Visible = True

            '消費MP
            For I = 0 To StaCount - 1
                frmMain.lblStatus(I + StaCount + 1).Text = Magic(Heroes.Hero(IndexP).HMagic(IndexS + I)).UseMP
                frmMain.lblStatus(I + StaCount + 1).SetBounds(152, 16 + 16 * I, 112, 16)
                frmMain.lblStatus(I + StaCount + 1).TextAlign = ContentAlignment.MiddleRight
                frmMain.lblStatus(I + StaCount + 1).Visible = True
            Next
        Else
            frmMain.lblStatus(0).Text = "魔法がありません"
            frmMain.lblStatus(0).SetBounds(8, 16, 256, 16)
            frmMain.lblStatus(0).Visible = True
        End If

        '戻るがあるのでプラス1
        If StaCount > 0 Then StaCount = StaCount + 1
        frmMain.fraStatus.Visible = True
        StaMode = 2
    End Sub

    ''' <summary>
    ''' Three settings. LLoad(5) gives labels 0 to 2 for the current values, placed at half the
    ''' frame width, and labels 3 to 5 for their captions at x=8 on the same rows.
    ''' </summary>
    Public Sub ShowOption()
        Dim I As Integer

        'オプション
        StaCount = 3
        PageNum = 0
        ChosenSta = 0
        LLoad(StaCount * 2 - 1)

        frmMain.fraStatus.Text = "設定"
        frmMain.lblStatus(0).Text = OnOff(SoundBool)
        frmMain.lblStatus(1).Text = OnOff(MidiBool)
        ' SpeedStr returns Nothing for a SpeedNum outside 0 to 2, which leaves this label blank.
        frmMain.lblStatus(2).Text = SpeedStr(SpeedNum)

        'オプション説明
        frmMain.lblStatus(3).Text = "効果音"
        frmMain.lblStatus(4).Text = "音楽"
        frmMain.lblStatus(5).Text = "速さ"

        frmMain.lblStatus(0).BackColor = ColorTranslator.FromWin32(ChosenColor)
        frmMain.lblStatus(0).ForeColor = Color.FromArgb(255, 255, 255)

        For I = 0 To StaCount - 1
            frmMain.lblStatus(I).SetBounds(CInt(frmMain.fraStatus.Width / 2), 16 + 16 * I, 144, 16)
            frmMain.lblStatus(I).Visible = True
            frmMain.lblStatus(I + StaCount).SetBounds(8, 16 + 16 * I, 144, 16)
            frmMain.lblStatus(I + StaCount).Visible = True
        Next

        frmMain.fraStatus.Visible = True
        StaMode = 6
    End Sub

    ''' <summary>
    ''' Draws the inventory page at PageNum in shop mode, so sell prices appear, and then marks the
    ''' screen as the sell list with StaMode 4.
    ''' </summary>
    Public Sub ShowSell(ByVal indexS As Integer)
        ShowItem(PageNum, True)
        StaMode = 4
    End Sub

    ''' <summary>
    ''' IndexS picks one of the hard-coded shops. Its stock is collected in ShopTmp, counted, copied
    ''' into the module-level ShopItem array and drawn as name and price rows plus a final "don't
    ''' buy" row.
    ''' </summary>
    Public Sub ShowShop(ByVal IndexS As Integer)
        Dim I As Integer

        '場所
        frmMain.fraStatus.Text = "店（現在の所持金" & Heroes.HMoney & "サニー）"

        'アイテム一覧
        Dim ShopTmp(SHOP_ITEM_NUM_MAX - 1) As Integer
        ' -1 marks an unused slot, so the first -1 ends the stock list; stock must be filled from
        ' slot 0 with no gaps.
        For I = 0 To SHOP_ITEM_NUM_MAX - 1
            ShopTmp(I) = -1
        Next
        ' Values are 0-based indexes into Item. An IndexS with no Case leaves every slot at -1.
        Select Case IndexS
            Case 0 '武器屋
                ShopTmp(0) = 0 '木剣
                ShopTmp(1) = 1 '布の服
            Case 1 '防具屋（悪党の街）
                ShopTmp(0) = 2 '鉄の服
                ShopTmp(1) = 3 '鉄の盾
                ShopTmp(2) = 4 '鉄の甲
                ShopTmp(3) = 5 '鉄の兜
                ShopTmp(4) = 6 '腕輪
                ShopTmp(5) = 7 '毒消し
            Case 2 '道具屋ユージーヌの街）　目玉商品　旅人の服（ユージーヌ）
                ShopTmp(0) = 0 '木剣
                ShopTmp(1) = 10 '棍棒
                ShopTmp(2) = 1 '布の服
                ShopTmp(3) = 16 '皮の服
                ShopTmp(4) = 18 '皮の兜
            Case 3 '武器屋（スミス）
                ShopTmp(0) = 11 '短剣
                ShopTmp(1) = 12 '銅の剣
                ShopTmp(2) = 13 '鋼の剣
                ShopTmp(3) = 14 '竜殺しの剣
                ShopTmp(4) = 6 '腕輪
                ShopTmp(5) = 7 '毒消し
            Case 4 '道具屋（原始の街）
                ShopTmp(0) = 0 '木剣
                ShopTmp(1) = 10 '棍棒
                ShopTmp(2) = 1 '布の服
                ShopTmp(3) = 16 '皮の服
                ShopTmp(4) = 18 '皮の兜
                ShopTmp(5) = 24 '赤い石
            Case 5 '雑貨屋（サニー・スタジアム）
                ShopTmp(0) = 19 '矢
                ShopTmp(1) = 20 '魔法の矢
                ShopTmp(2) = 21 '呪いの矢
                ShopTmp(3) = 22 '弱体の矢
                ShopTmp(4) = 23 '停滞の矢
                ShopTmp(5) = 7 '毒消し
            Case 6 '武器（4章）
                ShopTmp(0) = 25 'フェルナンド
            Case 7 '防具（4章）
                ShopTmp(0) = 27 '見えない帽子
                ShopTmp(1) = 28 '見えない服
                ShopTmp(2) = 29 '見えない盾
                ShopTmp(3) = 23 '金剛の腕輪
            Case 8 '装飾（4章）
                ShopTmp(0) = 31 'アーウェン・リング
            Case 9 '雑貨（4章）
                ShopTmp(0) = 26 'サニーシェード
                ShopTmp(1) = 30 'スティックドーナツ
            Case 10 '恋人の街
                ShopTmp(0) = 34 '帽子
            Case 11 '悪党の街（4章）
                ShopTmp(0) = 0 '木剣
                ShopTmp(1) = 10 '棍棒
                ShopTmp(2) = 1 '布の服
                ShopTmp(3) = 44 'シャツ
                ShopTmp(4) = 16 '皮の服
                ShopTmp(5) = 18 '皮の兜
                ShopTmp(6) = 24 '赤い石
                ShopTmp(7) = 31 'アーウェン・リング
            Case 12 '原始の街（4章）
                ShopTmp(0) = 37 '石槍
                ShopTmp(1) = 38 '石の剣
                ShopTmp(2) = 39 '石の服
                ShopTmp(3) = 40 '石の兜
                ShopTmp(4) = 42 'かばん
            Case 13 '道具屋（4章）
                ShopTmp(0) = 10 '棍棒
                ShopTmp(1) = 44 'シャツ
                ShopTmp(2) = 16 '皮の服
                ShopTmp(3) = 18 '皮の兜
                ShopTmp(4) = 24 '赤い石
                ShopTmp(5) = 31 'アーウェン・リング

            Case 14 '武器
                ShopTmp(0) = 49 '鉄の剣
                ShopTmp(1) = 50 'ブロードソード
                ShopTmp(2) = 51 'ダマスカス
                ShopTmp(3) = 52 '細い杖
                ShopTmp(4) = 53 '木の杖
            Case 15 '道具屋（5章）
                ShopTmp(0) = 10 '棍棒
                ShopTmp(1) = 44 'シャツ
                ShopTmp(2) = 16 '皮の服
                ShopTmp(3) = 18 '皮の兜
                ShopTmp(4) = 24 '赤い石
                ShopTmp(5) = 31 'アーウェン・リング
            Case 16 '防具
                ShopTmp(0) = 49 '鉄の剣
                ShopTmp(1) = 50 'ブロードソード
                ShopTmp(2) = 51 'ダマスカス
                ShopTmp(3) = 52 '細い杖
                ShopTmp(4) = 53 '木の杖
            Case 17 '装飾
                ShopTmp(0) = 68 '炎の指輪
                ShopTmp(1) = 69 '補助の指輪
                ShopTmp(2) = 16 '皮の服
                ShopTmp(3) = 18 '皮の兜
                ShopTmp(4) = 24 '赤い石
                ShopTmp(5) = 31 'アーウェン・リング
            Case 18 '見えない鎧
                ShopTmp(0) = 63 '見えない帽子
                ShopTmp(1) = 64 '見えない服
                ShopTmp(2) = 65 '見えない盾
                ShopTmp(3) = 66 '吸血の鎧
                ShopTmp(4) = 67 '愛の鎧
        End Select
        'ShopItem数
        For I = 0 To SHOP_ITEM_NUM_MAX - 1
            If ShopTmp(I) < 0 Then
                ShopItemNum = I
                Exit For
            End If
            If I = SHOP_ITEM_NUM_MAX - 1 Then ShopItemNum = SHOP_ITEM_NUM_MAX
        Next
        ReDim ShopItem(ShopItemNum - 1)
        For I = 0 To ShopItemNum - 1
            ShopItem(I) = ShopTmp(I)
        Next
        ' With 6 items: labels 0 to 5 are names, 6 is "don't buy" and 7 to 12 are prices.
        LLoad(ShopItemNum * 2)

        For I = 0 To UBound(ShopItem)
            frmMain.lblStatus(I).Text = Item(ShopItem(I)).Name
            frmMain.lblStatus(I).SetBounds(8, 16 + 16 * I, 144, 16)

            If I = 0 Then
                frmMain.lblStatus(I).BackColor = ColorTranslator.FromWin32(ChosenColor)
                frmMain.lblStatus(I).ForeColor = Color.FromArgb(255, 255, 255)
            End If
            frmMain.lblStatus(I).Visible = True
        Next
        frmMain.lblStatus(ShopItemNum).Text = "買わない"
        frmMain.lblStatus(ShopItemNum).SetBounds(8, 16 + 16 * ShopItemNum, 144, 16)
        frmMain.lblStatus(ShopItemNum).Visible = True

        '値段
        For I = 0 To UBound(ShopItem)
            frmMain.lblStatus(I + ShopItemNum + 1).Text = Item(ShopItem(I)).Price
            frmMain.lblStatus(I + ShopItemNum + 1).SetBounds(152, 16 + 16 * I, 112, 16)
            frmMain.lblStatus(I + ShopItemNum + 1).TextAlign = ContentAlignment.MiddleRight
            frmMain.lblStatus(I + ShopItemNum + 1).Visible = True
        Next
        frmMain.fraStatus.Visible = True
        ' StaCount includes the "don't buy" row, so the cursor can reach it.
        StaCount = ShopItemNum + 1
        PageNum = 0
        ChosenSta = 0
        PChosenSta = 0

        '購入しようとしてるアイテムの説明
        frmMain.lblMain.Text = Item(ShopItem(0)).Comment & vbCr & vbLf & "(" & Heroes.CountHItem(ShopItem(0)) & "個所持)"

        StaMode = 3
    End Sub

    ''' <summary>
    ''' Shows hero IndexP's stats in 21 labels (LLoad(20)). Indices 2, 3, 9, 12 and 19 are never
    ''' filled and act as blank spacers. This screen does not set StaMode or StaCount.
    ''' </summary>
    Public Sub ShowStatus(ByVal IndexP As Integer)
        Dim I As Integer

        frmMain.fraStatus.Text = Heroes.Hero(IndexP).Name & "(レベル " & Heroes.Hero(IndexP).Level & ")"
        LLoad(20)

        frmMain.lblStatus(0).Text = "経験値 " & Heroes.Hero(IndexP).Exp
        ' Experience still needed = LVExp for the next level minus current Exp.
        frmMain.lblStatus(1).Text = "あと" & herodat.LVExp(Heroes.Hero(IndexP).Ref, Heroes.Hero(IndexP).Level + 1) - Heroes.Hero(IndexP).Exp


        frmMain.lblStatus(4).Text = "体力 " & Heroes.Hero(IndexP).HP & " / " & Heroes.Hero(IndexP).MHP
        frmMain.lblStatus(5).Text = "魔力 " & Heroes.Hero(IndexP).MP & " / " & Heroes.Hero(IndexP).MMP
        frmMain.lblStatus(6).Text = "攻撃 " & Heroes.Hero(IndexP).Str & " + " & Heroes.Hero(IndexP).EStr

        frmMain.lblStatus(7).Text = "防御 " & Heroes.Hero(IndexP).Def & " + " & Heroes.Hero(IndexP).EDef
        frmMain.lblStatus(8).Text = "素早 " & Heroes.Hero(IndexP).Fast & " + " & Heroes.Hero(IndexP).EFast

        frmMain.lblStatus(10).Text = "魔攻 " & Heroes.Hero(IndexP).MStr & " + " & Heroes.Hero(IndexP).EMStr
        frmMain.lblStatus(11).Text = "魔防 " & Heroes.Hero(IndexP).MDef & " + " & Heroes.Hero(IndexP).EMDef


        ' Equipment fields are 1-based, with 0 meaning nothing equipped.
        If Heroes.Hero(IndexP).IArm = 0 Then
            frmMain.lblStatus(13).Text = "武器 なし"
        Else
            frmMain.lblStatus(13).Text = "武器 " & Item(Heroes.Hero(IndexP).IArm - 1).Name
        End If
        If Heroes.Hero(IndexP).IArmor = 0 Then
            frmMain.lblStatus(14).Text = "鎧 なし"
        Else
            frmMain.lblStatus(14).Text = "鎧 " & Item(Heroes.Hero(IndexP).IArmor - 1).Name
        End If
        If Heroes.Hero(IndexP).IHelmet = 0 Then
            frmMain.lblStatus(15).Text = "兜 なし"
        Else
            frmMain.lblStatus(15).Text = "兜 " & Item(Heroes.Hero(IndexP).IHelmet - 1).Name
        End If
        If Heroes.Hero(IndexP).IShield = 0 Then
            frmMain.lblStatus(16).Text = "盾 なし"
        Else
            frmMain.lblStatus(16).Text = "盾 " & Item(Heroes.Hero(IndexP).IShield - 1).Name
        End If
        If Heroes.Hero(IndexP).IOrnament1 = 0 Then
            frmMain.lblStatus(17).Text = "装飾品 なし"
        Else
            frmMain.lblStatus(17).Text = "装飾品 " & Item(Heroes.Hero(IndexP).IOrnament1 - 1).Name
        End If
        If Heroes.Hero(IndexP).IOrnament2 = 0 Then
            frmMain.lblStatus(18).Text = "装飾品 なし"
        Else
            frmMain.lblStatus(18).Text = "装飾品 " & Item(Heroes.Hero(IndexP).IOrnament2 - 1).Name
        End If

        frmMain.lblStatus(20).Text = "金 " & Heroes.HMoney & " サニー"

        ' Labels below 12 sit in two 128-wide columns: x = 8 + 128 * (I Mod 2), y = 16 + 16 * (I \
        ' 2), so I=5 lands at (136, 48). From 12 on there is one full-width row each at y = 16 +
        ' 16 * (I - 6), so I=12 sits at y=112, directly below I=10 and 11 at y=96.
        For I = 0 To frmMain.lblStatus.Length - 1
            If I >= 12 Then
                frmMain.lblStatus(I).SetBounds(8, 16 + 16 * (I - 6), 256, 16)
            Else
                frmMain.lblStatus(I).SetBounds(8 + 128 * (I Mod 2), 16 + 16 * (I \ 2), 128, 16)
            End If
            frmMain.lblStatus(I).Visible = True
        Next

        frmMain.fraStatus.Visible = True
    End Sub

    ''' <summary>
    ''' Converts the speed setting to the main timer's interval in milliseconds; a faster setting
    ''' means a shorter interval, so 0 becomes 150, 1 becomes 100 and 2 becomes 50.
    ''' </summary>
    Public Sub SpeedSet()
        Dim Speed As Integer

        Select Case SpeedNum
            Case 0
                Speed = 150
            Case 1
                Speed = 100
            Case 2
                Speed = 50
        End Select

        frmMain.tmrMain.Interval = Speed
    End Sub

    Public Function SpeedStr(ByVal Num As Integer) As String
        Select Case Num
            Case 0
                SpeedStr = "遅い"
            Case 1
                SpeedStr = "普通"
            Case 2
                SpeedStr = "速い"
        End Select
    End Function

    ''' <summary>
    ''' MenuNum1 is the main menu row. MenuNum2 is the second choice: an enemy in a fight, a hero
    ''' index for the status, magic and equipment screens, or a row of the system submenu.
    ''' </summary>
    Public Sub StatusEvent(ByVal MenuNum1 As Integer, ByVal MenuNum2 As Integer)
        '第1選択があってからのみここにくる
        If FightBool Then
            ' Records which character is acting, using TurnIndex.
            MChosen(1) = TurnIndex
            Select Case MenuNum1
                Case 0
                    FightChara(TurnIndex).Action.Act = FightInfo.FIGHT_ACT.Attack
                    ' The target is offset by Heroes.HeroLen, so enemy targets are numbered after
                    ' all heroes.
                    FightChara(TurnIndex).Action.Obj = GetChosenEnemy(MenuNum2) + Heroes.HeroLen
                    ' Commands that end the turn reset the menu, set EveAgain and call SFight.
                    ' Item and magic instead open a list for the acting character.
                    MenuReset(True)
                    EveAgain = True
                    SFight()
                Case 1
                    PageNum = 0
                    ShowItem(PageNum, False)
                Case 2
                    PageNum = 0
                    ShowMagic(TurnIndex, PageNum)
                Case 3 '防御と待機
                    FightChara(TurnIndex).Action.Act = FightInfo.FIGHT_ACT.Wait
                    MenuReset(True)
                    EveAgain = True
                    SFight()
                Case 4 '逃げる
                    FightChara(TurnIndex).Action.Act = FightInfo.FIGHT_ACT.Escape
                    MenuReset(True)
                    EveAgain = True
                    SFight()
            End Select
        Else
        Select Case MenuNum1
            Case 0 'ステータス
                ShowStatus(MenuNum2)
            Case 1 'アイテム
                PageNum = 0
                ShowItem(PageNum, False)
            Case 2 '魔法
                PageNum = 0
                ShowMagic(MenuNum2, PageNum)
            Case 3 '装備
                ShowEquip(MenuNum2)
            Case 4
                Select Case MenuNum2
                    Case 0 'セーブ
                        ShowData(True)
                    Case 1 'ロード
                        ' Load goes through ResetGame rather than ShowData(False), so the load
                        ' slot list from ShowData is not opened here.
                        ResetGame()
                    Case 2 '設定
                        ShowOption()
                    Case 3 'やめる
                        frmMain.Close()
                End Select
        End Select
        End If
    End Sub
End Module
End Namespace
