' Holds the global state the whole game shares: the forms and data objects, the flags and counters
' that drive events, fights, menus and messages, the names used in dialogue, enumerations, record
' structures and the sound API declaration. The event dispatcher reads and writes these fields
' directly, and ResetGame puts most of them back to their starting values, so a new field that
' must start fresh on a new game also needs resetting there. Main runs the opening dialog, then
' the main form, and afterwards releases whichever graphics, sound and sprite objects exist.
Namespace Rpg
Module mdlMain

    Public frmMain As clsfrmMain    'メインフォーム
    Public frmO As frmOpen

    Public shd As clsShadow             '背景用のスプライト

    Public herodat As HeroData          '主人公データ
    Public mapdat As MapData            'マップデータ
    Public enemydat As EnemyData        '敵キャラデータ
    ''' <summary>
    ''' ResetGame indexes this with 0 to 3 and sets each entry to False, so it must accept those
    ''' four indices.
    ''' </summary>
    Public heroespanel As HeroesPanelInfo   '主人公達表示情報
    Public gra As GraphicsInfo          'マップや移動キャラ用の画像
    Public mci As mciInfo               'mci関連

#Region " 変数 "

    Public Heroes As HeroesInfo         '主人公達情報
    Public Chosen As Integer            '選択された人
    Public ChosenS As Integer           '複数選択だった場合の各足す用
    Public ChosenSta As Integer         '状態選択だった場合の（実際には異なる）選択None=0,R1 L1=2,1R 2L=3
    Public PChosenSta As Integer
    Public Critical As Boolean          'クリチカルサインを送る
    Public DmgKind As FightInfo.STATUSKIND     'ダメージの種類

    ''' <summary>
    ''' Set while an event script is rerun from the top to resume after a pause; MapEvent then reads
    ''' the place back from PlaceStr instead of taking a new one, and clears this flag at the end of
    ''' the run.
    ''' </summary>
    Public EveAgain As Boolean          'イベントを再起する
    Public EveMagic As Integer          '特殊魔法用
    ''' <summary>
    ''' Chooses what MapEvent reruns: 1 an item script using EveItem, 2 a spell script using
    ''' EveMagic, 3 a fight, and any other value the event of the place.
    ''' </summary>
    Public EveMode As Integer
    Public EveNum As Integer            'イベント番号
    ''' <summary>
    ''' MapEvent sets this to 0 at the start of every run, so a script counts its steps from the top
    ''' each time it is rerun.
    ''' </summary>
    Public EveCount As Integer
    Public EveItem As Integer           '特殊アイテム使用用
    Public EveRes As Boolean            'リセット命令
    ''' <summary>
    ''' While this is nonzero at the end of a run, MapEvent leaves MapOver set; a rerun clears it
    ''' back to 0.
    ''' </summary>
    Public EveWait As Integer           '描画待機（EMANI）
    Public EveWait2 As Integer          '描画待機（EFANI）
    Public FChara() As FightInfo        '戦闘中主人公データ
    Public FEnemy() As FightInfo        '戦闘中敵データ
    Public FEnemyNum As Integer
    Public FightBool As Boolean         '戦闘中かどうかを表す
    Public FightIndex As Integer        '戦闘中選択中のキャラクタ
    Public FPartyNum As Integer         '戦闘中パーティ数
    Public FPlace() As TFightPlace      '戦闘中キャラの位置
    Public FShad As TFightPlace         '影の位置
    Public FTurn() As Integer           '戦闘中ターン
    Public GExp As Integer              '獲得経験値
    Public GMoney As Integer            '獲得金

    Public Item() As TItem              'アイテムデータ
    Public KeyNum As Integer            '再生中か一時停止中か
    Public KeyNumB As Integer
    Public MAniCNum As Integer          '変化数
    Public Magic() As TMagic            '魔法データ
    Public Map As MapInfo               'マップの特徴を記録
    ''' <summary>
    ''' While set, the next MapEvent run leaves the map through LeaveMap instead of running the
    ''' place event; it is cleared once a run ends with EveWait at 0.
    ''' </summary>
    Public MapOver As Boolean           'バッファをオーバーするかどうか
    Public MaxPage As Integer           'メニューの最大ページ

    Public MidiBool As Boolean          'ミディ再生中 True=OFF Fulse=ON
    Public Mnu() As TMenu               'メニュー記録
    Public MnuNum As Integer            'メニュー数
    Public MsgCount As Integer          '一度に表示できるメッセージの数
    Public MsgStr As String             '会話中継続のために一度逃がしておく
    Public NMsgErs As Boolean           'メッセージ消さないでおく
    Public NPlayer As Boolean           'プレイヤー操作を受け付けない
    Public NRndDmg As Boolean           'ランダムダメージが起こらない
    Public PageNum As Integer           'メニューのページ数
    ''' <summary>
    ''' Only a fresh MapEvent run whose coordinates match this X and Y may start a random fight.
    ''' ResetGame replaces it with a default TPlace, so all four fields start at 0.
    ''' </summary>
    Public PPlace As TPlace
    ''' <summary>
    ''' MapEvent stores the running event's place here as TwoHex(m) &amp; TwoHex(x) &amp; TwoHex(y),
    ''' and a rerun reads the three values back with Mid at positions 1, 3 and 5, each two
    ''' characters long.
    ''' </summary>
    Public PlaceStr As String           '地名表示（データ記録）

    Public SoundBool As Boolean         'サウンド再生中 True=OFF Fulse=ON
    Public ShopIndex As Integer         'ショップの選択インデックス
    Public ShopItem() As Integer
    Public ShopItemNum As Integer
    Public SpeedNum As Integer          'ゲームスピード

    'サニー三世,女王キャサリン
    Public Const Chara1 As String = "セウディ"
    Public Const Chara2 As String = "カマラ"
    Public Const Chara3 As String = "タニーナ"
    Public Const Chara4 As String = "カリオ"
    Public Const Country As String = "サニー帝国"
    Public Const CountryByEnemy As String = "惑星No.25"
    Public Const King As String = "サニー三世"
    Public Const StoryEnemy As String = "シェデー"
    Public Const StoryEnemyLast As String = "デズムル"
    Public Const Inn As String = "サニー・イン"
    Public Const InnEnemy As String = "デズムル・イン"
    Public Const Sell As String = "サニーリサイクルショップ"
    Public Const City1 As String = "西サニー"
    Public Const City2 As String = "ブレイズ"
    Public Const City3 As String = "グレア"
    Public Const City4 As String = "中央サニー"
    Public Const City5 As String = "中央シェデー"
    Public Const City6 As String = "トロピル"
    Public Const City7 As String = "サンダス"
    Public Const City8 As String = "砂漠の隠れ家"
    Public Const City9 As String = "登山者の小屋"
    Public Const City10 As String = "スノル"
    Public Const City11 As String = "ノザム"
    Public Const City12 As String = "デズミナ"
    Public Const Dungeon1 As String = "スライムの森"
    Public Const Dungeon2 As String = "サニロ山"
    Public Const Dungeon3 As String = "北限の塔"
    Public Const Dungeon4 As String = "デズムル城"
    Public Const MoneyUnit As String = "サニー"
    Public Const MoneyUnitEnemy As String = "デーズー"

    Public Const ChosenColor As Integer = 128
    Public Const NotChosenColor As Integer = 12648447

    '通し番号1〜13
    '炎の目・寒霜の目・雷撃の目・風雷の目・シェデー像・デズムル像・
    '北限の塔「塔の鍵」1・北限の塔「塔の鍵」2・北限の塔「塔の鍵」3・デズムル城の鍵・
    'デズムル城の金の鍵・
    'デズムル城の王座の間の鍵・デズムル城「砲台の鍵」
    '14〜17 4人のアイテム
    '18〜
    Public Const ItemC As Integer = 14              '主人公の特徴にアイテムは関係ない

    ''' <summary>
    ''' WNUM_L plus WNUM_R is 144 + 112 = 256, and WNUM_EL, WNUM_EC and WNUM_ER add to 64 + 128 + 64
    ''' = 256, both equal to WNUM_ALL; changing one member of a group breaks that equality.
    ''' </summary>
    Public Const WNUM_ALL As Integer = 256
    Public Const WNUM_S As Integer = 128
    Public Const WNUM_L As Integer = 144
    Public Const WNUM_R As Integer = 112
    Public Const WNUM_EL As Integer = 64
    Public Const WNUM_EC As Integer = 128
    Public Const WNUM_ER As Integer = 64
    Public Const HNUM As Integer = 16
    Public Const MARGIN_X_STATUS As Integer = 8
    Public Const MARGIN_Y_STATUS As Integer = 16


    '魔法データ-----------------------------------
    '攻撃魔法の種類(0〜7)
    '回復魔法の種類(8)
    '状態回復魔法の種類(9〜13)
    '状態変化魔法の種類(14〜20)
    'サポート魔法の種類(21〜23)
    '逃げる魔法(24)
    'テレポート(25)
    'その他(26〜40)


