' Runs a baccarat table on the CardGame base. The mouse handlers let the user stake chips on three
' spots, Player, Banker and Tie, held in _hand(1) to _hand(3), while _hand(0) and _hand(1) also
' hold the banker's and player's cards. Deal saves the stakes for Rebet and starts threadDeal on a
' worker thread. That thread deals two cards to each side and then passes threadPlayerOneCard to
' the UI thread through _invoker. The rule methods decide any third cards; each draw runs
' threadBanker on a new worker thread, with _drawingHand naming the target, until threadResults
' pays out and shows New Game.
Imports BRARETEC.Casino.Cards
Imports BRARETEC.Casino.Cards.Draw

Namespace Casino.CardGame

Public NotInheritable Class Baccarat
	Inherits CardGame

	''' <summary>
	''' Pauses in milliseconds passed to Thread.Sleep between dealt cards and before each drawing
	''' decision.
	''' </summary>
	Private Const DELAY_DEAL = 250
	Private Const DELAY_PLAYER_NEXT_TURN = 500
	Private Const DELAY_BANKER_NEXT_TURN = 1250

	''' <summary>
	''' HAND_PLAYER works out to 1 and HAND_BANKER to 0, the two hands that hold cards; threadDeal
	''' counts down from one to the other, so the player gets each round's card first.
	''' </summary>
	Private Const HANDS_TOTAL = 3
	Private Const HAND_PLAYER = HANDS_TOTAL - 2
	Private Const HAND_BANKER = 0

#Region " Class Settings "

	''' <summary>
	''' Table options read by Baccarat: TotalDecks sizes the shoe built in the constructor and
	''' Penetration is passed to Shuffle at every New Game; the defaults are 6 and 16.
	''' </summary>
	Public NotInheritable Class Settings
		Inherits BRARETEC.Casino.CardGame.Settings

		Private _decks As Integer = 6
		Private _penetration As Integer = 16

		Public Sub New(ByVal tableLimits As Integer)
			MyBase.New(tableLimits)
		End Sub

		Public Property TotalDecks() As Integer
			Get
				Return _decks
			End Get
			Set(ByVal Value As Integer)
				_decks = Value
			End Set
		End Property

		Public Property Penetration() As Integer
			Get
				Return _penetration
			End Get
			Set(ByVal Value As Integer)
				_penetration = Value
			End Set
		End Property

	End Class

#End Region


#Region " Class "

	Private Class BettingHand
		Inherits Hand

		Public Sub New(ByVal parent As CardGame, ByVal location As Point, ByVal chiplocation As Point)
			MyBase.New(parent, location, chiplocation)
		End Sub

		''' <summary>
		''' Baccarat points: Ten and court cards add nothing, other cards add their FaceValue
		''' number, and 10 is taken off whenever the running total reaches 10, so a running 12
		''' becomes 2 and the total stays 0 to 9 while each added value is below 10.
		''' </summary>
		Public ReadOnly Property TotalPoint() As Integer
			Get
				Dim i As Integer = 0
				Dim card As Deck.Card

				For c As Integer = 0 To Me.TotalCards - 1
					card = Me.Cards(c)
					Select Case card.FaceValue
						Case FaceValue.Ten, FaceValue.Jack, FaceValue.Queen, FaceValue.King
						Case Else
							i += Me.Cards(c).FaceValue
					End Select

					If i >= 10 Then
						i -= 10
					End If
				Next

				Return i
			End Get
		End Property

		Private _label As ClickableLabel
		Public Property Label() As ClickableLabel
			Get
				Return _label
			End Get
			Set(ByVal value As ClickableLabel)
				_label = value
			End Set
		End Property

		''' <summary>
		''' Only the card hands 0 and 1 get a Label, so the Nothing check covers the bet-only spots.
		''' </summary>
		Public Overrides Sub Dispose()
			If _label IsNot Nothing Then
				_label.Delete()
			End If
		End Sub

	End Class

