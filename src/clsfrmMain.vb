' Runs a tile-map role-playing game inside this form: a 100 ms timer types out messages, plays map
' and battle animations and moves the player, while KeyDown routes each key according to the
' current screen state. Shared fields decide which branch a key or tick takes: EveNum (message
' state), MnuNum (menu depth), fraStatus.Visible with StaMode (list screen), FraMode (field menu
' versus event menu) and FightBool (battle). Keys record a direction in KeyNum and KeyNumB, and
' the timer turns that into one step per tick through PlaceMove. An animation starts when MAni or
' FAni is set. Its first tick only sets the frame count via MAniSet or FAniSet, later ticks draw
' and count down, and at zero the game resumes through MapEvent, StartFight or SFight. Load
' creates the drawing bitmap before starting the timer and loads data before ResetGame.
Option Strict Off
Option Explicit On
Namespace Rpg
Public Class clsfrmMain

	''' <summary>
	''' These arrays start empty (upper bound -1). InitializeForm replaces each one with a one-label
	''' array, and the menus index them by MChosen and ChosenSta.
	''' </summary>
	Public lblStatus(-1) As System.Windows.Forms.Label
	Public lblMenu(-1) As System.Windows.Forms.Label
	Public lblMenuS(-1) As System.Windows.Forms.Label
	Public tmrMain As System.Windows.Forms.Timer

	''' <summary>
	''' InitializeComponent must run first so that fraMenu and fraMenuS exist before InitializeForm
	''' adds labels to them.
	''' </summary>
	Public Sub New()
		MyBase.New()

		'この呼び出しは、Windows フォーム デザイナで必要です。
		InitializeComponent()
		'InitializeComponent() 呼び出しの後で初期化を追加してください。
		InitializeForm()
	End Sub

	''' <summary>
	''' Builds label 0 of each array as a template. The two menu labels are placed at the top-left
	''' of their frames, but lblStatus(0) is not added to any container here.
	''' </summary>
	Sub InitializeForm()
		';ステータス
		lblStatus = New System.Windows.Forms.Label() {New System.Windows.Forms.Label}
		lblStatus(0).Size = New System.Drawing.Size(128, 16)
		lblStatus(0).TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		';メニュー
		lblMenu = New System.Windows.Forms.Label() {New System.Windows.Forms.Label}
		lblMenu(0).Size = New System.Drawing.Size(96, 16)
		lblMenu(0).Location = New System.Drawing.Point(0, 0)
		lblMenu(0).TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		fraMenu.Controls.Add(lblMenu(0))
		';メニュー
		lblMenuS = New System.Windows.Forms.Label() {New System.Windows.Forms.Label}
		lblMenuS(0).Size = New System.Drawing.Size(96, 16)
		lblMenuS(0).Location = New System.Drawing.Point(0, 0)
		lblMenuS(0).TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		fraMenuS.Controls.Add(lblMenuS(0))
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub frmMainClass_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
		' F5 is tested before any other state, so it closes the form even mid-message, mid-menu or
		' mid-battle.
		If e.KeyCode = System.Windows.Forms.Keys.F5 Then
			Close()
		ElseIf EveNum = 1 Then
			Exit Sub
		ElseIf EveNum = 2 Then
			' Space or Z acknowledges the finished message and returns EveNum to 0. The text is
			' cleared unless NMsgErs asks to keep it this once (the flag is reset here), and the
			' event is re-entered at the player's position with EveAgain set.
			If e.KeyCode = Keys.Space Or e.KeyCode = Keys.Z Then
				EveNum = 0
				If NMsgErs Then
					NMsgErs = False
				Else
					lblMain.Text = ""
				End If
				EveAgain = True
				MapEvent(PPlace.M, PPlace.X, PPlace.Y)
			End If
		ElseIf fraStatus.Visible Then
			Select Case e.KeyCode
				Case Keys.Up, Keys.Down
					' With no rows, arrows do nothing. In StaMode 0 the description logic still
					' runs, but the selection is not moved.
					If StaCount > 0 Then
						If StaMode > 0 Then MoveMenu(e.KeyCode = Keys.Down)
						Select Case StaMode
							Case 1
								' The last row (StaCount - 1) is treated as having no item behind
								' it, so the description is cleared. Other rows add PageNum so the
								' text matches the item on the current page.
								If ChosenSta < (StaCount - 1) Then
									lblMain.Text = Item(Heroes.HItem(ChosenSta + PageNum).Index).Comment
								Else
									lblMain.Text = ""
								End If
							Case 3
								' Shop rows past the end of ShopItem clear the text. Otherwise the
								' comment is followed by how many the party holds, e.g. "(3個所持)"
								' when CountHItem returns 3.
								If ChosenSta <= UBound(ShopItem) Then
									lblMain.Text = Item(ShopItem(ChosenSta + PageNum)).Comment & vbCr & vbLf & "(" & CStr(Heroes.CountHItem(ShopItem(ChosenSta + PageNum))) & "個所持)"
								Else
									lblMain.Text = ""
								End If
							Case 4
								If ChosenSta < (StaCount - 1) Then
									lblMain.Text = Item(Heroes.HItem(ChosenSta + PageNum).Index).Comment & vbCr & vbLf & "(" & CStr(Heroes.HItem(ChosenSta + PageNum).Num) & "個所持)"
								Else
									lblMain.Text = ""
								End If
							Case 5
								' In equipment mode, the slot display of the hero in MChosen(1) is
								' refreshed for the newly selected row.
								UpdateShowEquip(MChosen(1), ChosenSta, True)
						End Select
					End If
				Case Keys.Left, Keys.Right
					Select Case StaMode
						Case 1, 2, 4
							If e.KeyCode = Keys.Left Then
								' PageNum moves in steps of SHOP_ITEM_NUM_MAX. Left only subtracts
								' when a whole step fits, so PageNum never drops below 0. Right
								' only adds while PageNum is below MaxPage. With a step of 8 and
								' MaxPage 8, Right goes 0 to 8 and then stays at 8.
								If PageNum >= SHOP_ITEM_NUM_MAX Then PageNum = PageNum - SHOP_ITEM_NUM_MAX
							Else
								If PageNum < MaxPage Then PageNum = PageNum + SHOP_ITEM_NUM_MAX
							End If
							Select Case StaMode
								Case 1
									ShowItem(PageNum, False)
								Case 2
									ShowMagic(MChosen(1), PageNum)
								Case 4
									ShowSell(PageNum)
							End Select
						Case 5
							' In equipment mode, Left and Right cycle the selected slot through
							' held items. In options mode they change the selected setting.
							EquipSearch(ChosenSta, e.KeyCode = Keys.Right)
						Case 6
							OptionSearch(e.KeyCode = Keys.Right)
					End Select
				' The status frame is hidden first. OK marks the branches that have already
				' rebuilt the menu themselves, so the MenuReset(True) after the Select is skipped
				' for them.
				Case Keys.Space, Keys.Z
					fraStatus.Visible = False
					lblMain.Text = ""
					Dim OK As Boolean
					Select Case StaMode
						Case 1
							' Using an item needs at least one held item and a row that is not the
							' last. In battle, the chosen index is stored in EveItem and the
							' current EveWait is saved to EveWait2 and zeroed before FItemEvent
							' runs.
							If Heroes.HItemLen > 0 And ChosenSta < StaCount - 1 Then
								If FightBool Then
									EveItem = PageNum + ChosenSta
									EveWait2 = EveWait : EveWait = 0
									EveMode = 1
									FItemEvent(PageNum + ChosenSta)
								Else
									EveMode = 1
									ItemEvent(ChosenSta + PageNum)
								End If
							Else
								OK = True
								ShowMenu()
								FraMode = True
							End If
						Case 2
							' In battle the caster is the acting character TurnIndex. Outside
							' battle it is the hero picked in the submenu, MChosen(1).
							Dim Index As Integer
							If FightBool Then
								Index = TurnIndex
							Else
								Index = MChosen(1)
							End If
							If Heroes.Hero(Index).HMagicLen > 0 And ChosenSta < StaCount - 1 Then
								If FightBool Then
									EveMagic = PageNum + ChosenSta
									EveWait2 = EveWait : EveWait = 0
									EveMode = 2
									FMagicEvent(TurnIndex, PageNum + ChosenSta)
								Else
									EveMode = 2
									MagicEvent(MChosen(1), ChosenSta + PageNum)
								End If
							Else
								OK = True
								ShowMenu()
								FraMode = True
							End If
						Case 3
							' PChosenSta hands the chosen shop row back to the running event, with
							' -1 meaning nothing chosen. The event then resumes through MapEvent
							' with EveAgain set.
							If ChosenSta <= UBound(ShopItem) Then
								PChosenSta = ChosenSta
							Else
								PChosenSta = -1
							End If
							EveAgain = True
							MapEvent(PPlace.M, PPlace.X, PPlace.Y)
						Case 4
							If Heroes.HItemLen > 0 And ChosenSta < StaCount - 1 Then
								PChosenSta = ChosenSta
							Else
								PChosenSta = -1
							End If
							EveAgain = True
							MapEvent(PPlace.M, PPlace.X, PPlace.Y)
						Case 7
							DataSave(ChosenSta)
						Case 8
							' The menu is reset before DataLoad, and OK prevents a second reset
							' after the load.
							MenuReset(True)
							DataLoad(ChosenSta)
							OK = True
					End Select
					If Not OK Then MenuReset(True)
					' Every confirm path ends with StaMode back at 0.
					StaMode = 0
				' Cancel restores FraMode and the menu. Outside battle, the shop modes resume the
				' event with PChosenSta -1 and FraMode false. Cancelling screen 8 restarts through
				' ResetGame and returns before the menu is shown again.
				Case Keys.Escape, Keys.X
					lblMain.Text = ""
					FraMode = True
					If Not FightBool Then
						Select Case StaMode
							Case 3, 4
								FraMode = False
								PChosenSta = -1
								EveAgain = True
								MapEvent(PPlace.M, PPlace.X, PPlace.Y)
							Case 8
								fraStatus.Visible = False
								StaMode = 0
								ResetGame()
								Exit Sub
						End Select
					End If
					fraStatus.Visible = False
					ShowMenu()
					StaMode = 0
			End Select
		ElseIf MnuNum > 0 Then
			Select Case e.KeyCode
				Case Keys.Up, Keys.Down
					MoveMenu(e.KeyCode = Keys.Down)
				Case Keys.Escape, Keys.X, Keys.Left
					' In a submenu, cancel goes back to the main menu and re-highlights entry
					' MChosen(0) in ChosenColor with white text.
					If MnuNum > 1 Then
						MenuReset(False)
						lblMenu(MChosen(0)).BackColor = System.Drawing.ColorTranslator.FromWin32(ChosenColor)
						lblMenu(MChosen(0)).ForeColor = System.Drawing.Color.FromArgb(&HFF, &HFF, &HFF)
					ElseIf FraMode Then
						' At the top level, cancel has no effect on map 0. In battle it only acts
						' when TurnIndex is past the first actor ActIndex(0). It then steps back
						' to the previous actor: ActIndexNum goes back by 2, that actor is zoomed
						' in on, and its saved EveWait is restored from EveBack.
						If PPlace.M <> 0 Then
							If FightBool Then
								If TurnIndex > ActIndex(0) Then
									MenuReset(True)
									FraMode = False
									EveWait = EveCount + 1
									EveAgain = True
									ActIndexNum = ActIndexNum - 2
									Dim Index As Integer
									Dim j As Integer
									' Finds TurnIndex in ActIndex and takes the entry just before
									' it. If TurnIndex is not found, Index stays 0.
									For j = 1 To TurnIndex
										If ActIndex(j) = TurnIndex Then
											Index = ActIndex(j - 1)
											Exit For
										End If
									Next j
									FAniStart(EFANI.ZOOM_UP, Index)
									EveWait = EveBack(Index)
								End If
							Else
								MenuReset(True)
								FraMode = False
							End If
						End If
					End If
				Case Keys.Space, Keys.Z, Keys.Right
					' Space, Z or Right opens a submenu when the main entry has a nonzero
					' MenuSData. For example, after the field menu is built, entry 4 ("システム") has
					' MenuSData 4, so MenuSOpen(4) shows the system list.
					If MenuSData(MChosen(0)) > 0 And MnuNum = 1 Then
						MenuSOpen(MenuSData(MChosen(0)))
					ElseIf e.KeyCode = Keys.Space Or e.KeyCode = Keys.Z Then
						fraMenu.Visible = False
						fraMenuS.Visible = False
						If FraMode Then
							FraMode = False
							StatusEvent(MChosen(0), MChosen(1))
						Else
							MenuReset(True)
							If EveWait > 0 Then
								lblMain.Text = ""
								EveAgain = True
							End If
							' PChosen grows by one for each confirmed event-menu choice, with the
							' newest pick at its upper bound.
							ReDim Preserve PChosen(UBound(PChosen) + 1)
							PChosen(UBound(PChosen)) = MChosen(0)
							MapEvent(PPlace.M, PPlace.X, PPlace.Y)
						End If
					End If
			End Select
		Else
			' While walking, Space or Z builds the five-entry field menu. The arrows set KeyNum to
			' 1 down, 2 up, 3 left or 4 right, which the timer turns into a step.
			If Not FightBool Then
				Select Case e.KeyCode
					Case Keys.Space, Keys.Z
						Dim str(4) As String
						str(0) = "ステータス"
						str(1) = "アイテム"
						str(2) = "魔法"
						str(3) = "装備"
						str(4) = "システム"
						MenuSet(str)
						MenuSData(0) = 1
						MenuSData(2) = 2
						MenuSData(3) = 3
						MenuSData(4) = 4
						FraMode = True
						KeyNum = 0
					Case Keys.Down
						KeyNum = 1
					Case Keys.Up
						KeyNum = 2
					Case Keys.Left
						KeyNum = 3
					Case Keys.Right
						KeyNum = 4
				End Select
				' KeyNumB latches the direction, so a tap released before the next tick still
				' moves the player once.
				KeyNumB = KeyNum
			End If
		End If
	End Sub
	''' <summary>
	''' Clears KeyNum only when the released arrow is the one currently held, so letting go of an
	''' older arrow while pressing a new one keeps walking. KeyNumB is left alone so a pending step
	''' still happens.
	''' </summary>
	Private Sub frmMainClass_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
		Dim KeyNum2 As Integer
		If MnuNum = 0 Then
			Select Case e.KeyCode
				Case Keys.Down
					KeyNum2 = 1
				Case Keys.Up
					KeyNum2 = 2
				Case Keys.Left
					KeyNum2 = 3
				Case Keys.Right
					KeyNum2 = 4
			End Select
			If KeyNum2 > 0 And KeyNum = KeyNum2 Then KeyNum = 0
		End If

	End Sub
	'-------------------------------------------------------------------------------
	Private Sub frmMainClass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Seeds Rnd, which the CHECK and RANDOMCOLOR animations use. The bitmap must exist before
		' the timer starts because every tick draws onto picMain.Image.
		Randomize()
		picMain.Image = New System.Drawing.Bitmap(picMain.Width, picMain.Height)
		tmrMain = New System.Windows.Forms.Timer
		' At 100 ms the player takes at most one step per tick, and 10 frames last about one
		' second.
		tmrMain.Interval = 100
		AddHandler tmrMain.Tick, AddressOf tmrMain_Timer
		tmrMain.Start()

		lblMain.Text = StartMsg
		SetWaveBool(True)
		SetMidiBool(True)
		SpeedNum = 1
		SpeedSet()

		EnemyLoad()
		ItemLoad()
		MagicLoad()
		ResetGame()
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub tmrMain_Timer(ByVal sender As Object, ByVal e As System.EventArgs)
		' EveRes is a one-shot request to re-enter MapEvent on the next tick.
		If EveRes Then
			EveRes = False
			EveAgain = True
			MapEvent(PPlace.M, PPlace.X, PPlace.Y)
		End If

		' Each tick appends the next run of single-byte characters, as counted by
		' Encoding.Default, or a single multi-byte character. Where 回 and 復 take two bytes, "HP
		' 10回復" appears as "HP 10", then "回", then "復".
		If MsgStr <> "" Then
			Dim i As Integer
			Dim j As Integer
			For i = MsgCount + 1 To Len(MsgStr)
				If System.Text.Encoding.Default.GetByteCount(Mid(MsgStr, i, 1)) = 1 Then
					j = j + 1
				Else
					Exit For
				End If
			Next i
			' When the next character is multi-byte, j is 0. Forcing it to 1 makes sure the
			' message always advances.
			If j = 0 Then j = 1
			lblMain.Text = lblMain.Text & Mid(MsgStr, MsgCount + 1, j)
			MsgCount = MsgCount + j
			' Once the whole string is shown, the buffer resets and EveNum 2 waits for Space or Z.
			If MsgCount = Len(MsgStr) Then
				MsgCount = 0 : MsgStr = "" : EveNum = 2
			End If
		End If

		' The first tick with MAniCount 0 only sets up the counts and draws nothing. At the end,
		' battle transitions save EveWait into EveStack(0) when EFightBool is set and then call
		' StartFight. Map transitions redraw the map and resume MapEvent.
		If MAni <> EMANI.NONE Then
			If MAniCount = 0 Then
				MAniSet()
			Else
				MAniMation()
				MAniCount = MAniCount - 1
				If MAniCount = 0 Then
					MAni = EMANI.NONE
					EveNum = 0
					If FightBool Then
						If EFightBool Then
							EveStack(0) = EveWait
							EveWait = 0
						End If
						StartFight()
					Else
						EveAgain = True
						ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
						picMain.Refresh()
						MapEvent(PPlace.M, PPlace.X, PPlace.Y)
					End If
				End If
			End If
		End If

		' Uses the same countdown pattern as the map animations, handing control to SFight when
		' the count reaches zero.
		If FAni <> EFANI.NONE Then
			If FAniCount = 0 Then
				FAniSet()
			Else
				FAnimation()
				FAniCount = FAniCount - 1
				If FAniCount = 0 Then
					FAni = EFANI.NONE
					EveNum = 0
					EveAgain = True
					SFight()
				End If
			End If
		End If

		' Walking only happens with no message, menu, status list or battle active. When idle,
		' every 32 ticks (about 3.2 s) the step frame toggles so the standing player still
		' animates.
		If EveNum = 0 And MnuNum = 0 And Not fraStatus.Visible And Not FightBool Then
			If KeyNum > 0 Then KeyNumB = KeyNum
			If KeyNumB > 0 Then
				' StepNum alternates between 0 and 1, so ShowMap receives frame 1 or 2.
				StepNum = 1 - StepNum
				PlaceMove()
				KeyNumB = 0
			Else
				StepCount = StepCount + 1
				If StepCount = 32 Then
					StepCount = 0
					If PPlace.M > 0 And Map.IsIn(PPlace.X, PPlace.Y) Then
						StepNum = 1 - StepNum
						ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
						picMain.Refresh()
					End If
				End If
			End If
		End If
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub EquipSearch(ByVal IndexC As Integer, ByVal IsRight As Boolean)
		Dim SlotKind As Integer
		Dim OK As Boolean
		' Slots other than ORNAMENT2 use the slot number directly as the item kind, so the two
		' enums must line up.
		If IndexC = HeroInfo.EQUIPKIND.ORNAMENT2 Then
			SlotKind = ITEMKIND.ACCESSORY2
		Else
			SlotKind = IndexC
		End If

		Dim Index As Integer
		Index = MChosen(1)
		Dim Num As Integer
		Num = Heroes.Hero(Index).GetEquipItem(CType(IndexC, HeroInfo.EQUIPKIND)) - 1
		Dim Start As Integer
		Dim Stop_ As Integer
		Dim Step_ As Integer
		If IsRight Then
			If Num = -1 Then Num = UBound(Item) + 1
			Start = Num - 1
			Stop_ = 0
			Step_ = -1
		Else
			Start = Num + 1
			Stop_ = UBound(Item)
			Step_ = 1
		End If
		Dim i, k As Integer
		For i = Start To Stop_ Step Step_
			If Item(i).Kind = SlotKind Then
				' A negative result means the party holds none of item i.
				k = Heroes.SearchItem(i)
				If k >= 0 Then
					' The old item goes back to inventory before the new one is set, because
					' GetEquipItem returns the new item afterwards.
					If Heroes.Hero(Index).GetEquipItem(CType(IndexC, HeroInfo.EQUIPKIND)) > 0 Then Heroes.AddItem(Heroes.Hero(Index).GetEquipItem(CType(IndexC, HeroInfo.EQUIPKIND)) - 1)
					Heroes.Hero(Index).SetEquipItem(CType(IndexC, HeroInfo.EQUIPKIND), i + 1)
					Heroes.RemoveItem(k)
					UpdateShowEquip(Index, IndexC, True)
					OK = True
					Exit For
				End If
			End If
		Next i
		If Not OK Then
			If Heroes.Hero(Index).GetEquipItem(CType(IndexC, HeroInfo.EQUIPKIND)) > 0 Then Heroes.AddItem(Heroes.Hero(Index).GetEquipItem(CType(IndexC, HeroInfo.EQUIPKIND)) - 1)
			Heroes.Hero(Index).SetEquipItem(CType(IndexC, HeroInfo.EQUIPKIND), 0)
			UpdateShowEquip(Index, IndexC, True)
		End If
		' Equipment stats are recomputed after every change, including when the slot is emptied.
		Heroes.Hero(Index).SetEquipValue()
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub FAnimation()
		Const FPicHW As Integer = 288
		Const PicW As Integer = 15
		Const PicH As Integer = 20
		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim l As Integer
		Dim m As Integer
		Dim n As Integer
		Dim p As Integer
		Dim q As Integer
		Dim u As Integer
		Dim gr As System.Drawing.Graphics
		Dim hDC As IntPtr
		Select Case FAni
			Case EFANI.ZOOM_UP
				j = FAniH(0) - FAniH(1) * (FAniCount - 1)
				m = FAniY(0) - FAniY(1) * (FAniCount - 1)
				' Tilts the vertical position around row 144 (the middle of the 288-pixel view) by
				' the cosine of VAngle. At VAngle 0 the cosine is 1 and m is unchanged: 144 - (144
				' - (m+56)) - 56 = m.
				m = 144 - Int((144 - (m + 56)) * Math.Cos(VAngle * Math.PI / 180)) - 56
				FPicLoad(New System.Drawing.Size(FPicHW, FPicHW), New System.Drawing.Rectangle(FAniX(0) - FAniX(1) * (FAniCount - 1), m, FAniW(0) - FAniW(1) * (FAniCount - 1), FAniH(0) - FAniH(1) * (FAniCount - 1)))
				picMain.Refresh()
			Case EFANI.UPPER_ANGLE
				' The camera angle moves 16 degrees per frame, and the shadow is scaled by the
				' same cosine.
				VAngle = VAngle + 16
				SetShadow(20, 10 * Math.Cos(VAngle * Math.PI / 180))
				m = FAniY(0)
				m = 144 - Int((144 - (m + 56)) * Math.Cos(VAngle * Math.PI / 180)) - 56
				FPicLoad(New System.Drawing.Size(FPicHW, FPicHW), New System.Drawing.Rectangle(FAniX(0), m, FAniW(0), FAniH(0)))
				picMain.Refresh()
			Case EFANI.LOWER_ANGLE
				VAngle = VAngle - 16
				SetShadow(20, 10 * Math.Cos(VAngle * Math.PI / 180))
				m = FAniY(0)
				m = 144 - Int((144 - (m + 56)) * Math.Cos(VAngle * Math.PI / 180)) - 56
				FPicLoad(New System.Drawing.Size(FPicHW, FPicHW), New System.Drawing.Rectangle(FAniX(0), m, FAniW(0), FAniH(0)))
				picMain.Refresh()
			Case EFANI.MOVE_CHARA
				FPlace(TurnIndex).Left = FAniX(0) - FAniX(1) * (FAniCount - 1)
				FPlace(TurnIndex).Top = FAniY(0) - FAniY(1) * (FAniCount - 1)
				FPicLoad(New System.Drawing.Size(FPicHW, FPicHW), New System.Drawing.Rectangle(0, 0, FPicHW, FPicHW))
				picMain.Refresh()
			Case EFANI.NUMBER
				FPicLoad(New System.Drawing.Size(FPicHW, FPicHW), New System.Drawing.Rectangle(0, 0, FPicHW, FPicHW))

				' Draws a rising and falling number over each damaged character, using 15×20 digit
				' cells centred over the sprite. The height offset 2t² - 12t, with t = FAniCount,
				' is -10 at t=1, -18 at t=3 and 0 at t=6.
				For j = 0 To Heroes.HeroLen + FEnemyNum - 1
					If FightChara(j).Damage.IsDamaged Then
						u = FightChara(j).GetSize
						l = Len(CStr(Math.Abs(FightChara(j).Damage.Value)))
						Dim PlusMinus As Integer = 0
						' A negative value selects the second colour row of the digit sheet
						' (source row 2×PicH instead of PicH).
						If FightChara(j).Damage.Value < 0 Then PlusMinus = 1
						' A miss draws one 60-pixel-wide glyph from x 150 instead of digits, and
						' the loop exits after the first pass.
						If FightChara(j).Damage.IsMissed Then l = 4
						For k = l - 1 To 0 Step -1
							m = k + PlusMinus
							' Extracts digit k. For 345 the loop yields 3, then 4, then 5, drawn
							' left to right.
							q = Math.Abs(FightChara(j).Damage.Value) \ (10 ^ k) Mod 10
							i = (u - (PicW * l)) / 2 + ((l - 1 - k) * PicW)
							n = (u / 2) + 10 - (12 * FAniCount) + (2 * FAniCount ^ 2)
							i = i + FPlace(j).Left - (u / 2)
							n = n + FPlace(j).Top - u
							Try
								gr = Graphics.FromImage(picMain.Image)
								hDC = gr.GetHdc()
								If FightChara(j).Damage.IsMissed Then
									' ANDing the mask row and then ORing the colour row changes
									' only the glyph pixels and leaves the battle scene visible
									' around them.
									GraphicsInfo.BitBlt(hDC, i, n, PicW * 4, PicH, gra.hFAniS, 150, 0, SRCAND)
									GraphicsInfo.BitBlt(hDC, i, n, PicW * 4, PicH, gra.hFAniS, 150, PicH + (PlusMinus * PicH), SRCPAINT)
								Else
									GraphicsInfo.BitBlt(hDC, i, n, PicW, PicH, gra.hFAniS, q * PicW, 0, SRCAND)
									GraphicsInfo.BitBlt(hDC, i, n, PicW, PicH, gra.hFAniS, q * PicW, PicH + (PlusMinus * PicH), SRCPAINT)
								End If
							Finally
								gr.ReleaseHdc(hDC)
								If Not gr Is Nothing Then gr.Dispose()
							End Try
							picMain.Refresh()
							If FightChara(j).Damage.IsMissed Then Exit For
						Next k
					End If
				Next j
			' A critical hit fills the view with one colour. Otherwise a 48-pixel effect is drawn
			' centred on the target. The sword slash is 24 px tall at FAniCount 2 and 48 px at 1,
			' while the other style alternates the two 48-pixel frames of tile 1 at x 96 and 144,
			' y 60.
			Case EFANI.ATTACK
				If Critical Then
					Try
						gr = Graphics.FromImage(picMain.Image)
						hDC = gr.GetHdc()
						gra.APILine(hDC, &HFFFFFF, 0, 0, picMain.Width, picMain.Height)
					Finally
						gr.ReleaseHdc(hDC)
						If Not gr Is Nothing Then gr.Dispose()
					End Try
					picMain.Refresh()
				Else
					FPicLoad(New System.Drawing.Size(FPicHW, FPicHW), New System.Drawing.Rectangle(0, 0, FPicHW, FPicHW))
					u = FightChara(FightChara(TurnIndex).Action.Obj).GetSize
					i = (u - 48) / 2 + FPlace(FightChara(TurnIndex).Action.Obj).Left - (u / 2)
					n = (u - 48) / 2 + FPlace(FightChara(TurnIndex).Action.Obj).Top - u
					Try
						gr = Graphics.FromImage(picMain.Image)
						hDC = gr.GetHdc()
						If FightChara(TurnIndex).GetAttackStyle = ATTACK_STYLE.SWORD Then
							GraphicsInfo.BitBlt(hDC, i, n, 48, 24 * (2 - FAniCount + 1), gra.hFAniS, 0, 60, SRCPAINT)
						Else
							q = 1
							GraphicsInfo.BitBlt(hDC, i, n, 48, 48, gra.hFAniS, ((q Mod 2) * 96) + ((FAniCount Mod 2) * 48), (q \ 2) * 48 + 60, SRCPAINT)
						End If
					Finally
						gr.ReleaseHdc(hDC)
						If Not gr Is Nothing Then gr.Dispose()
					End Try
					picMain.Refresh()
				End If
			Case EFANI.ESCAPE
				' The escaping actor slides down 2 px per frame. FightIndex is set only for the
				' duration of FPicLoad.
				FPlace(TurnIndex).Top = FPlace(TurnIndex).Top + 2 * 1
				FightIndex = TurnIndex + 1
				FPicLoad(New System.Drawing.Size(FPicHW, FPicHW), New System.Drawing.Rectangle(0, 0, FPicHW, FPicHW))
				FightIndex = 0
				picMain.Refresh()
			Case EFANI.DYING_ENEMY
				FPicLoad(New System.Drawing.Size(FPicHW, FPicHW), New System.Drawing.Rectangle(0, 0, FPicHW, FPicHW))
				' On the last frame the enemy is marked dead. FightIndex is treated as 1-based
				' here.
				If FAniCount = 1 Then
					FEnemy(FightIndex - 1).Death = True
					FightIndex = 0
				End If
				picMain.Refresh()
			Case EFANI.WAIT
			Case EFANI.MAGIC
				FPicLoad(New System.Drawing.Size(FPicHW, FPicHW), New System.Drawing.Rectangle(0, 0, FPicHW, FPicHW))
				Dim Kind As EMAGICKIND
				Dim MMode As Integer
				Kind = Magic(FightChara(TurnIndex).Action.Index).Kind
				MMode = Magic(FightChara(TurnIndex).Action.Index).Mode
                ' The magic kind picks tile k on the effect sheet: x is (k mod 2)×96 plus the
                ' frame's 48, and y is (k\2)×48 + 60. For fire (k=2) this gives x 0 or 48 and y
                ' 108. Kinds not listed leave k at 0.
                Select Case Kind
                    Case EMAGICKIND.ATK_FIRE
                        k = 2
                    Case EMAGICKIND.ATK_ICE
                        k = 3
                    Case EMAGICKIND.ATK_THUNDER
                        k = 4
                    Case EMAGICKIND.ATK_WIND
                        k = 5
                    Case EMAGICKIND.RECOVER
                        k = 7
                    Case EMAGICKIND.STA_POISON, EMAGICKIND.STA_PARALYSIS, EMAGICKIND.STA_CONFUSION, EMAGICKIND.STA_STOP, EMAGICKIND.STA_DEATH
                        k = 6
                    Case EMAGICKIND.SUP_STR, EMAGICKIND.SUP_DEF, EMAGICKIND.SUP_FAST, EMAGICKIND.SUP_MSTR, EMAGICKIND.SUP_MDEF
                        k = 6
                    Case EMAGICKIND.SDN_STR, EMAGICKIND.SDN_DEF, EMAGICKIND.SDN_FAST, EMAGICKIND.SDN_MSTR, EMAGICKIND.SDN_MDEF
                        k = 6
                End Select
				' Heroes occupy indices 0 to HeroLen-1 and enemies follow, so the side is chosen
				' from the target index. MMode 1 hits every member of that side. Dead members are
				' skipped, except heroes receiving RECOVER, because And binds tighter than Or.
				If FightChara(TurnIndex).Action.Obj < Heroes.HeroLen Then
					j = 0 : l = Heroes.HeroLen - 1
				Else
					j = Heroes.HeroLen : l = Heroes.HeroLen + FEnemyNum - 1
				End If
				Try
					gr = Graphics.FromImage(picMain.Image)
					hDC = gr.GetHdc()
					For p = j To l
						If FightChara(TurnIndex).Action.Obj = p Or MMode = 1 Then
							If Not FightChara(p).Death Or Kind = EMAGICKIND.RECOVER And p < Heroes.HeroLen Then
								u = FightChara(p).GetSize
								i = (u - 48) / 2 + FPlace(p).Left - (u / 2)
								n = (u - 48) / 2 + FPlace(p).Top - u
                                GraphicsInfo.BitBlt(hDC, i, n, 48, 48, gra.hFAniS, ((k Mod 2) * 96) + ((FAniCount Mod 2) * 48), (k \ 2) * 48 + 60, SRCPAINT)
							End If
						End If
					Next p
				Finally
					gr.ReleaseHdc(hDC)
					If Not gr Is Nothing Then gr.Dispose()
				End Try
				picMain.Refresh()
		End Select
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub FAniSet()
		' Most kinds last FAniCNum frames. ATTACK lasts 2 frames, and WAIT and MAGIC last 10.
		Select Case FAni
			Case EFANI.ZOOM_UP
				FAniCount = FAniCNum
			Case EFANI.UPPER_ANGLE
				FAniCount = FAniCNum
			Case EFANI.LOWER_ANGLE
				FAniCount = FAniCNum
			Case EFANI.MOVE_CHARA
				FAniCount = FAniCNum
			Case EFANI.NUMBER
				FAniCount = FAniCNum
			Case EFANI.ATTACK
				FAniCount = 2
			Case EFANI.ESCAPE
				FAniCount = FAniCNum
			Case EFANI.DYING_ENEMY
				FAniCount = FAniCNum
			Case EFANI.WAIT
				FAniCount = 10
			Case EFANI.MAGIC
				FAniCount = 10
		End Select
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub MAniMation()
		Static MAniChecked(255) As Boolean
		Dim i, j, k, Ran As Integer
		Dim gr As System.Drawing.Graphics
		Dim hDC As IntPtr
		Try
			gr = Graphics.FromImage(frmMain.picMain.Image)
			hDC = gr.GetHdc()
			If MAniCount > MAniCNum Then
				Select Case MAni
					Case EMANI.GRIND
						' Stripes are spaced 16 px apart and are 2 px tall. The starting row (16 -
						' MAniCount)×2 goes 0, 2, 4… as the count falls, so eight frames fill each
						' gap.
						For i = (((MAniCNum * 2) - MAniCount) * 2) To picMain.Height - 1 Step MAniCNum * 2
							gra.APILine(hDC, 0, 0, i, picMain.Width - 1, i + 2)
						Next i
				End Select
			Else
				Select Case MAni
					Case EMANI.GRIND
						ShowMap(hDC, PPlace.X, PPlace.Y, StepNum + 1)
						For j = 0 To picMain.Height - 1 Step MAniCNum * 2
							gra.APILine(hDC, 0, 0, j, picMain.Width - 1, j + MAniCount * 2)
						Next j
					Case EMANI.CHECK
						' The view is treated as 256 cells of 18 px in a 16×16 grid, cleared on
						' the first frame. Each frame fills up to 16 unfilled cells chosen at
						' random, so 16 frames cover all 256. The retry counter k is shared across
						' the frame and capped at 5000.
						If MAniCount = MAniCNum Then ReDim MAniChecked(255)
						For i = 0 To UBound(MAniChecked)
							If Not MAniChecked(i) Then j = j + 1
							If j = 16 Then Exit For
						Next i
						For i = 1 To j
							Do
								Ran = Int(Rnd() * 256)
								k = k + 1
								If k = 5000 Then Exit Do
							Loop While MAniChecked(Ran)
							MAniChecked(Ran) = True
							gra.APILine(hDC, 0, (Ran Mod 16) * 18, (Ran \ 16) * 18, (Ran Mod 16) * 18 + 18, (Ran \ 16) * 18 + 18)
						Next i
					Case EMANI.DAMAGE
						gra.APILine(hDC, &HFF, 0, 0, picMain.Width, picMain.Height)
					Case EMANI.APPEAR
						' Counts divisible by 4 flash, counts that leave remainder 2 redraw the
						' map, and odd counts draw nothing.
						If MAniCount Mod 4 = 0 Then
							gra.APILine(hDC, &HFFFFFF, 0, 0, picMain.Width, picMain.Height)
						ElseIf MAniCount Mod 4 = 2 Then
							ShowMap(hDC, PPlace.X, PPlace.Y, StepNum + 1)
						End If
					Case EMANI.FALLING
						' The first rectangle is centred and scales with MAniCount/MAniCNum. At 8
						' of 16 it starts a quarter of the way in and is half the size.
						ShowMap(hDC, New Rectangle((picMain.Width * (MAniCNum - MAniCount) / MAniCNum) / 2, (picMain.Height * (MAniCNum - MAniCount) / MAniCNum) / 2, picMain.Width * MAniCount / MAniCNum, picMain.Height * MAniCount / MAniCNum), New Rectangle(0, 0, picMain.Width, picMain.Height), PPlace.X, PPlace.Y, StepNum + 1)
					Case EMANI.EXTEND
						ShowMap(hDC, New Rectangle(0, 0, picMain.Width, picMain.Height), New Rectangle((picMain.Width * (MAniCNum - MAniCount) / MAniCNum) / 2, 0, picMain.Width * MAniCount / MAniCNum, picMain.Height), PPlace.X, PPlace.Y, StepNum + 1)
					Case EMANI.LIGHT
						gra.APILine(hDC, &HFFFFFF, 0, 0, picMain.Width, picMain.Height)
					Case EMANI.DARK
						gra.APILine(hDC, 0, 0, 0, picMain.Width, picMain.Height)
					Case EMANI.RANDOMCOLOR
						Const ColorStep As Integer = 64
						Const LvA As Double = 1.4
						Const LvB As Double = -0.2
						Dim A As Point
						Dim B As Point
						Dim C As Point
						Dim D As Point
						Dim Col As Integer
						For j = 0 To 15
							' Each colour channel is one of 0, 64, 128 or 192, packed with the
							' lowest byte first. Corners range from -0.2 to 1.2 times the view
							' size so rectangles can spill off-screen, and C and D put the corners
							' in order.
							Col = (Int(Rnd() * 4) * ColorStep) + (Int(Rnd() * 4) * ColorStep * 256) + (Int(Rnd() * 4) * ColorStep * &H10000)
							A = New System.Drawing.Point(Int(((Rnd() * LvA) + LvB) * picMain.Width), Int(((Rnd() * LvA) + LvB) * picMain.Height))
							B = New System.Drawing.Point(Int(((Rnd() * LvA) + LvB) * picMain.Width), Int(((Rnd() * LvA) + LvB) * picMain.Height))
							C = New System.Drawing.Point(Math.Min(A.X, B.X), Math.Min(A.Y, B.Y))
							D = New System.Drawing.Point(Math.Max(A.X, B.X), Math.Max(A.Y, B.Y))
							gra.APILine(hDC, Col, C.X, C.Y, D.X, D.Y)
						Next j
				End Select
			End If
			picMain.Refresh()
		Finally
			' Releases the device context even if drawing throws.
			gr.ReleaseHdc(hDC)
			If Not gr Is Nothing Then gr.Dispose()
		End Try
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub MAniSet()
		' GRIND's count starts at 16 so it has two eight-frame halves. The other kinds run exactly
		' MAniCNum frames.
		Select Case MAni
			Case EMANI.GRIND
				MAniCNum = 8 : MAniCount = MAniCNum * 2
			Case EMANI.CHECK
				MAniCNum = 16 : MAniCount = MAniCNum
			Case EMANI.DAMAGE
				MAniCNum = 4 : MAniCount = MAniCNum
			Case EMANI.APPEAR
				MAniCNum = 8 : MAniCount = MAniCNum
			Case EMANI.FALLING
				MAniCNum = 16 : MAniCount = MAniCNum
			Case EMANI.EXTEND
				MAniCNum = 16 : MAniCount = MAniCNum
			Case EMANI.WAIT
				MAniCNum = 1 : MAniCount = MAniCNum
			Case EMANI.LIGHT
				MAniCNum = 4 : MAniCount = MAniCNum
			Case EMANI.DARK
				MAniCNum = 4 : MAniCount = MAniCNum
			Case EMANI.RANDOMCOLOR
				MAniCNum = 32 : MAniCount = MAniCNum
		End Select
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub MenuSOpen(ByVal Num As Integer)
		Dim CharaNames() As String
		Dim str() As String
		CharaNames = ArrayChara(False)
		Select Case Num
			Case 1, 2, 3
				MenuSet(CharaNames)
			Case 4
				ReDim str(3)
				str(0) = "ゲームセーブ"
				str(1) = "メニューへ"
				str(2) = "設定"
				str(3) = "ゲーム終了"
				MenuSet(str)
			Case 5
				ShowRestEnemy(False)
		End Select
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub MoveMenu(ByVal Drc As Boolean)
		Dim Chs As Integer
		Dim i As Integer
		Dim lblTarget As System.Windows.Forms.Label
		Dim LastI As Integer
		If fraStatus.Visible Then
			Chs = ChosenSta
			LastI = StaCount - 1
		ElseIf MnuNum > 1 Then
            Chs = MChosen(1)
            LastI = lblMenuS.Length - 1
		Else
            Chs = MChosen(0)
            LastI = lblMenu.Length - 1
		End If
		If Drc Then
			Chs = Chs + 1
			If Chs > LastI Then Chs = 0
			If fraStatus.Visible Then
				If Not lblStatus(Chs).Visible Then Chs = 0
            ElseIf MnuNum > 1 Then
                If Not lblMenuS(Chs).Visible Then Chs = 0
			Else
				If Not lblMenu(Chs).Visible Then Chs = 0
			End If
		Else
			Chs = Chs - 1
			If Chs < 0 Then
				For i = 0 To LastI
					If fraStatus.Visible Then
						lblTarget = lblStatus(i)
                    ElseIf fraMenuS.Visible Then
                        lblTarget = lblMenuS(i)
					Else
						lblTarget = lblMenu(i)
					End If
					If Not lblTarget.Visible Then Chs = i - 1 : Exit For
					If i = LastI Then Chs = LastI
				Next i
			End If
		End If
		' Recolours every visible label so that only the new choice is highlighted.
		For i = 0 To LastI
			If fraStatus.Visible Then
				lblTarget = lblStatus(i)
            ElseIf MnuNum > 1 Then
                lblTarget = lblMenuS(i)
			Else
				lblTarget = lblMenu(i)
			End If
			If lblTarget.Visible Then
				If i = Chs Then
					lblTarget.BackColor = System.Drawing.ColorTranslator.FromWin32(ChosenColor)
					lblTarget.ForeColor = System.Drawing.Color.FromArgb(&HFF, &HFF, &HFF)
				Else
					lblTarget.BackColor = System.Drawing.ColorTranslator.FromWin32(NotChosenColor)
					lblTarget.ForeColor = System.Drawing.Color.FromArgb(&H0, &H0, &H0)
				End If
			End If
		Next i
		' The choice is stored both in the per-list field and in MChosen, which KeyDown reads.
		If fraStatus.Visible Then
			ChosenSta = Chs
        ElseIf MnuNum > 1 Then
			ChosenS = Chs : MChosen(1) = Chs
		Else
			Chosen = Chs : MChosen(0) = Chs
		End If
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub OptionSearch(ByVal IsRight As Boolean)
		' Rows 0 and 1 toggle sound and MIDI whichever way is pressed. Row 2 cycles the speed
		' through 0 to 2 with wrap, so Right from 2 gives 0.
		Select Case ChosenSta
			Case 0
				SetWaveBool((Not SoundBool))
				lblStatus(0).Text = OnOff(SoundBool)
			Case 1
				SetMidiBool((Not MidiBool))
				lblStatus(1).Text = OnOff(MidiBool)
			Case 2
				If IsRight Then
					SpeedNum = SpeedNum + 1 : If SpeedNum > 2 Then SpeedNum = 0
				Else
					SpeedNum = SpeedNum - 1 : If SpeedNum < 0 Then SpeedNum = 2
				End If
				lblStatus(2).Text = SpeedStr(SpeedNum)
				SpeedSet()
		End Select
	End Sub
	'-------------------------------------------------------------------------------
	Private Sub PlaceMove()
		' The target tile is blocked when it is not passable. It is also blocked when its Hill is
		' 0 or 1 and differs from the current tile's Hill, unless the current Hill is 2. So 0 to 1
		' is blocked, 2 to 1 is allowed, and tiles with any other Hill value only need to be
		' passable.
		Dim X, Y As Integer
		Dim CanMove As Boolean
		X = PPlace.X + XMove(KeyNumB)
		Y = PPlace.Y + YMove(KeyNumB)
		If Map.IsIn(X, Y) Then
			CanMove = True
			If Not Map.Chip(X, Y).Through Then CanMove = False
			If (Map.Chip(X, Y).Hill = 0 Or Map.Chip(X, Y).Hill = 1) AndAlso (Map.Chip(X, Y).Hill <> Map.Chip(PPlace.X, PPlace.Y).Hill And Map.Chip(PPlace.X, PPlace.Y).Hill <> 2) Then CanMove = False
			If CanMove Then
				PPlace.X = X
				PPlace.Y = Y
			End If
			' The facing (0 down, 1 up, 2 left, 3 right) changes even when blocked, and MapEvent
			' receives the target tile, not the player's position.
			PPlace.Drc = KeyNumB - 1 : ShowMap(PPlace.X, PPlace.Y, StepNum + 1) : picMain.Refresh() : MapEvent(PPlace.M, X, Y)
		Else
			' Stepping off the map sets MapOver and calls MapEvent with tile 0,0.
			PPlace.Drc = KeyNumB - 1 : ShowMap(X, Y, StepNum + 1) : picMain.Refresh() : MapOver = True : MapEvent(PPlace.M, 0, 0)
		End If
	End Sub
	'-------------------------------------------------------------------------------
	Private Function XMove(ByVal Num As Integer)
		If Num = 3 Then XMove = -1
		If Num = 4 Then XMove = 1
	End Function
	Private Function YMove(ByVal Num As Integer)
		If Num = 1 Then YMove = 1
		If Num = 2 Then YMove = -1
	End Function
	''' <summary>
	''' Each message is forwarded first and then handled by the base class as usual.
	''' </summary>
	Protected Overrides Sub WndProc(ByRef m As Message)
		'mciSendStringのコールバック関数
		mci.WindowProc(m.HWnd.ToInt32, m.Msg, m.WParam.ToInt32, m.LParam.ToInt32)
		MyBase.WndProc(m)
	End Sub

    ''' <summary>
    ''' Stops and detaches the timer so that no tick touches the closed form.
    ''' </summary>
    Private Sub clsfrmMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        tmrMain.Stop()
        RemoveHandler tmrMain.Tick, AddressOf tmrMain_Timer
    End Sub
End Class
End Namespace