#End Region
#Region " 列挙型 "

    Public Enum ATTACK_STYLE
        PUNCH = 0
        SWORD = 1
    End Enum

    ''' <summary>
    ''' TItem.Kind: the equipment kinds follow the equipment slots (武器 0, 鎧 1, 兜 2, 盾 3, 装飾品 4);
    ''' 5 and 6 heal HP and MP. Kind 8, read as a number, cures an ailment.
    ''' </summary>
    Public Enum ITEMKIND
        WEAPON = 0
        PROTECTOR = 1
        ACCESSORY1 = 2
        SHIELD = 3
        ACCESSORY2 = 4
        RECOVER_HP = 5
        RECOVER_SP = 6
    End Enum


    Public Enum EFANI
        NONE = 0
        ZOOM_UP           'ズームアップ
        UPPER_ANGLE       '上からの視点
        LOWER_ANGLE       '下からの視点
        MOVE_CHARA        '攻撃される主人公を表示
        NUMBER            'ダメージの数字を表示
        ATTACK            '攻撃する主人公を表示
        ESCAPE            '逃げる
        DYING_ENEMY       '死問う
        WAIT              '待機
        MAGIC             '魔法
    End Enum

    Public Enum EMAGICKIND
        ATK_FIRE = 0    '攻撃系統
        ATK_ICE
        ATK_THUNDER
        ATK_WIND
        RECOVER         '回復
        STA_POISON      '毒
        STA_PARALYSIS   '麻痺
        STA_CONFUSION   '混乱
        STA_STOP        '停止
        STA_DEATH       '死
        SDN_STR         '強さspade down
        SDN_DEF         '防御spade down
        SDN_FAST        '特殊spade down
        SDN_MSTR
        SDN_MDEF
        SUP_STR         '強さspade up
        SUP_DEF
        SUP_FAST
        SUP_MSTR
        SUP_MDEF
        ESCAPE          '逃げる
        TELEPORT
        OTHER           'その他
    End Enum

    Public Enum EMANI
        NONE = 0
        GRIND                   '戦い
        CHECK                   '調べる
        DAMAGE                  'ダメージ
        APPEAR                  '出現
        FALLING                 '落下
        EXTEND                  '広がる
        WAIT
        LIGHT
        DARK
        RANDOMCOLOR
    End Enum