#End Region

	' gameplay
	Private _settings As Baccarat.Settings
	''' <summary>
	''' Tracks the press being handled: OnMouseDown sets Clicked and Hand, OnMouseMove toggles
	''' WithinBounds, and OnMouseUp clears only Clicked.
	''' </summary>
	Private _clicked As ClickState
	''' <summary>
	''' Array bound 3 gives four hands: 0 holds the banker's cards, 1 the player's cards and the
	''' Player bet, 2 the Banker bet and 3 the Tie bet.
	''' </summary>
	Private _hand() As BettingHand = New BettingHand(HANDS_TOTAL) {}
	''' <summary>
	''' The rule methods set this before starting threadBanker, which reads it on the worker thread.
	''' </summary>
	Private _drawingHand As Integer
	''' <summary>
	''' Result banners over the player (0) and banker (1) sides; threadResults gives the winner
	''' frame 1 and the loser frame 2, and gives both frame 0 on a tie.
	''' </summary>
	Private _labelResult() As Sprite = New Sprite(1) {}
	''' <summary>
	''' The worker threads use this to run callbacks on the UI thread.
	''' </summary>
	Private _invoker As ControlInvoker = New ControlInvoker(Me)

	Public Sub New(ByVal limits As Integer)
		Me.New(New Settings(limits))
	End Sub

	Public Sub New(ByVal settings As Settings)
		MyBase.New(2)
		Text = "Baccarat"
		_settings = settings

		BetTotalMin = _settings.BetMin
		BetTotalMax = _settings.BetMax

		' Background

		Background = CType(RM.GetObject("BaccaratTable.png"), Bitmap)

		' Cards, labels, chips and bets

		Dim points(2) As Point
		' Card offsets (0,0), (13,2) and (26,4) fan up to three cards in each hand.
		For i As Integer = 0 To 2
			points(i) = New Point(13 * i, i * 2)
		Next

		_hand(0) = New BettingHand(Me, New Point(128, 26), New Point(0, 0))
		_hand(0).Layers(1, 1, 1)
		With _hand(0)
			' Hand 0 gets its own copy, but hands 1 to 3 share the one points array, so editing it
			' through one of them changes the others.
			.CardLocationsBig = CType(points.Clone, Point())
			.Label = New ClickableLabel(BMPDigits, 1, Me, New Point(.Location.X - 8, .Location.Y + DrawCard.Height(Card.Big) - 7), _
			 7, TOTAL_CHARS, TOTAL_CHARS_WIDTH)
			.Label.Visible = False
		End With

		_hand(1) = New BettingHand(Me, New Point(59, 26), New Point(113, 187))
		With _hand(1)
			.Layers(1, 1, 1)
			.CardLocationsBig = points
			.BetRegion = New Rectangle(100, 160, 40, 54)
			.Label = New ClickableLabel(BMPDigits, 1, Me, New Point(.Location.X - 8, .Location.Y + DrawCard.Height(Card.Big) - 7), _
			 7, TOTAL_CHARS, TOTAL_CHARS_WIDTH)
			.Label.Visible = False
			.Text = New String() {"Player win", "Odds 1:1"}
		End With

		_hand(2) = New BettingHand(Me, New Point, New Point(113, 124))
		With _hand(2)
			.Layers(1, 1, 1)
			.CardLocationsBig = points
			.BetRegion = New Rectangle(100, 106, 40, 44)
			.Text = New String() {"Banker win", "Odds 1:1, 5% commission"}
		End With

		_hand(3) = New BettingHand(Me, New Point, New Point(113, 77))
		With _hand(3)
			.Layers(1, 1, 1)
			.CardLocationsBig = points
			.BetRegion = New Rectangle(100, 70, 40, 34)
			.Text = New String() {"Tie", "Odds 8:1"}
		End With

		' Results

		_labelResult(0) = New Sprite(CType(RM.GetObject("CaribbeanPokerResultLabels.png"), Bitmap), 3, 1, Me)
		' Placed over the player hand at X 59; the second banner sits near the banker hand at X
		' 128.
		_labelResult(0).Location = New Point(59, 45)
		_labelResult(0).Visible = False
		_labelResult(1) = New Sprite(CType(RM.GetObject("CaribbeanPokerResultLabels.png"), Bitmap), 3, 1, Me)
		_labelResult(1).Location = New Point(130, 45)
		_labelResult(1).Visible = False

		' Deck

		Deck = New Deck(_settings.TotalDecks)
		Me.Deck.Shuffle()

		Draw()
		Update()
	End Sub