#End Region
#Region " 構造体 "

    ''' <summary>場所情報</summary>
    Public Structure TPlace
        ''' <summary>
        ''' These are Byte fields, so each value must lie between 0 and 255.
        ''' </summary>
        Public M As Byte    'マップ
        Public X As Byte    'X地点
        Public Y As Byte    'Y地点
        Public Drc As Byte  'Drction

        ''' <summary>上下左右逆に</summary>
        Public Sub ReverseDrc()
            ' Even directions go up by one and odd ones down by one, pairing 0 with 1 and 2 with
            ' 3: Drc 2 gives 2 - (0 - 1) = 3, and Drc 3 gives 3 - (2 - 1) = 2. Reversing is only
            ' correct where opposite directions are numbered as such even-odd pairs.
            Drc = Drc - (((Drc Mod 2) * 2) - 1)
        End Sub

    End Structure

    ''' <summary>戦闘中場所情報</summary>
    Public Structure TFightPlace
        Public Left As Integer  '位置X
        Public Top As Integer   '位置Y
    End Structure
    ''' <summary>インデックスと数</summary>
    Public Structure TIndexNum
        Public Index As Integer
        Public Num As Integer
    End Structure

    ''' <summary>アイテムの構造体</summary>
    Public Structure TItem
        Public Name As String       '名前
        Public Kind As Byte         '種類
        Public Num As Integer       '数
        Public Price As Integer     '価格
        Public Comment As String    'コメント
    End Structure


    ''' <summary>魔法の構造体</summary>
    Public Structure TMagic
        Public Name As String       '名前
        Public Kind As EMAGICKIND   '種類
        Public Num As Integer       '数
        Public Mode As Byte         '使える状態
        Public UseMP As Byte        '使ったときのMP
    End Structure

    ''' <summary>メニュー情報</summary>
    Public Structure TMenu
        Public MItem() As String    'メニュー内テキスト
        Public MItemNum As Integer  'メニュー数
        Public Width As Integer     '幅
        Public Bottom As Integer    '最後の座標
        Public MChosen As Integer   '選択されてるもの
    End Structure

#End Region
#Region " API 定数 "

    ''' <summary>
    ''' Declares the Win32 PlaySound function; the ANSI entry point is named through Alias, so the
    ''' sound name goes in as a byte array that the caller must encode and end with a zero byte.
    ''' </summary>
    Public Declare Auto Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (
      ByVal pszSound As Byte(),
      ByVal hmod As IntPtr,
      ByVal fdwSound As PlaySoundFlags) As Boolean

    ''' <summary>
    ''' The values are the Win32 SND_ flag values and combine with Or; SND_ALIAS_ID already contains
    ''' the SND_ALIAS bit, and SND_RESOURCE contains the SND_MEMORY bit.
    ''' </summary>
    <Flags()>
    Public Enum PlaySoundFlags
        SND_SYNC = &H0
        SND_ASYNC = &H1
        SND_NODEFAULT = &H2
        SND_MEMORY = &H4
        SND_LOOP = &H8
        SND_NOSTOP = &H10
        SND_NOWAIT = &H2000
        SND_ALIAS = &H10000
        SND_ALIAS_ID = &H110000
        SND_FILENAME = &H20000
        SND_RESOURCE = &H40004
        SND_PURGE = &H40
        SND_APPLICATION = &H80
    End Enum

#End Region
#Region " 定数 "

    'リセットを扱う定数
    Public Const StartMsg As String = "ゲームを最初から始めるか途中から始めるか選んで下さい。"

    '戦いの定数
    Public Const FightP As Integer = 20     'ワープゲージｶｳﾝﾄの法則
    Public Const FAniCNum As Integer = 5    '変化数

    Public Const NonDrc As Integer = 10     '戦闘中以外の定数

    Public Const MHeight As Integer = 16    '、Mnu内のチェックボックス

    Public Const CharaDM As Integer = 10    'キャラ数
    Public Const MENUS_LEN_MAX As Integer = 14  'メニュー長さ
    ''' <summary>
    ''' ResetGame redims Switch and SwitchB with these sizes, which clears them and keeps indices 0
    ''' to size - 1 valid; the event scripts raise Switch(1) to 3 and then 4 as the story advances
    ''' and use SwitchB entries 4 to 6 for companions.
    ''' </summary>
    Public Const SWITCH_LEN_MAX As Integer = 64
    Public Const SWITCHB_LEN_MAX As Integer = 512

    Public Const FILE_MAPCHIP As String = "mapchip.bmp"
    Public Const FILE_PBASE As String = "pbase.bmp"
    Public Const FILE_ENEMY As String = "enemy.bmp"
    Public Const FILE_FANI As String = "ani.bmp"

    ''' <summary>
    ''' Standard GDI raster operation codes: SRCCOPY copies the source, SRCPAINT ORs it with the
    ''' destination, SRCAND ANDs it, and DSTINVERT inverts the destination.
    ''' </summary>
    Public Const SRCCOPY As Integer = &HCC0020
    Public Const SRCPAINT As Integer = &HEE0086
    Public Const SRCAND As Integer = &H8800C6
    Public Const DSTINVERT As Integer = &H550009

#End Region
#Region " 配列 "

    ''' <summary>
    ''' Visual Basic array bounds are upper limits, so each array here has one more entry than the
    ''' number shown: ActIndex and EveBack hold 4 entries, and EveStack and the FAni arrays hold 2.
    ''' </summary>
    Public ActIndex(3) As Object
    Public EveBack(3) As Integer        'イベント開始時内容記録
    Public EveStack(1) As Integer       'イベントスタック
    Public FAniH(1), FAniW(1) As Integer
    Public FAniX(1), FAniY(1) As Integer
    ''' <summary>
    ''' Holds three entries; outside a fight, MapEvent passes MChosen(1) as the first argument to
    ''' MagicEvent.
    ''' </summary>
    Public MChosen(2) As Integer        '選択された魔法
    ''' <summary>
    ''' 14 entries, one per menu row.
    ''' </summary>
    Public MenuSData(MENUS_LEN_MAX - 1) As Integer
    ''' <summary>
    ''' An upper bound of -1 makes an empty array. ResetGame and each fresh MapEvent run reset it
    ''' this way so no party choice carries over, while a rerun leaves it as it was.
    ''' </summary>
    Public PChosen(-1) As Integer       'パーティの選択（全体メニュー用）
    ''' <summary>
    ''' 64 entries.
    ''' </summary>
    Public Switch(SWITCH_LEN_MAX - 1) As Byte           'イベントスイッチ
    ''' <summary>
    ''' 512 entries.
    ''' </summary>
    Public SwitchB(SWITCHB_LEN_MAX - 1) As Boolean      'イベントスイッチB

#End Region
#Region " bool, else "

    Public ActBool As Boolean
    Public ActIndexNum As Object
    Public EFightBool As Boolean
    Public Enemy() As EnemyInfo
    Public FAni As EFANI
    Public FAniCount As Integer
    Public FraMode As Boolean
    Public FRNum As Integer
    Public MAni As EMANI
    Public MAniCount As Integer
    Public StaCount As Integer
    Public StaMode As Integer
    Public StepNum As Integer
    Public StepCount As Integer
    Public TurnIndex As Integer
    Public VAngle As Integer

#End Region

    ''' <summary>
    ''' Windows Forms dialogs need the single-threaded apartment.
    ''' </summary>
    <STAThread()>
    Public Sub Main()
        frmO = New frmOpen
        frmO.ShowDialog()
        ' Main does not create the main form, so frmMain must already be assigned when the opening
        ' dialog closes; ShowDialog blocks until the main form is closed.
        frmMain.ShowDialog()

        ' Each of the three objects is disposed only if it was assigned, so the program can end
        ' before any of them exist.
        If mci IsNot Nothing Then mci.Dispose()
        If gra IsNot Nothing Then gra.Dispose()
        If shd IsNot Nothing Then shd.Dispose()

    End Sub


End Module
End Namespace