#Region " Events "

	Protected Overloads Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
		If Me.ClicksDisabled Then
			Return
		End If

		' Deal and Rebet both hidden means a round is being dealt or is over, so clicks only show
		' a hand's details; otherwise the table is in betting mode.
		If Me.BtnDeal.Visible = False AndAlso Me.BtnRebet.Visible = False Then
			' check user is clicking on any betting hand or chips

			For i As Integer = 1 To 3
				' A spot matches if it holds cards or a chip; with no Exit For, a later matching
				' hand overrides an earlier one.
				If _hand(i).TotalCards > 0 AndAlso _hand(i).Contains(e.X, e.Y) Then
					_clicked.Clicked = True
					_clicked.Hand = i

				ElseIf _hand(i).Chips(0) IsNot Nothing AndAlso _hand(i).Contains(e.X, e.Y) Then
					_clicked.Clicked = True
					_clicked.Hand = i
				End If
			Next

			If Not _clicked.Clicked Then
				Return
			End If

			' New Game becomes visible only in threadResults, so the hand's Result text shows
			' after settling and its stake before.
			If MyBase.BtnNewGame.Visible = True Then
				MyBase.Info(_hand(_clicked.Hand).Result)
			Else
				MyBase.Info("Bet: $" & _hand(_clicked.Hand).Bet)
			End If

		Else

			' check user is clicking on betting hand (chips)

			For i As Integer = 1 To 3
				If _hand(i).BetRegion.Contains(e.X, e.Y) Then
					_clicked.Clicked = True
					_clicked.Hand = i
					Exit For
				End If
			Next
			If Not _clicked.Clicked Then
				MyBase.Info("Min: $" & Me.BetTotalMin & ", Max: $" & Me.BetTotalMax.ToString("N0"))
			Else

				' The placeholder previews the chip under the cursor: the spot's current chip
				' frame, or frame 0 when the spot is empty but a chip value is selected.
				If _hand(_clicked.Hand).Bet > 0 OrElse MyBase.Bet > 0 Then
					If _hand(_clicked.Hand).Bet > 0 Then
						MyBase.ChipPlaceHolder.Index = _hand(_clicked.Hand).Chips(0).Index
					Else
						MyBase.ChipPlaceHolder.Index = 0
					End If
					MyBase.ChipPlaceHolder.Location = _hand(_clicked.Hand).ChipsLocation(0)
					MyBase.ChipPlaceHolder.Visible = True
				End If

				MyBase.Info(_hand(_clicked.Hand).Text)
			End If
		End If
	End Sub

	Protected Overloads Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
		If Not _clicked.Clicked Then
			Return
		End If

		If Me.BtnDeal.Visible = False AndAlso Me.BtnRebet.Visible = False Then
			' Check if cursor is over the same card/chip

			If _clicked.WithinBounds Then
				' Leaving or re-entering the clicked hand clears or restores the info text, so
				' releasing outside it shows nothing.
				If _hand(_clicked.Hand).Contains(e.X, e.Y) = False Then
					_clicked.WithinBounds = False
					Info("")
				End If
			Else
				If _hand(_clicked.Hand).Contains(e.X, e.Y) Then
					_clicked.WithinBounds = True
					If MyBase.BtnNewGame.Visible = True Then
						MyBase.Info(_hand(_clicked.Hand).Result)
					Else
						MyBase.Info("Bet: $" & _hand(_clicked.Hand).Bet)
					End If
				End If
			End If
		Else

			' Check if cursor is over the same bet
			' if true then user removes chips

			If _clicked.WithinBounds Then
				If _hand(_clicked.Hand).BetRegion.Contains(e.X, e.Y) = False Then
					_clicked.WithinBounds = False
					' Moving off the spot switches a visible placeholder to frame 2; on release,
					' the chip change applies only while WithinBounds is set.
					If MyBase.ChipPlaceHolder.Visible Then
						MyBase.ChipPlaceHolder.Index = 2
					End If
					Info("")
				End If

			ElseIf _hand(_clicked.Hand).BetRegion.Contains(e.X, e.Y) Then
				_clicked.WithinBounds = True
				If MyBase.ChipPlaceHolder.Visible Then
					MyBase.ChipPlaceHolder.Index = 2
				End If
				If _hand(_clicked.Hand).Bet > 0 Then
					MyBase.ChipPlaceHolder.Index = _hand(_clicked.Hand).Chips(0).Index
				Else
					MyBase.ChipPlaceHolder.Index = 0
				End If
				MyBase.ChipPlaceHolder.Visible = True
				Info(_hand(_clicked.Hand).Text)
			End If
		End If
	End Sub

	Protected Overloads Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
		If Not _clicked.Clicked Then
			' A press that hit no spot is passed on to the base OnClick.
			MyBase.OnClick(e)
		End If

		If MyBase.ChipPlaceHolder.Visible Then
			MyBase.ChipPlaceHolder.Visible = False
		End If

		If Me.BtnDeal.Visible = False AndAlso Me.BtnRebet.Visible = False Then
			If MyBase.BtnNewGame.Visible Then
				MyBase.Info(MyBase.Result)
			ElseIf _clicked.WithinBounds Then
				Info("")
			End If

		Else
			Info("")

			If _clicked.WithinBounds Then

				Dim chipbet As Integer
				Dim h As BettingHand

				' RemoveChip selects taking chips off; RemoveAllChips then picks the whole stake
				' over a single chip value.
				If MyBase.RemoveChip AndAlso _hand(_clicked.Hand).Bet > 0 Then
					' remove chip

					SoundPlayChip()

					With _hand(_clicked.Hand)
						If MyBase.RemoveAllChips Then
							chipbet = .Bet
						Else
							chipbet = MyBase.Bet
						End If

						' if user down right or left click chip is bigger than total to bet,
						' then set chipbet = .Bet
						If chipbet > .Bet Then
							chipbet = .Bet
						End If

						' if the remainder is less than minimum then remove everything
						If .Bet - chipbet <> 0 AndAlso .Bet - chipbet < Me.BetTotalMin Then
							chipbet = .Bet
						End If

						h = _hand(_clicked.Hand)
						h.Bet -= chipbet
						MyBase.Bank = MyBase.Bank + chipbet
						MyBase.BetTotal = MyBase.BetTotal - chipbet
						If .Bet > 0 Then
							' Each change flips the chip between frames 0 and 1.
							.Chips(0).Index = (.Chips(0).Index + 1) Mod 2
						End If
					End With

					If MyBase.BetTotal = 0 Then
						' no more chips on the table so hide CLEAR BETS and offer RE-BET
						MyBase.BtnClearBets.Visible = False
						If MyBase.Rebet.Count > 0 Then
							MyBase.BtnDeal.Visible = False
							MyBase.BtnRebet.Visible = True
						End If
					End If

				ElseIf MyBase.Bet <> 0 Then
					' if we have bet = 0 (chips to bet does not exist)
					' then nothing is done

					h = _hand(_clicked.Hand)

					' A spot already at the table maximum refuses more chips.
					If h.Bet = Me.BetTotalMax Then
						MyBase.SoundPlayDisabled()
					Else
						' ok, we have chips to bet, so let's decide what to do with them

						chipbet = MyBase.Bet
						' if this is our FIRST time betting on this hand,
						' and what we want to bet is lower than table Minimum bet
						' then bet the Minimum
						If h.Bet = 0 AndAlso chipbet < Me.BetTotalMin Then
							chipbet = Me.BetTotalMin
						End If

						' if what we want to bet goes over the maximum allowed,
						' then bet only the remainder
						If (chipbet + h.Bet) > Me.BetTotalMax Then
							' Example with a maximum of 500: a spot holding 495 that gets a 25
							' chip receives only 5.
							chipbet = Me.BetTotalMax - h.Bet
						End If

						' if we don't have enough chips left to bet on,
						' then do nothing
						If chipbet > MyBase.Bank Then
							' This check comes after the minimum and maximum adjustments, so a
							' stake raised to the minimum must also be covered by Bank.
							MyBase.SoundPlayDisabled()
						Else

							' we have enough chips, so add a chip and make a bet

							SoundPlayChip()
							If h.Bet = 0 Then
								' this is our first bet on this hand, so add a chip and set the chip's location
								h.Chips(0) = New Sprite(Chip(), 4, 1, Me)
								h.Chips(0).Location = h.ChipsLocation(0)
							Else
								h.Chips(0).Index = (h.Chips(0).Index + 1) Mod 2
							End If


							' Stake, Bank and BetTotal change by the same amount, here and on
							' removal, so Bank plus BetTotal stays the same.
							h.Bet += chipbet
							MyBase.Bank = MyBase.Bank - chipbet
							MyBase.BetTotal = MyBase.BetTotal + chipbet

							If MyBase.BtnRebet.Visible Then
								MyBase.BtnRebet.Visible = False
								MyBase.BtnDeal.Visible = True
							End If

							If MyBase.BtnClearBets.Visible = False Then
								MyBase.BtnClearBets.Visible = True
							End If
						End If
					End If

				End If

				If MyBase.BetTotal = 0 Then
					MyBase.Info(MSG_PLACE_BET)
				Else
					MyBase.Info(MSG_DEAL)
				End If

			End If
		End If

		_clicked.Clicked = False
	End Sub

	Private Sub ClearBetsClicked() Handles MyBase.ButtonClearBets_Clicked
		' Zeroes each spot's stake; spots with no stake are left alone.
		For i As Integer = 1 To 3
			If _hand(i).Bet > 0 Then
				_hand(i).Bet = 0
			End If
		Next
	End Sub

	Private Sub DealClicked() Handles MyBase.ButtonDeal_Clicked
		Me.ClicksDisabled = True
		MyBase.BtnClearBets.Visible = False
		MyBase.BtnDeal.Visible = False

		' Stakes are saved before dealing, keyed by hand index, so RebetClicked can replay them
		' next round.
		MyBase.Rebet.Clear()
		For i As Integer = 1 To 3
			If _hand(i).Bet > 0 Then
				MyBase.Rebet.Add(i, _hand(i).Bet)
			End If
		Next

		MyBase.Info("Dealing…")
		' Dealing runs off the UI thread, so the Sleep pauses between cards do not block the
		' window.
		MyBase.Thread = New Threading.Thread(New Threading.ThreadStart(AddressOf threadDeal))
		MyBase.Thread.Start()
	End Sub

	Private Sub NewGameClicked() Handles MyBase.ButtonNewGame_Clicked
		Me.ClicksDisabled = False

		' reset
		_labelResult(0).Visible = False
		_labelResult(1).Visible = False
		' Hand 0 holds only banker cards and is always reset; spots 1 to 3 are reset only when
		' they hold cards or a stake.
		_hand(0).Reset()
		_hand(0).Label.Visible = False
		_hand(1).Label.Visible = False

		For i As Integer = 1 To 3
			If _hand(i).TotalCards > 0 OrElse _hand(i).Bet > 0 Then
				_hand(i).Reset()
			End If
		Next
		MyBase.Shuffle(Me._settings.Penetration)
	End Sub

	Private Sub RebetClicked() Handles MyBase.ButtonRebet_Clicked
		Dim bet, i As Integer
		Dim total As Integer = 0

		Dim e As IDictionaryEnumerator = MyBase.Rebet.GetEnumerator
		While e.MoveNext
			i = CType(e.Key, Integer)
			bet = CType(e.Value, Integer)

			' total counts the stakes already placed in this loop, so each stored bet must fit in
			' what remains; with Bank 150 and two stored bets of 100, only the first one
			' enumerated is placed.
			If MyBase.Bank - total >= bet Then
				_hand(i).Bet = bet
				_hand(i).Chips(0) = New Sprite(Chip(), 4, 1, Me)
				_hand(i).Chips(0).Location = _hand(i).ChipsLocation(0)
				total += bet
			End If
		End While

		' Deal is offered even when no stored bet could be afforded.
		MyBase.BtnDeal.Visible = True

		If total > 0 Then
			MyBase.SoundPlayChip()
			BtnClearBets.Visible = True
			MyBase.BetTotal = MyBase.BetTotal + total
			MyBase.Bank = MyBase.Bank - total
			' update
			MyBase.Update()
		End If

	End Sub

#End Region

#Region " Thread "

	Private Sub threadDeal()
		' ThreadRunning is set here and cleared on every exit, including when ThreadCloseRequested
		' cuts the deal short after any card.
		ThreadRunning = True

		For r As Integer = 1 To 2
			For i As Integer = HAND_PLAYER To HAND_BANKER Step -1
				_hand(i).CardsToBig()
				_hand(i).AddCard(False) = MyBase.Deck.Deal
				' The point label is updated after each card, so the running total shows as it
				' builds.
				setTotalLabel(i)
				System.Threading.Thread.Sleep(DELAY_DEAL)
				If MyBase.ThreadCloseRequested Then
					MyBase.ThreadRunning = False
					Return
				End If
			Next
		Next
		' This runs on the worker thread, so UI work is sent through _invoker.
		_invoker.Invoke(New ControlCallback(AddressOf CallInfo), New Object() {""})
		System.Threading.Thread.Sleep(DELAY_PLAYER_NEXT_TURN)
		If MyBase.ThreadCloseRequested Then
			MyBase.ThreadRunning = False
			Return
		End If

		' Hands control to the player third-card rule on the UI thread, after which this thread
		' clears ThreadRunning.
		_invoker.Invoke(New ControlCallback(AddressOf threadPlayerOneCard), New Object() {})
		MyBase.ThreadRunning = False
	End Sub

	Private Sub threadBanker()
		ThreadRunning = True

		' _drawingHand picks the target: 1 deals to the player and 0 to the banker.
		_hand(_drawingHand).AddCard(False) = MyBase.Deck.Deal
		setTotalLabel(_drawingHand)
		' With Voices on, the shorter DELAY_DEAL pause is used instead of DELAY_BANKER_NEXT_TURN.
		If Voices Then
			System.Threading.Thread.Sleep(DELAY_DEAL)
		Else
			System.Threading.Thread.Sleep(DELAY_BANKER_NEXT_TURN)
		End If
		If MyBase.ThreadCloseRequested Then
			MyBase.ThreadRunning = False
			Return
		End If

		' After the player's third card the banker rule runs next; after the banker's third card
		' the round is settled.
		If _drawingHand = HAND_BANKER Then
			_invoker.Invoke(New ControlCallback(AddressOf threadResults), New Object() {})
		Else
			_invoker.Invoke(New ControlCallback(AddressOf threadBankerOneCard), New Object() {})
		End If

		MyBase.ThreadRunning = False
	End Sub

#End Region

#Region " Rules "

	''' <summary>
	''' Runs on the UI thread after the first four cards. A banker total of 8 or 9 settles at once;
	''' otherwise the player draws on 0 to 5, stands on 6 or 7 and moves on to the banker rule, and
	''' settles on 8 or 9.
	''' </summary>
	Private Sub threadPlayerOneCard(ByVal parms() As Object)
		' Set before any branch, so a threadBanker started here deals to the player.
		_drawingHand = HAND_PLAYER

		If _hand(HAND_BANKER).TotalPoint = 8 _
		OrElse _hand(HAND_BANKER).TotalPoint = 9 Then
			threadResults(Nothing)
		Else
			Select Case _hand(HAND_PLAYER).TotalPoint

				Case 0, 1, 2, 3, 4, 5
					' draw another card 
					Info("One card to the player…")
					Update()
					VoicePlay("vOneCardToThePlayer", True)
					MyBase.Thread = New Threading.Thread(New Threading.ThreadStart(AddressOf threadBanker))
					MyBase.Thread.Start()

				Case 6, 7
					threadBankerOneCard(Nothing)

				Case 8, 9
					threadResults(Nothing)

			End Select
		End If
	End Sub

	Private Sub threadBankerOneCard(ByVal parms() As Object)
		_drawingHand = HAND_BANKER

		' A natural on either side stops the banker: a banker total of 8 or 9, or a player holding
		' two cards that total 8 or 9.
		If _hand(HAND_BANKER).TotalPoint >= 8 _
		OrElse (_hand(HAND_PLAYER).TotalCards = 2 AndAlso _hand(HAND_PLAYER).TotalPoint >= 8) Then
			' banker can no longer draw another card
			threadResults(Nothing)

		Else

			' Banker can draw another card
			Dim drawcard As Boolean = False

			' When the player stood on two cards, the banker draws on 0 to 5 and stands on 6 or 7.
			If _hand(HAND_PLAYER).TotalCards = 2 Then
				Select Case _hand(HAND_BANKER).TotalPoint
					Case Is >= 6
						threadResults(Nothing)
						Return
					Case Else
						drawcard = True
				End Select
			End If

			If drawcard = False Then
				' Otherwise the player drew a third card, Cards(2), and the banker's draw depends
				' on it; the ranges follow FaceValue order, and a banker 7 matches no case, so it
				' stands. Example: a banker 6 draws only against a Six or a Seven.
				Select Case _hand(HAND_BANKER).TotalPoint
					Case 0, 1, 2
						' draw another card
						drawcard = True
					Case 3
						drawcard = (_hand(HAND_PLAYER).Cards(2).FaceValue <> FaceValue.Eight)
					Case 4
						If _hand(HAND_PLAYER).Cards(2).FaceValue >= FaceValue.Two _
						AndAlso _hand(HAND_PLAYER).Cards(2).FaceValue <= FaceValue.Seven Then
							drawcard = True
						End If
					Case 5
						If _hand(HAND_PLAYER).Cards(2).FaceValue >= FaceValue.Four _
						AndAlso _hand(HAND_PLAYER).Cards(2).FaceValue <= FaceValue.Seven Then
							drawcard = True
						End If
					Case 6
						If _hand(HAND_PLAYER).Cards(2).FaceValue = FaceValue.Six _
						OrElse _hand(HAND_PLAYER).Cards(2).FaceValue = FaceValue.Seven Then
							drawcard = True
						End If
				End Select
			End If

			If drawcard Then
				' draw another card
				Info("One card to the banker…")
				Update()
				VoicePlay("vOneCardToTheBanker", True)
				MyBase.Thread = New Threading.Thread(New Threading.ThreadStart(AddressOf threadBanker))
				MyBase.Thread.Start()

			Else
				' banker do not draw another card
				threadResults(Nothing)

			End If

		End If
	End Sub

	''' <summary>
	''' Compares the two totals, sets the banners and pays the matching spot: Player pays 1:1,
	''' Banker 0.95 times the stake and Tie 8 times the stake. The winning stake goes to Bank at
	''' once and the profit goes in at the end.
	''' </summary>
	Private Sub threadResults(ByVal parms() As Object)
		MyBase.Info("")

		Dim lost As Double
		' outcome(i) is for spot i+1: 1 means won, -1 lost and 0 pushed; a tie pushes the Player
		' and Banker spots.
		Dim outcome(2) As Integer
		Dim returned As Double
		Dim win As Double
		For i As Integer = 0 To 2
			outcome(i) = -1
		Next

		If _hand(HAND_BANKER).TotalPoint < _hand(HAND_PLAYER).TotalPoint Then

			_labelResult(0).Index = 1
			_labelResult(0).Visible = True
			_labelResult(1).Index = 2
			_labelResult(1).Visible = True

			If _hand(HAND_PLAYER).Bet > 0 Then
				win = _hand(HAND_PLAYER).Bet	' winnings
				MyBase.Bank = MyBase.Bank + _hand(HAND_PLAYER).Bet	' return bet
			End If
			outcome(0) = 1

		ElseIf _hand(HAND_BANKER).TotalPoint > _hand(HAND_PLAYER).TotalPoint Then

			_labelResult(1).Index = 1
			_labelResult(1).Visible = True
			_labelResult(0).Index = 2
			_labelResult(0).Visible = True

			If _hand(2).Bet > 0 Then
				' remove 5% commission
				win = _hand(2).Bet * 0.95	' winnings
				' return bet
				MyBase.Bank = MyBase.Bank + _hand(2).Bet
			End If
			outcome(1) = 1
		Else

			_labelResult(0).Index = 0
			_labelResult(0).Visible = True
			_labelResult(1).Index = 0
			_labelResult(1).Visible = True

			If _hand(3).Bet > 0 Then
				win = _hand(3).Bet * 8	' winnings
				MyBase.Bank = MyBase.Bank + _hand(3).Bet	' return bet
			End If
			outcome(2) = 1
			outcome(1) = 0
			outcome(0) = 0
		End If

		For i As Integer = 0 To 2
			If _hand(i + 1).Bet > 0 Then
				If outcome(i) = 1 Then
					' Frame 2 marks a winning chip. Win holds only the profit, and the stake
					' itself went to Bank above.
					_hand(i + 1).Chips(0).Index = 2
				ElseIf outcome(i) = -1 Then
					' Lost stakes are totalled and cleared; pushed stakes keep their Bet and are
					' counted as returned.
					lost = lost + _hand(i + 1).Bet
					_hand(i + 1).Bet = 0
				Else
					returned = returned + _hand(i + 1).Bet
				End If
			End If
		Next

		Dim s As String = ""
		' Result holds one or two lines: the Win or Lose amounts, plus a Return line when stakes
		' were pushed.
		If returned > 0 Then
			s = "Return :$" & returned.ToString("N2")

			If win > 0 And lost > 0 Then
				MyBase.Result = New String() {"Win: $" & win.ToString("N2") & " lose: $" & lost.ToString("N2"), s}
			ElseIf win > 0 Then
				MyBase.Result = New String() {"Win: $" & win.ToString("N2"), s}
			Else
				MyBase.Result = New String() {"Lose: $" & lost.ToString("N2"), s}
			End If

		Else
			If win > 0 And lost > 0 Then
				MyBase.Result = New String() {"Win: $" & win.ToString("N2"), "Lose: $" & lost.ToString("N2")}
			ElseIf win > 0 Then
				MyBase.Result = New String() {"Win: $" & win.ToString("N2")}
			Else
				MyBase.Result = New String() {"Lose: $" & lost.ToString("N2")}
			End If
		End If

		MyBase.Info(MyBase.Result)
		MyBase.BtnNewGame.Visible = True

		' Profit and pushed stakes reach Bank only here, after Result is built.
		MyBase.Bank = MyBase.Bank + (win + returned)
	End Sub

#End Region

#Region " Others "

	''' <summary>
	''' Called only for hands 0 and 1, the only hands with a Label.
	''' </summary>
	Private Sub setTotalLabel(ByVal index As Integer)
		_hand(index).Label.Text = _hand(index).TotalPoint.ToString
		If Not _hand(index).Label.Visible Then
			_hand(index).Label.Visible = True
		End If
	End Sub

#End Region

	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		' Each BettingHand deletes its label before the controls and the base are disposed.
		For Each h As BettingHand In _hand
			h.Dispose()
		Next

		For Each item As Control In Controls
			item.Dispose()
			item = Nothing
		Next

		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' Keys C, D, N and R fire a button's click handler only while that button is visible, the same
	''' condition the mouse has.
	''' </summary>
	Public Overrides Sub ShortCutKey(ByVal key As Keys)
		Select Case key
			Case Keys.C
				If MyBase.BtnClearBets.Visible Then BtnClearBets_Click(Nothing, Nothing)
			Case Keys.D
				If BtnDeal.Visible Then BtnDeal_Click(Nothing, Nothing)
			Case Keys.N
				If BtnNewGame.Visible Then BtnNewGame_Click(Nothing, Nothing)
			Case Keys.R
				If BtnRebet.Visible Then BtnRebet_Click(Nothing, Nothing)
		End Select
	End Sub

End Class

End Namespace
