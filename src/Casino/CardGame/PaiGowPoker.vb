' Runs a single-player pai gow poker table where the player's seven-card hand is set against a
' dealer's, using one deck with one joker added. Mouse presses on the bet region place or remove
' chips, and Deal starts a worker thread that deals seven cards to each hand and then, on the UI
' thread, sets the dealer's hand the house way and enables the House Way and Done buttons. The
' player then clicks cards to split them into a two-card front hand and a five-card back hand, and
' each completing click is ranked so the front never outranks the back. Done starts a second
' thread that turns over the dealer's cards and then scores both hands and settles the bank.
' ProgramHouseWay groups the seven cards into queues indexed by face value and tries the hand
' checkers from five of a kind down to one pair; each checker takes cards from those shared queues
' and writes the split into a PaiGowPokerHand.
Namespace Casino.CardGame

	Public NotInheritable Class PaiGowPoker
		Inherits CardGame

		''' <summary>
		''' Both buttons stay hidden until dealing finishes. The house way button reuses the Deal
		''' button's bounds, which is free at that point because Deal is hidden while the cards are
		''' being set.
		''' </summary>
		Private WithEvents btnHouseWay As CGButton, btnDone As CGButton
		Private GameSettings As Settings
		''' <summary>
		''' State of a press that began in the bet region: whether one is active, which hand it is
		''' on (always 1 here), and whether the pointer is still inside the target area. OnMouseUp
		''' clears Clicked.
		''' </summary>
		Private Press As ClickState
		''' <summary>
		''' Index 0 is the dealer's hand, which is set by ProgramHouseWay(0) right after dealing.
		''' Index 1 is the player's hand, the only one with a bet region.
		''' </summary>
		Private CardHand(1) As PaiGowPokerHand
		''' <summary>
		''' Set by the house way button and cleared by any manual card move and by a new game.
		''' </summary>
		Private GotHouseWay As Boolean
		Private ResultsBMP As Bitmap
		Private ResultFront As Sprite, ResultBack As Sprite
		''' <summary>
		''' Face values from highest to lowest, with the ace first. CardQueuePoker, hIsFlush and
		''' PlaceFlush scan the queues in this order so that the highest matching cards come out
		''' first. The joker is not listed, so these scans leave it in its own queue.
		''' </summary>
		Private FaceValueOrder() As Integer = {FaceValue.Ace, FaceValue.King, FaceValue.Queen, FaceValue.Jack, FaceValue.Ten, FaceValue.Nine, FaceValue.Eight, FaceValue.Seven, FaceValue.Six, FaceValue.Five, FaceValue.Four, FaceValue.Three, FaceValue.Two}
		''' <summary>
		''' The worker threads go through this to run their callbacks on the control's own thread.
		''' </summary>
		Private ctlInvoke As New ControlInvoker(Me)

		Public Sub New(ByVal limits As Integer)
			' A bare table limit is wrapped in a Settings so that both constructors share one
			' setup path.
			Me.New(New Settings(limits))
		End Sub

		Public Sub New(ByVal settings As Settings)

			MyBase.New(2)
			Me.Text = "Pai Gow Poker"
			Me.GameSettings = settings
			' The bet limits come from the settings, and OnMouseUp enforces them on every chip
			' added or removed.
			Me.BetTotalMin = Me.GameSettings.BetMin
			Me.BetTotalMax = Me.GameSettings.BetMax

			Me.btnHouseWay = New CGButton(Me, "Hous.", Me.BtnDeal.Bounds)
			Me.btnHouseWay.Visible = False
			Me.btnDone = New CGButton(Me, "Done", New Rectangle(162, 222, 38, 20))
			Me.btnDone.Visible = False

			Me.Background = CType(RM.GetObject("PaiGowPokerTable.png"), Bitmap)

			' Nine positions per hand. Slots 0 to 6 are the seven card places in the row. For the
			' player, slots 7 and 8 are the two front-hand places that CardMove uses.
			Dim CardPoints(8) As Point
			For I As Integer = 0 To 4
				CardPoints(I) = New Point((Me.DrawCard.Width(Cards.Draw.Card.Big) + 2) * I, 0)
			Next
			' The dealer's front cards sit in slots 5 and 6, with an extra 8 px gap after the five
			' back cards. With W = 40 they land at 218 and 260, and ProgramHouseWay places the
			' dealer's front cards here.
			CardPoints(5) = New Point(8 + ((Me.DrawCard.Width(Cards.Draw.Card.Big) + 2) * 5), 0)
			CardPoints(6) = New Point(8 + ((Me.DrawCard.Width(Cards.Draw.Card.Big) + 2) * 6), 0)

			Me.CardHand(0) = New PaiGowPokerHand(Me, New Point(8, 8), New Point)
			With Me.CardHand(0)
				.Layers(1, 1, 1)
				' The array is cloned because CardPoints is overwritten below for the player's
				' layout, and each hand needs its own copy.
				.CardLocationsBig = CType(CardPoints.Clone, System.Drawing.Point())
			End With

			For I As Integer = 0 To 6
				' The player's seven row slots are spaced 4 px apart rather than 2.
				CardPoints(I) = New Point((Me.DrawCard.Width(Cards.Draw.Card.Big) + 4) * I, 0)
			Next
			' The two front slots sit 50 px above the row. Slot 7 ends at x = 110 and slot 8
			' starts at x = 114, which leaves a 4 px gap between the two front cards.
			CardPoints(7) = New Point(110 - Me.DrawCard.Width(Cards.Draw.Card.Big), -50)
			CardPoints(8) = New Point(114, -50)

			Me.CardHand(1) = New PaiGowPokerHand(Me, New Point(8, 164), New Point(113, 71))
			With Me.CardHand(1)
				.Layers(1, 1, 1)
				' Presses inside this rectangle are what place and remove chips in the mouse
				' handlers.
				.BetRegion = New Rectangle(100, 60, 40, 40)
				.CardLocationsBig = CType(CardPoints.Clone, System.Drawing.Point())
				.Text = New String() {"Bet", "Odds 1:1, 5% commission"}
			End With

			Me.ResultsBMP = CType(RM.GetObject("CaribbeanPokerResultLabels.png"), Bitmap)
			' Each result sprite has three frames. ShowBackHandResults sets index 1 when the
			' player wins that hand and index 2 when the banker does. The front label sits above
			' the back label.
			Me.ResultFront = New Sprite(Me.ResultsBMP, 3, 1, Me)
			Me.ResultFront.Visible = False
			Me.ResultFront.Location = New Point(90, 137)
			Me.ResultBack = New Sprite(Me.ResultsBMP, 3, 1, Me)
			Me.ResultBack.Visible = False
			Me.ResultBack.Location = New Point(90, 187)

			Me.Deck = New Cards.Deck(1)
			' The single joker is what the joker handling in ValidateHouseWay, hIsStraight,
			' hIsFlush and CardQueuePoker works with. The deck is shuffled again on each new game
			' through Shuffle(0).
			Me.Deck.AddJokers(1)
			Me.Deck.Shuffle()

			Draw()

			Me.Update()

		End Sub

		''' <summary>
		''' The click means different things depending on the state of the buttons. With both Deal
		''' and Rebet hidden, the cards are on the table and a click on one of the player's seven
		''' cards moves it between the front and back hands. Otherwise a press on the bet region
		''' starts a chip placement that OnMouseUp completes.
		''' </summary>
		Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)

			If Me.ClicksDisabled Then Exit Sub

			If Not Me.BtnDeal.Visible AndAlso Not Me.BtnRebet.Visible Then
				' Setting the hands.
				For I As Integer = 0 To 6
					' Only the first card under the pointer is handled, because of the Exit For
					' below.
					If Me.CardHand(1).Cards(I).Bounds.Contains(e.X, e.Y) Then
						' Validate.
						If Me.ValidateHouseWay(I) Then
							Me.CardHand(1).CardMove(I)
						Else
							MsgBox("Your 2nd Highest hand cannot rank" & ControlChars.CrLf & "higher than your Highest hand.")
						End If
						Me.GotHouseWay = False
						' Done needs exactly two front cards. When a front card is taken back,
						' Done is disabled again and the house way button is re-enabled, so the
						' player can go back to the house arrangement.
						If Me.CardHand(1).FrontCardTotal = 2 Then
							Me.btnDone.Enabled = True
						Else
							If Me.btnDone.Enabled Then
								Me.btnDone.Enabled = False
								If (Not Me.btnHouseWay.Enabled) Then Me.btnHouseWay.Enabled = True
							End If
						End If
						Exit For
					End If
				Next
			Else
				' Betting.
				If Me.CardHand(1).BetRegion.Contains(e.X, e.Y) Then
					Me.Press.Clicked = True
					Me.Press.Hand = 1
				End If

				' A press outside the bet region only shows the table limits, and OnMouseUp
				' returns early because no press is recorded.
				If Not Me.Press.Clicked Then
					Me.Info("Min: $" & Me.BetTotalMin & ", Max: $" & Me.BetTotalMax.ToString("N0"))
				Else
					' The placeholder previews the chip at the bet spot. It shows the frame of the
					' existing chip when there is one, and frame 0 when there is no bet yet but a
					' chip value is selected.
					If Me.CardHand(Me.Press.Hand).Bet > 0 OrElse Me.Bet > 0 Then
						If Me.CardHand(Me.Press.Hand).Bet > 0 Then
							Me.ChipPlaceHolder.Index = Me.CardHand(Me.Press.Hand).Chips(0).Index
						Else
							Me.ChipPlaceHolder.Index = 0
						End If
						Me.ChipPlaceHolder.Location = Me.CardHand(Me.Press.Hand).ChipsLocation(0)
						Me.ChipPlaceHolder.Visible = True
					End If

					' Display bet or hand text info.
					Me.Info(Me.CardHand(Me.Press.Hand).Text)

				End If

			End If

		End Sub

		''' <summary>
		''' Runs only while a press is active. It tracks the pointer leaving and re-entering the
		''' target area, so that a release outside the area cancels the action in OnMouseUp.
		''' </summary>
		Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

			If Not Me.Press.Clicked Then
				Exit Sub
			End If
			If Not Me.BtnDeal.Visible AndAlso Not Me.BtnRebet.Visible Then
				If Me.Press.WithinBounds Then
					' The card-setting branch updates the info text only when the pointer comes
					' back into the hand. It shows the result once the game is over, and the bet
					' amount before that.
					If Not Me.CardHand(Me.Press.Hand).Contains(e.X, e.Y) Then
						Me.Press.WithinBounds = False
					End If
				Else
					If Me.CardHand(Me.Press.Hand).Contains(e.X, e.Y) Then
						Me.Press.WithinBounds = True
						If Me.BtnNewGame.Visible Then
							Me.Info(Me.CardHand(Me.Press.Hand).Result)
						Else
							Me.Info("Bet: $" & Me.CardHand(Me.Press.Hand).Bet)
						End If
					End If
				End If
			Else
				' Betting
				If Me.Press.WithinBounds Then
					' On leaving the bet region the placeholder switches to frame 2 and stays
					' visible until release.
					If Not Me.CardHand(Me.Press.Hand).BetRegion.Contains(e.X, e.Y) Then
						Me.Press.WithinBounds = False
						If Me.ChipPlaceHolder.Visible Then Me.ChipPlaceHolder.Index = 2
					End If
				Else
					If Me.CardHand(Me.Press.Hand).BetRegion.Contains(e.X, e.Y) Then
						Me.Press.WithinBounds = True
						' Toggle the chip placeholder.
						If Me.ChipPlaceHolder.Visible Then Me.ChipPlaceHolder.Index = 2
						' On re-entering, the placeholder goes back to the chip preview that
						' OnMouseDown shows.
						If Me.CardHand(Me.Press.Hand).Bet > 0 Then
							Me.ChipPlaceHolder.Index = Me.CardHand(Me.Press.Hand).Chips(0).Index
						Else
							Me.ChipPlaceHolder.Index = 0
						End If
						Me.ChipPlaceHolder.Visible = True
					End If
				End If

			End If

		End Sub

		''' <summary>
		''' Completes a press. In betting mode, a release inside the bet region removes chips when
		''' the remove mode is set, and adds the current chip value otherwise. A release outside the
		''' region only hides the placeholder.
		''' </summary>
		Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)

			If Not Me.Press.Clicked Then
				Exit Sub
			End If
			If Me.ChipPlaceHolder.Visible Then Me.ChipPlaceHolder.Visible = False

			If Not Me.BtnDeal.Visible AndAlso Not Me.BtnRebet.Visible Then
				If Me.BtnNewGame.Visible Then
					Me.Info(Me.Result)
				Else
					If Me.Press.WithinBounds Then Me.Info("")
				End If
			ElseIf Me.Press.WithinBounds Then
				Dim temp As Integer
				' Removal takes the whole bet in remove-all mode, and otherwise the current chip
				' value, capped at the bet. If the remainder would be above zero but below the
				' minimum, the whole bet is removed. For example, with a minimum of 5, a bet of 8
				' and a chip of 5, the remainder would be 3, so all 8 go back to the bank.
				If Me.RemoveChip AndAlso (Me.CardHand(Me.Press.Hand).Bet > 0) Then
					Me.SoundPlayChip()

					With Me.CardHand(Me.Press.Hand)
						If Me.RemoveAllChips Then
							temp = .Bet
						Else
							temp = Me.Bet
						End If
						If temp > .Bet Then temp = .Bet
						If (.Bet - temp <> 0) AndAlso (.Bet - temp < Me.BetTotalMin) Then temp = .Bet
						.Bet -= temp
						Me.Bank += temp
						Me.BetTotal -= temp
						' The chip sprite flips between frames 0 and 1 on each change while a bet
						' remains.
						If .Bet > 0 Then .Chips(0).Index = (.Chips(0).Index + 1) Mod 2
					End With

					' Hides clearbets and shows rebet if no bets are on the table.
					If Me.BetTotal = 0 Then
						Me.BtnClearBets.Visible = False
						If Me.Rebet.Count > 0 Then
							Me.BtnDeal.Visible = False
							Me.BtnRebet.Visible = True
						End If
					End If
				Else
					' Adding a chip is refused with the disabled sound when the bet is already at
					' the maximum or the bank cannot cover the amount.
					If Me.Bet <> 0 Then

						With Me.CardHand(Me.Press.Hand)
							If .Bet = Me.BetTotalMax Then
								Me.SoundPlayDisabled()
							Else
								temp = Me.Bet
								' The first chip is raised to the table minimum, and any chip is
								' cut so the bet cannot pass the maximum. With a minimum of 5 and
								' a maximum of 100, a 1 chip on an empty spot becomes 5, and a 5
								' chip on a bet of 98 becomes 2.
								If (.Bet = 0) AndAlso (temp < Me.BetTotalMin) Then temp = Me.BetTotalMin
								If (temp + .Bet) > Me.BetTotalMax Then temp = (Me.BetTotalMax - .Bet)
								If temp > Me.Bank Then
									Me.SoundPlayDisabled()
								Else

									Me.SoundPlayChip()
									If .Bet = 0 Then
										' The chip sprite is created only for the first chip.
										' Later chips just flip its frame.
										.Chips(0) = New Sprite(Me.Chip, 4, 1, Me)
										.Chips(0).Location = .ChipsLocation(0)
									Else
										.Chips(0).Index = (.Chips(0).Index + 1) Mod 2
									End If
									.Bet += temp
									Me.Bank -= temp
									Me.BetTotal += temp

									If Me.BtnRebet.Visible Then
										Me.BtnRebet.Visible = False
										Me.BtnDeal.Visible = True
									End If

									If Not Me.BtnClearBets.Visible Then Me.BtnClearBets.Visible = True

								End If
							End If
						End With
					End If
				End If
				' After any change to a bet, the prompt follows the total: place a bet when it is
				' zero, deal otherwise.
				If Me.BetTotal = 0 Then
					Me.Info(CardGame.MSG_PLACE_BET)
				Else
					Me.Info(CardGame.MSG_DEAL)
				End If

			End If

			Me.Press.Clicked = False

		End Sub

		''' <summary>
		''' Returns False only when the clicked back card would become the second front card and the
		''' resulting front hand would outrank the resulting back hand. To decide, it writes the
		''' would-be split into the hand's FrontCards and BackCards and sets both rankings. Those
		''' arrays and rankings stay on the hand, and ShowBackHandResults later compares them with
		''' the dealer's.
		''' </summary>
		Private Function ValidateHouseWay(ByVal clickedCardNo As Integer) As Boolean
			If Me.CardHand(1).FrontCardTotal = 1 AndAlso Not Me.CardHand(1).IsAtFront(clickedCardNo) Then
				' Check that the new front hand does not rank higher than the back hand.
				Dim backCardCnt As Integer, frontCardCnt As Integer

				' Split the cards into the front and back hands as they would be after the move.
				For I As Integer = 0 To 6
					' Cards are split in index order. For example, with card 3 already in front
					' and card 5 clicked, the front gets cards 3 and 5 and the back gets cards 0,
					' 1, 2, 4 and 6.
					If Me.CardHand(1).IsAtFront(I) Then
						Me.CardHand(1).FrontCards(frontCardCnt) = Me.CardHand(1).Cards(I)
						frontCardCnt += 1
					Else
						If I = clickedCardNo Then
							Me.CardHand(1).FrontCards(frontCardCnt) = Me.CardHand(1).Cards(I)
							frontCardCnt += 1
						Else
							Me.CardHand(1).BackCards(backCardCnt) = Me.CardHand(1).Cards(I)
							backCardCnt += 1
						End If
					End If
				Next

				Dim jkCardSlotIndex As Integer = -1 ' Keep track of joker position slot.
				' A joker in the front hand counts as an ace.
				For I As Integer = 0 To 1
					If CardHand(1).FrontCards(I).FaceValue = FaceValue.Joker Then
						CardHand(1).FrontCards(I) = New Cards.Deck.Card(Suit.Spades, FaceValue.Ace)
						jkCardSlotIndex = I
						Exit For
					End If
				Next

				' Sort front cards.
				If Cards.Poker.CompareCard(CardHand(1).FrontCards(0), CardHand(1).FrontCards(1)) = -1 Then
					' Swap order.
					Dim hold As Cards.Deck.Card = CardHand(1).FrontCards(0)
					CardHand(1).FrontCards(0) = CardHand(1).FrontCards(1)
					CardHand(1).FrontCards(1) = hold
				End If

				' A two-card hand can only be a pair or a high card.
				If CardHand(1).FrontCards(0).FaceValue = CardHand(1).FrontCards(1).FaceValue Then
					CardHand(1).FrontRanking = Cards.Poker.Rank.OnePair
				Else
					CardHand(1).FrontRanking = Cards.Poker.Rank.HighCard
				End If

				' Look for a joker in the back hand.
				Dim usingJoker As Boolean = False
				' The back hand is searched only when the joker was not already used in front, and
				' usingJoker becomes true only when a joker is found there.
				If jkCardSlotIndex = -1 Then
					For I As Integer = 0 To 4
						If CardHand(1).BackCards(I).FaceValue = FaceValue.Joker Then jkCardSlotIndex = I : usingJoker = True : Exit For
					Next
				End If

				If Not usingJoker Then
					' Standard.
					Dim hd As New Cards.Poker(CardHand(1).BackCards, True)
					CardHand(1).BackRanking = hd.Ranking
					CardHand(1).BackCards = hd.Cards
				Else
					' Using Joker.
					Dim jokerSuit As Suit
					If jkCardSlotIndex = 0 Then
						jokerSuit = CardHand(1).BackCards(1).Suit
					Else
						jokerSuit = CardHand(1).BackCards(0).Suit
					End If
					Dim CombinationToMake(4) As Cards.Deck.Card
					CardHand(1).BackCards(jkCardSlotIndex) = New Cards.Deck.Card(jokerSuit, FaceValue.Ace)
					' The ace version is the starting combination, but the ranking is reset to
					' high card, so the Ace pass of the loop re-accepts it whenever it ranks above
					' that.
					CardHand(1).BackRanking = Cards.Poker.Rank.HighCard
					Dim hd As New Cards.Poker(CardHand(1).BackCards, True)
					CombinationToMake = hd.Cards
					For FaceValueIncrementer As FaceValue = FaceValue.Ace To FaceValue.King
						' Try the joker as each face value from ace to king.
						CardHand(1).BackCards(jkCardSlotIndex) = New Cards.Deck.Card(jokerSuit, FaceValueIncrementer)
						hd = New Cards.Poker(CardHand(1).BackCards, True)
						' The joker may only stand in as an ace, or to complete a straight or a flush.
						If hd.Ranking > CardHand(1).BackRanking Then
							If FaceValueIncrementer = FaceValue.Ace OrElse hd.Ranking = Cards.Poker.Rank.RoyalFlush OrElse hd.Ranking = Cards.Poker.Rank.Straight OrElse hd.Ranking = Cards.Poker.Rank.StraightFlush OrElse hd.Ranking = Cards.Poker.Rank.RoyalFlush Then
								Me.CardHand(1).BackRanking = hd.Ranking
								CombinationToMake = hd.Cards
							End If
						End If
					Next
					' The back hand is the best one the joker makes, ordered highest first.
					CardHand(1).BackCards = CombinationToMake
				End If

				' A strictly higher back ranking always passes and a strictly lower one always
				' fails. Only equal rankings reach the tie-break.
				If (CardHand(1).BackRanking > CardHand(1).FrontRanking) Then
					Return True
				ElseIf (CardHand(1).BackRanking < CardHand(1).FrontRanking) Then
					Return False
				Else
					' With both hands holding one pair, the back hand's pair value is the first
					' face value seen twice while scanning the back cards. The move passes when
					' that pair is at least as high as the front pair, which FrontCards(0)
					' represents.
					If CardHand(1).BackRanking = Cards.Poker.Rank.OnePair Then
						' Equal Pair.
						' Compare the pair's face value of the back hand with the front hand.
						Dim valueRef(13) As Integer
						For I As Integer = 0 To 4
							If valueRef(CardHand(1).BackCards(I).FaceValue) = 1 Then
								Return (Cards.Poker.CompareCard(CardHand(1).BackCards(I), (CardHand(1).FrontCards(0))) >= 0)
							End If
							valueRef(CardHand(1).BackCards(I).FaceValue) += 1
						Next
						Return True
					Else
						' For equal high-card hands, the first two cards of each hand are compared
						' in order, and a full tie lets the move through.
						Dim flag As Integer
						For I As Integer = 0 To 1
							flag = Cards.Poker.CompareCard(CardHand(1).BackCards(I), CardHand(1).FrontCards(I))
							If flag = 1 Then
								Return True
							ElseIf flag = -1 Then
								Return False
							End If
						Next
						Return True
					End If
				End If
			End If
			Return True
		End Function

		''' <summary>
		''' Clears only the player's bet and the table total.
		''' </summary>
		Private Sub BtnClearBets_Clicked() Handles MyBase.ButtonClearBets_Clicked
			' Clear the player's bet.
			CardHand(1).Bet = 0
			Me.BetTotal = 0
		End Sub

		Private Sub BtnDeal_Clicked() Handles MyBase.ButtonDeal_Clicked
			' Clicks stay disabled through the deal, and EnableHouseWaySwitching turns them back
			' on once the cards are set.
			Me.ClicksDisabled = True
			Me.BtnClearBets.Visible = False
			Me.BtnDeal.Visible = False

			Me.Rebet.Clear()
			' The bet is stored under key 1, which BtnRebet_Clicked reads back.
			Me.Rebet.Add(1, Me.BetTotal)

			' Flips the dealer's card colour for each deal.
			CardHand(0).RedCards = Not CardHand(0).RedCards

			Me.Info("Dealing…")
			Me.Thread = New System.Threading.Thread(AddressOf ThdRunDealing)
			Me.Thread.Start()
		End Sub

		''' <summary>
		''' Runs on a worker thread. It turns over the dealer's seven cards 125 ms apart and then
		''' hands scoring to the UI thread. If a close is requested it stops early and no results
		''' are shown.
		''' </summary>
		Private Sub ThdRunRevealDealer()
			Me.ThreadRunning = True
			Dim delay As Integer = 125
			For I As Integer = 0 To 6
				Me.CardHand(0).TurnOverCard(I)
				System.Threading.Thread.Sleep(delay)
				If Me.ThreadCloseRequested Then Me.ThreadRunning = False : Exit Sub
			Next
			Me.ctlInvoke.Invoke(AddressOf ShowBackHandResults, New Object() {})
			Me.ThreadRunning = False
		End Sub

		''' <summary>
		''' Runs on a worker thread. It deals the player's seven cards 250 ms apart, then the
		''' dealer's seven cards 125 ms apart, and stops without setting the hands if a close is
		''' requested between cards.
		''' </summary>
		Private Sub ThdRunDealing()
			Me.ThreadRunning = True

			Me.CardHand(0).CardsToBig()
			Me.CardHand(1).CardsToBig()

			For J As Integer = 0 To 6
				Me.CardHand(1).AddCard(False) = Me.Deck.Deal()
				System.Threading.Thread.Sleep(250)
				If Me.ThreadCloseRequested Then Me.ThreadRunning = False : Exit Sub
			Next
			Dim delay As Integer = 125
			For J As Integer = 0 To 6
				Me.CardHand(0).AddCard(True) = Me.Deck.Deal()
				System.Threading.Thread.Sleep(delay)
				If Me.ThreadCloseRequested Then Me.ThreadRunning = False : Exit Sub
			Next

			' The three callbacks run in this order on the UI thread. The dealer's split is fixed
			' before the player's clicks are enabled.
			Me.ctlInvoke.Invoke(AddressOf ArrangeDealerHand, New Object() {})
			Me.ctlInvoke.Invoke(AddressOf CallInfo, New Object() {""})
			Me.ctlInvoke.Invoke(AddressOf EnableHouseWaySwitching, New Object() {})

			Me.ThreadRunning = False
		End Sub

		''' <summary>
		''' Done starts disabled because the player has no front cards yet, and OnMouseDown or the
		''' house way button enables it.
		''' </summary>
		Private Sub EnableHouseWaySwitching(ByVal parms() As Object)
			Me.ClicksDisabled = False
			Me.btnHouseWay.Enabled = True
			Me.btnHouseWay.Visible = True
			Me.btnDone.Enabled = False
			Me.btnDone.Visible = True
		End Sub

		''' <summary>
		''' Scores the player's front hand against the dealer's front hand, then the back hands. The
		''' higher ranking wins. Equal rankings compare the cards position by position with
		''' CardCompare, where the joker counts as an ace, and a complete tie goes to the banker.
		''' The player wins only by taking both hands, loses by losing both, and otherwise pushes.
		''' </summary>
		Private Sub ShowBackHandResults(ByVal parms() As Object)
			Me.Info("")

			' Check win\lose.
			Dim lost As Single
			' Win amount.
			Dim winAmount As Double
			' Returned stake.
			Dim returned As Double
			' Hands won.
			Dim BankerWon As Integer, PlayerWon As Integer
			Dim compared As Integer
			If CardHand(1).FrontRanking > CardHand(0).FrontRanking Then
				PlayerWon += 1
				Me.ResultFront.Index = 1
			Else
				If CardHand(1).FrontRanking = CardHand(0).FrontRanking Then
					Dim resolved As Boolean = False
					For I As Integer = 0 To 1
						compared = CardCompare(CardHand(1).FrontCards(I), CardHand(0).FrontCards(I))
						If compared = 1 Then
							resolved = True
							PlayerWon += 1
							Me.ResultFront.Index = 1
							Exit For
						ElseIf compared = -1 Then
							resolved = True
							BankerWon += 1
							Me.ResultFront.Index = 2
							Exit For
						End If
					Next
					If Not resolved Then
						BankerWon += 1
						Me.ResultFront.Index = 2
					End If
				Else
					BankerWon += 1
					Me.ResultFront.Index = 2
				End If
			End If

			If CardHand(1).BackRanking > CardHand(0).BackRanking Then
				PlayerWon += 1
				Me.ResultBack.Index = 1
			Else
				If CardHand(1).BackRanking = CardHand(0).BackRanking Then
					Dim resolved As Boolean = False
					For I As Integer = 0 To 4
						compared = CardCompare(CardHand(1).BackCards(I), CardHand(0).BackCards(I))
						If compared = 1 Then
							resolved = True
							PlayerWon += 1
							Me.ResultBack.Index = 1
							Exit For
						ElseIf compared = -1 Then
							resolved = True
							BankerWon += 1
							Me.ResultBack.Index = 2
							Exit For
						End If
					Next
					If Not resolved Then
						BankerWon += 1
						ResultBack.Index = 2
					End If
				Else
					BankerWon += 1
					ResultBack.Index = 2
				End If
			End If

			Me.ResultFront.Visible = True
			Me.ResultBack.Visible = True
			' A win pays 95% of the bet, taking a 5% commission, and returns the stake. For
			' example, a bet of 20 wins 19.00 and adds 39 to the bank.
			If PlayerWon = 2 Then
				' Player win.
				winAmount = CardHand(1).Bet * 0.95F
				returned = CardHand(1).Bet
				Me.Result = New String() {"Win: $" & winAmount.ToString("N2")}
				' Wins lights.
				CardHand(1).Chips(0).Index = 2
				Me.VoicePlay("vYouWin", False)
			ElseIf BankerWon = 2 Then
				' On a loss nothing is returned, because the stake already left the bank when the
				' chips were placed.
				lost = CardHand(1).Bet
				Me.Result = New String() {"Lose: $" & lost.ToString("N2")}
				CardHand(1).Bet = 0
				Me.VoicePlay("vDealerWins", False)
			Else
				returned = CardHand(1).Bet
				Me.Result = New String() {"Push"}
				Me.VoicePlay("vPush", False)
			End If

			Me.Info(Me.Result)

			Me.BtnNewGame.Visible = True
			' Only a win or a push adds anything here, since both amounts stay zero on a loss.
			Me.Bank += (winAmount + returned)

		End Sub

		''' <summary>
		''' Clears the front slots and result labels and reshuffles before the next round.
		''' </summary>
		Private Sub BtnNewGame_Clicked() Handles MyBase.ButtonNewGame_Clicked
			Me.ClicksDisabled = False
			Me.GotHouseWay = False
			Me.ResultFront.Visible = False
			Me.ResultBack.Visible = False
			Me.CardHand(0).Reset()
			Me.CardHand(1).Reset()
			Me.Shuffle(0)
		End Sub

		''' <summary>
		''' Restores the bet recorded at the last deal, but only if the bank covers it. Deal is
		''' shown either way.
		''' </summary>
		Private Sub BtnRebet_Clicked() Handles MyBase.ButtonRebet_Clicked
			Dim usedPrevBet As Integer = CInt(Me.Rebet.Item(1))
			If Me.Bank >= usedPrevBet Then
				Me.SoundPlayChip()
				Me.CardHand(1).Bet = usedPrevBet
				Me.CardHand(1).Chips(0) = New Sprite(Me.Chip, 4, 1, Me)
				CardHand(1).Chips(0).Location = CardHand(1).ChipsLocation(0)

				Me.BtnClearBets.Visible = True
				Me.BetTotal = usedPrevBet
				Me.Bank -= usedPrevBet
				Me.Update()
			End If
			Me.BtnDeal.Visible = True
		End Sub

		''' <summary>
		''' Ends card setting, so the buttons are hidden and clicks stay disabled until a new game.
		''' The two scans reposition the player's end cards before the reveal thread starts.
		''' </summary>
		Private Sub BtnDone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDone.Click

			Me.btnDone.Visible = False
			Me.btnHouseWay.Visible = False
			Me.ClicksDisabled = True

			' Make sure the first and last slots hold back hand cards.
			Dim cardIndex As Integer
			Dim pointCard As Point
			Dim hnd As PaiGowPokerHand = Me.CardHand(1)
			' When card 0 is in the back, the scan checks cards 1 to 5 for the first one in front,
			' then moves card 0 to that card's row position.
			If Not Me.CardHand(1).IsAtFront(0) Then
				cardIndex = 1
				Do
					If Me.CardHand(1).IsAtFront(cardIndex) Then
						With hnd
							pointCard = New Point(hnd.CardLocationsBig(cardIndex).X + hnd.Location.X, hnd.CardLocationsBig(cardIndex).Y + hnd.Location.Y)
							Me.CardHand(1).CardMove(0, pointCard)
						End With
						Exit Do
					Else
						cardIndex += 1
					End If
				Loop Until (cardIndex = 6)
			End If

			' In the same way, when card 6 is in the back, the scan checks cards 5 down to 1 for
			' the last one in front, then moves card 6 to that card's row position.
			If Not Me.CardHand(1).IsAtFront(6) Then
				cardIndex = 5
				Do
					If Me.CardHand(1).IsAtFront(cardIndex) Then
						With hnd
							pointCard = New Point(hnd.CardLocationsBig(cardIndex).X + hnd.Location.X, hnd.CardLocationsBig(cardIndex).Y + hnd.Location.Y)
							Me.CardHand(1).CardMove(6, pointCard)
						End With
						Exit Do
					Else
						cardIndex -= 1
					End If
				Loop Until (cardIndex = 0)
			End If

			Me.Thread = New System.Threading.Thread(AddressOf ThdRunRevealDealer)
			Me.Thread.Start()

		End Sub

		Private Sub BtnHouseWay_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHouseWay.Click

			' The house way always selects two front cards, so Done can be enabled right away.
			Me.btnHouseWay.Enabled = False
			If Not Me.btnDone.Enabled Then Me.btnDone.Enabled = True

			Me.GotHouseWay = True
			' Any front cards go back first, so that ProgramHouseWay starts from all seven cards
			' in the row.
			Me.CardHand(1).MoveAllToback()

			Me.ProgramHouseWay(1)

		End Sub

		Private Sub ArrangeDealerHand(ByVal parms() As Object)
			Me.ProgramHouseWay(0)
		End Sub

		''' <summary>
		''' Sets hand handNo the house way. The seven cards are queued by face value, with aces in
		''' queue 1 and the joker in queue 14. The checkers run from the strongest combination down,
		''' and the first one that returns True decides the split. A checker that returns False
		''' leaves the queues as it found them, so the next checker sees all seven cards.
		''' HandOnePair always returns True, which ends the chain.
		''' </summary>
		Private Sub ProgramHouseWay(ByVal handNo As Integer)
			' Group the cards by face value.
			Dim faceValuesOrdered() As Cards.Deck.Card = Me.CardHand(handNo).ToArray
			Dim handSet As Boolean

			Dim totalFaceValues(14) As Queue
			For LoopCnt As FaceValue = FaceValue.Ace To FaceValue.Joker
				totalFaceValues(LoopCnt) = New Queue
			Next

			For LoopCnt As Integer = 0 To 6
				totalFaceValues(faceValuesOrdered(LoopCnt).FaceValue).Enqueue(faceValuesOrdered(LoopCnt))
			Next

			' Check for the highest ranks.
			handSet = False
			If Not handSet Then
				handSet = HandPokerCheckFive(totalFaceValues, handNo)
			End If
			If Not handSet Then
				handSet = HandPokerCheckFour(totalFaceValues, handNo)
			End If
			If Not handSet Then
				handSet = HandPokerCheckThree(totalFaceValues, handNo)
			End If
			If Not handSet Then
				handSet = HandTwoPair(totalFaceValues, handNo)
			End If
			' When a flush exists, its split is saved and a straight is also tried. The straight
			' is kept only if its front hand is better: a higher first card, or an equal first
			' card and a higher second card. For example, a flush that leaves a front of 9 and 4
			' loses to a straight that leaves a front of K and 3.
			If Not handSet Then
				handSet = hIsFlush(totalFaceValues, handNo)
				If handSet Then
					' Use the straight instead only if it leaves a higher front hand.
					Dim savedFront(1) As Cards.Deck.Card
					Dim savedBack(4) As Cards.Deck.Card
					Me.CardHand(handNo).FrontCards.CopyTo(savedFront, 0)
					Me.CardHand(handNo).BackCards.CopyTo(savedBack, 0)
					Dim savedFrontRanking As Cards.Poker.Rank = Me.CardHand(handNo).FrontRanking
					Dim savedBackRanking As Cards.Poker.Rank = Me.CardHand(handNo).BackRanking
					Dim savedJokerFace As Cards.Deck.Card = Me.CardHand(handNo).JokerCardFace

					' Front Hand.
					If Me.hIsStraight(totalFaceValues, handNo) Then
						If CardCompare(savedFront(0), Me.CardHand(handNo).FrontCards(0)) > 0 Then
							handSet = False
						ElseIf CardCompare(savedFront(0), Me.CardHand(handNo).FrontCards(0)) = 0 AndAlso CardCompare(savedFront(1), Me.CardHand(handNo).FrontCards(1)) >= 0 Then
							handSet = False
						End If
					End If
					If Not handSet Then
						savedFront.CopyTo(Me.CardHand(handNo).FrontCards, 0)
						savedBack.CopyTo(Me.CardHand(handNo).BackCards, 0)
						Me.CardHand(handNo).FrontRanking = savedFrontRanking
						Me.CardHand(handNo).BackRanking = savedBackRanking
						Me.CardHand(handNo).JokerCardFace = savedJokerFace
					End If
					' The result counts as set either way, because the flush split is restored
					' whenever the straight is not better.
					handSet = True
				End If
			End If
			If Not handSet Then
				handSet = Me.hIsStraight(totalFaceValues, handNo)
			End If

			If Not handSet Then
				handSet = HandOnePair(totalFaceValues, handNo)
			End If

			' For the player, the row cards that match the two chosen front cards are moved into
			' the front slots, and the rest stay in the row.
			If handNo = 1 Then
				Dim card As Cards.Deck.Card, cnt As Integer
				' Move the front hand cards of the player.
				With Me.CardHand(1)
					For cnt = 0 To 6
						card = Me.CardHand(1).Cards(cnt)
						If card.IsSameAs(.FrontCards(0)) Then
							Me.CardHand(1).CardMove(cnt)
						Else
							card = Me.CardHand(1).Cards(cnt)
							If card.IsSameAs(.FrontCards(1)) Then
								Me.CardHand(1).CardMove(cnt)
							End If
						End If
					Next
				End With
			Else
				' For the dealer, the arrangement is written straight into the row. The back cards
				' fill slots 0 to 4 and the front cards fill slots 5 and 6, which sit after the
				' gap set up in the constructor.
				Dim newPnt As Point, card As Cards.Deck.Card
				With Me.CardHand(0)
					For cardCnt As Integer = 0 To 4
						card = .BackCards(cardCnt)
						newPnt = New Point(.CardLocationsBig(cardCnt).X + .Location.X, .CardLocationsBig(cardCnt).Y + .Location.Y)
						card.Location = newPnt
						.Cards(cardCnt) = card
					Next
					card = .FrontCards(0)
					newPnt = New Point(.CardLocationsBig(5).X + .Location.X, .CardLocationsBig(5).Y + .Location.Y)
					card.Location = newPnt
					.Cards(5) = card
					card = .FrontCards(1)
					newPnt = New Point(.CardLocationsBig(6).X + .Location.X, .CardLocationsBig(6).Y + .Location.Y)
					card.Location = newPnt
					.Cards(6) = card
				End With
			End If
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			Me.ResultsBMP = Nothing
			Me.CardHand(0).Dispose()
			Me.CardHand(1).Dispose()
			For Each ctl As Control In Me.Controls
				ctl.Dispose()
				ctl = Nothing
			Next
			MyBase.Dispose(disposing)
		End Sub

		''' <summary>
		''' Returns 1, 0 or -1 by face value only, ignoring suit. The joker counts as an ace, and
		''' the ace beats every other value.
		''' </summary>
		Private Function CardCompare(ByVal cd1 As Cards.Deck.Card, ByVal cd2 As Cards.Deck.Card) As Integer
			Dim fv1 As FaceValue = cd1.FaceValue, fv2 As FaceValue = cd2.FaceValue

			If fv1 = FaceValue.Joker Then fv1 = FaceValue.Ace
			If fv2 = FaceValue.Joker Then fv2 = FaceValue.Ace

			If fv1 = fv2 Then
				Return 0
			ElseIf fv1 = FaceValue.Ace Then
				Return 1
			ElseIf fv2 = FaceValue.Ace Then
				Return -1
			ElseIf fv1 > cd2.FaceValue Then
				Return 1
			Else
				Return -1
			End If
		End Function

		''' <summary>
		''' Builds new queues 1 to 14 holding the same cards in the same order, and leaves index 0
		''' empty. Callers can dequeue from the copy to try an arrangement without changing the
		''' counts in the original queues.
		''' </summary>
		Private Function CopyTotalFaceValues(ByVal totals() As Queue) As Queue()
			Dim cpTotals(14) As Queue
			For I As Integer = 1 To 14
				If totals(I).Count > 0 Then
					Dim temp((totals(I).Count - 1)) As Cards.Deck.Card
					totals(I).ToArray.CopyTo(temp, 0)
					cpTotals(I) = New Queue(temp)
				Else
					cpTotals(I) = New Queue
				End If
			Next
			Return cpTotals
		End Function

		''' <summary>
		''' Each key acts only when its button is visible, so keys cannot skip a step that the
		''' buttons do not allow.
		''' </summary>
		Public Overrides Sub ShortCutKey(ByVal key As System.Windows.Forms.Keys)
			Select Case key
				Case System.Windows.Forms.Keys.C
					If Me.BtnClearBets.Visible Then Me.BtnClearBets_Click(Nothing, Nothing)
				Case System.Windows.Forms.Keys.D
					If Me.BtnDeal.Visible Then Me.BtnDeal_Click(Nothing, Nothing)
				Case System.Windows.Forms.Keys.H
					If Me.btnHouseWay.Visible Then Me.BtnHouseWay_Click(Nothing, Nothing)
				Case System.Windows.Forms.Keys.N
					If Me.BtnNewGame.Visible Then Me.BtnNewGame_Click(Nothing, Nothing)
				Case System.Windows.Forms.Keys.R
					If Me.BtnRebet.Visible Then Me.BtnRebet_Click(Nothing, Nothing)
			End Select
		End Sub

		''' <summary>
		''' Empties the queues into one array, highest first. A lone ace comes first, then queues 14
		''' down to 2, so the joker comes before the king. For example, one ace, the joker, a king
		''' and a 7 give A, joker, K, 7.
		''' </summary>
		Private Function DequeueAllCards(ByVal totals() As Queue) As Cards.Deck.Card()
			Dim values As New Queue, temp() As Cards.Deck.Card
			If totals(1).Count = 1 Then values.Enqueue(totals(1).Dequeue)
			For E As Integer = 14 To 2 Step -1
				If totals(E).Count > 0 Then
					For I As Integer = 0 To (totals(E).Count - 1)
						values.Enqueue(totals(E).Dequeue)
					Next
				End If
			Next

			ReDim temp(values.Count - 1)
			values.ToArray.CopyTo(temp, 0)
			Return temp
		End Function

		''' <summary>
		''' Handles only the case of four aces plus the joker, and does not touch the queues
		''' otherwise.
		''' </summary>
		Private Function HandPokerCheckFive(ByVal totals() As Queue, ByVal handNo As Integer) As Boolean
			If (totals(1).Count = 4) AndAlso (totals(14).Count = 1) Then
				' Four aces and the joker.
				With Me.CardHand(handNo)
					If totals(13).Count = 2 Then
						' Five aces in the back, the pair of kings in front.
						.BackCards(0) = CType(totals(14).Dequeue, Cards.Deck.Card)
						totals(1).ToArray.CopyTo(.BackCards, 1)
						totals(13).ToArray.CopyTo(.FrontCards, 0)
						.FrontRanking = Cards.Poker.Rank.OnePair
						.BackRanking = Cards.Poker.Rank.FiveOfaKind
					Else
						' Pair of aces in front, three aces in the back.
						.FrontCards(0) = CType(totals(14).Dequeue, Cards.Deck.Card)
						.FrontCards(1) = CType(totals(1).Dequeue, Cards.Deck.Card)
						' ToArray copies the three remaining aces without dequeuing them, and
						' DequeueAllCards then skips them because more than one ace is
						' left. So only the two other cards fill back slots 3 and 4.
						totals(1).ToArray.CopyTo(.BackCards, 0)
						DequeueAllCards(totals).CopyTo(.BackCards, 3)
						.FrontRanking = Cards.Poker.Rank.OnePair
						.BackRanking = Cards.Poker.Rank.ThreeOfaKind
					End If
				End With
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Uses CardQueuePoker to find exactly four of one value, or three aces plus the joker.
		''' Then it splits the hand by whatever else is left: a second set of three, a pair, or only
		''' single cards.
		''' </summary>
		Private Function HandPokerCheckFour(ByVal totals() As Queue, ByVal handNo As Integer) As Boolean
			Dim fourOfaKind(3) As Cards.Deck.Card
			If Not CardQueuePoker(totals, 4, fourOfaKind) Then Return False
			Dim handSet As Boolean

			' Four of a kind with three of a kind.
			Dim threeOfaKind(2) As Cards.Deck.Card
			' With three of a kind left as well, the back gets the four of a kind plus one card
			' from the three, and the front gets the other two as a pair.
			If CardQueuePoker(totals, 3, threeOfaKind) Then
				With Me.CardHand(handNo)
					fourOfaKind.CopyTo(.BackCards, 0)
					.BackCards(4) = threeOfaKind(2)
					Array.Copy(threeOfaKind, 0, .FrontCards, 0, 2)
					.BackRanking = Cards.Poker.Rank.FourOfaKind
					.FrontRanking = Cards.Poker.Rank.ThreeOfaKind
				End With
				handSet = True
			Else
				Dim onePair(1) As Cards.Deck.Card
				' Four of a kind with a pair: pair in front.
				If CardQueuePoker(totals, 2, onePair) Then
					With Me.CardHand(handNo)
						fourOfaKind.CopyTo(.BackCards, 0)
						.BackCards(4) = DequeueAllCards(totals)(0)
						onePair.CopyTo(.FrontCards, 0)
						.BackRanking = Cards.Poker.Rank.FourOfaKind
						.FrontRanking = Cards.Poker.Rank.OnePair
					End With
					handSet = True
				Else
					' No pairs: keep the four of a kind together or split it into two pairs.
					Dim totalCards() As Cards.Deck.Card = DequeueAllCards(totals)
					Dim use As Boolean = False
					With Me.CardHand(handNo)
						' The four of a kind stays whole for twos to sixes. For sevens to tens it
						' stays whole only when the highest single is a king, the joker or an ace,
						' and for jacks to kings only when it is an ace or the joker. Aces are
						' always split. For example, four 9s with A, Q and 5 give a back of 9999 5
						' and a front of A Q. Four 9s with Q, 8 and 5 give a front of 99 and a
						' back of 99 Q 8 5.
						Select Case fourOfaKind(0).FaceValue
							Case FaceValue.Two To FaceValue.Six : use = True
							Case FaceValue.Seven, FaceValue.Eight, FaceValue.Nine, FaceValue.Ten
								If totalCards(0).FaceValue >= FaceValue.King OrElse totalCards(0).FaceValue = FaceValue.Ace Then use = True
							Case FaceValue.Jack, FaceValue.Queen, FaceValue.King
								If totalCards(0).FaceValue = FaceValue.Ace OrElse totalCards(0).FaceValue = FaceValue.Joker Then use = True
							Case FaceValue.Ace
						End Select
						If use Then
							fourOfaKind.CopyTo(.BackCards, 0)
							Array.Copy(totalCards, 0, .FrontCards, 0, 2)
							.BackCards(4) = totalCards(2)
							.BackRanking = Cards.Poker.Rank.FourOfaKind
							.FrontRanking = Cards.Poker.Rank.HighCard
						Else
							Array.Copy(fourOfaKind, 0, .FrontCards, 0, 2)
							Array.Copy(fourOfaKind, 2, .BackCards, 0, 2)
							Array.Copy(totalCards, 0, .BackCards, 2, 3)
							.BackRanking = Cards.Poker.Rank.OnePair
							.FrontRanking = Cards.Poker.Rank.OnePair
						End If
					End With
					handSet = True
				End If
			End If

			Return handSet
		End Function

		''' <summary>
		''' Returns False without taking any cards unless there is exactly three of one value, or
		''' two aces plus the joker. CardQueuePoker gives the higher set first.
		''' </summary>
		Private Function HandPokerCheckThree(ByVal totals() As Queue, ByVal handNo As Integer) As Boolean
			' Three of a kind in the back.
			Dim threeOfaKind(2) As Cards.Deck.Card
			If Not CardQueuePoker(totals, 3, threeOfaKind) Then Return False

			Dim threeOfaKind2(2) As Cards.Deck.Card
			If Me.CardQueuePoker(totals, 3, threeOfaKind2) Then
				With Me.CardHand(handNo)
					' Two three of a kinds: a pair from the higher one goes in front.
					If threeOfaKind(0).FaceValue = FaceValue.Ace OrElse threeOfaKind(0).FaceValue > threeOfaKind2(0).FaceValue Then
						Array.Copy(threeOfaKind, 0, .FrontCards, 0, 2)
						threeOfaKind2.CopyTo(.BackCards, 0)
						.BackCards(3) = threeOfaKind(2)
					Else
						Array.Copy(threeOfaKind2, 0, .FrontCards, 0, 2)
						threeOfaKind.CopyTo(.BackCards, 0)
						.BackCards(3) = threeOfaKind2(2)
					End If
					.BackCards(4) = DequeueAllCards(totals)(0)
					.BackRanking = Cards.Poker.Rank.ThreeOfaKind
					.FrontRanking = Cards.Poker.Rank.OnePair
				End With
				Return True
			Else
				Dim twoPair(1)() As Cards.Deck.Card
				For I As Integer = 0 To 1
					twoPair(I) = New Cards.Deck.Card(1) {}
				Next
				' Two pairs come out highest first, so twoPair(0) is the higher pair.
				If CardQueuePoker(totals, 2, twoPair(0)) Then
					Dim secondPair As Boolean = CardQueuePoker(totals, 2, twoPair(1))
					If secondPair Then
						' Three of a kind and two pairs: the higher pair goes in front.
						With Me.CardHand(handNo)
							threeOfaKind.CopyTo(.BackCards, 0)
							Array.Copy(twoPair(1), 0, .BackCards, 3, 2)
							twoPair(0).CopyTo(.FrontCards, 0)
							.BackRanking = Cards.Poker.Rank.ThreeOfaKind
							.FrontRanking = Cards.Poker.Rank.OnePair
						End With
					Else
						Dim rest() As Cards.Deck.Card = DequeueAllCards(totals)
						' Full house: keep it together only with a pair of twos and ace-king left over.
						With Me.CardHand(handNo)
							' For example, 888 55 A K gives a front of 55 and a back of 888 A K.
							' Only a pair of twos with an ace or joker and then a king on top
							' keeps the full house together.
							If twoPair(0)(0).FaceValue = FaceValue.Two AndAlso (rest(0).FaceValue = FaceValue.Ace OrElse rest(0).FaceValue = FaceValue.Joker) AndAlso rest(1).FaceValue = FaceValue.King Then
								rest.CopyTo(.FrontCards, 0)
								threeOfaKind.CopyTo(.BackCards, 0)
								Array.Copy(twoPair(0), 0, .BackCards, 3, 2)
								.BackRanking = Cards.Poker.Rank.FullHouse
								.FrontRanking = Cards.Poker.Rank.HighCard
							Else
								twoPair(0).CopyTo(.FrontCards, 0)
								threeOfaKind.CopyTo(.BackCards, 0)
								Array.Copy(rest, 0, .BackCards, 3, 2)
								.BackRanking = Cards.Poker.Rank.ThreeOfaKind
								.FrontRanking = Cards.Poker.Rank.OnePair
							End If
						End With
					End If
					Return True
				Else
					' Three of a kind only.
					Dim rest() As Cards.Deck.Card = DequeueAllCards(totals)
					With Me.CardHand(handNo)
						' With a set other than aces, the two highest singles go in front and the
						' set plus the two lowest singles go in the back.
						If threeOfaKind(1).FaceValue <> FaceValue.Ace Then
							' Keep the three of a kind in the back.
							Array.Copy(rest, 0, .FrontCards, 0, 2)
							threeOfaKind.CopyTo(.BackCards, 0)
							Array.Copy(rest, 2, .BackCards, 3, 2)
							.BackRanking = Cards.Poker.Rank.ThreeOfaKind
							.FrontRanking = Cards.Poker.Rank.HighCard
						Else
							' Three aces: pair of aces in the back, an ace in front.
							Array.Copy(threeOfaKind, 0, .BackCards, 0, 2)
							Array.Copy(rest, 1, .BackCards, 2, 3)
							.FrontCards(0) = threeOfaKind(2)
							.FrontCards(1) = rest(0)
							.BackRanking = Cards.Poker.Rank.OnePair
							.FrontRanking = Cards.Poker.Rank.HighCard
						End If
					End With
					Return True
				End If
			End If
		End Function

		''' <summary>
		''' Takes up to three pairs, highest first. With fewer than two pairs it puts back anything
		''' it took and returns False, which leaves the queues for the straight and one-pair checks.
		''' </summary>
		Private Function HandTwoPair(ByVal totals() As Queue, ByVal handNo As Integer) As Boolean
			' Look for up to three pairs.
			Dim twoCards(2)() As Cards.Deck.Card
			Dim count As Integer = 0
			Dim pairScore As Integer

			For I As Integer = 0 To 2
				twoCards(I) = New Cards.Deck.Card(1) {}

				If Not (Me.CardQueuePoker(totals, 2, twoCards(I))) Then
					Exit For
				End If
				count += 1
			Next

			If (count <= 1) Then
				If (count = 1) Then
					' Put the single pair back.
					For I As Integer = 0 To 1
						totals(twoCards(0)(I).FaceValue).Enqueue(twoCards(0)(I))
					Next
				End If

				Return False
			ElseIf (count = 3) Then
				' Three pairs: the highest pair goes in front.
				With Me.CardHand(handNo)
					Array.Copy(twoCards(0), 0, .FrontCards, 0, 2)
					Array.Copy(twoCards(1), 0, .BackCards, 0, 2)
					Array.Copy(twoCards(2), 0, .BackCards, 2, 2)
					.BackCards(4) = Me.DequeueAllCards(totals)(0)
					.BackRanking = Cards.Poker.Rank.TwoPair
					.FrontRanking = Cards.Poker.Rank.OnePair
				End With
			Else
				' Two pairs: score them as low (1), medium (4) or high (8).
				For I As Integer = 0 To 1
					Select Case twoCards(I)(0).FaceValue
						Case FaceValue.Two To FaceValue.Six
							pairScore += 1
						Case FaceValue.Seven To FaceValue.Ten
							pairScore += 4
						Case Else
							pairScore += 8
					End Select
				Next

				Dim splitPairs As Boolean = False
				Dim rest() As Cards.Deck.Card = Me.DequeueAllCards(totals)

				' A pair of aces as the higher pair always splits.
				If twoCards(0)(1).FaceValue = FaceValue.Ace Then
					splitPairs = True
				Else
					' As a worked case, 5s and 3s score 2. With Q, 9 and 2 left over they split
					' into a front of 33 and a back of 55 Q 9 2. With A, 9 and 2 left over they
					' stay together as a back of 5533 2 with A and 9 in front.
					Select Case pairScore
						Case 2, 5 ' Two low pairs, or a low and a medium pair.
							If rest(0).FaceValue <> FaceValue.Ace AndAlso rest(0).FaceValue < FaceValue.King Then
								splitPairs = True
							End If
						Case 8, 9 ' Two medium pairs, or a low and a high pair.
							If rest(0).FaceValue <> FaceValue.Ace AndAlso rest(0).FaceValue <> FaceValue.Joker Then
								splitPairs = True
							End If
						Case 12, 16 ' A medium and a high pair, or two high pairs.
							splitPairs = True
					End Select
				End If

				With Me.CardHand(handNo)
					If splitPairs Then
						' Lower pair in front, higher pair in the back.
						twoCards(1).CopyTo(.FrontCards, 0)
						twoCards(0).CopyTo(.BackCards, 0)
						Array.Copy(rest, 0, .BackCards, 2, 3)
						.BackRanking = Cards.Poker.Rank.OnePair
						.FrontRanking = Cards.Poker.Rank.OnePair
					Else
						' When the pairs stay together, the two highest singles go in front and
						' the lowest single completes the two-pair back hand.
						twoCards(0).CopyTo(.BackCards, 0)
						Array.Copy(twoCards(1), 0, .BackCards, 2, 2)
						.BackCards(4) = rest(2)
						Array.Copy(rest, 0, .FrontCards, 0, 2)
						.BackRanking = Cards.Poker.Rank.TwoPair
						.FrontRanking = Cards.Poker.Rank.HighCard
					End If
				End With

			End If
			Return True
		End Function

		''' <summary>
		''' Is the last step of the house way and sets a hand on every path.
		''' </summary>
		Private Function HandOnePair(ByVal totals() As Queue, ByVal handNo As Integer) As Boolean
			Dim onePair(1) As Cards.Deck.Card
			Dim rest() As Cards.Deck.Card
			If Me.CardQueuePoker(totals, 2, onePair) Then
				' Pair in the back, the two highest other cards in front.
				With Me.CardHand(handNo)
					rest = Me.DequeueAllCards(totals)
					' For example, a pair of 8s with A, J, 7, 5 and 2 gives a front of A J and a
					' back of 88 7 5 2.
					Array.Copy(rest, 0, .FrontCards, 0, 2)
					onePair.CopyTo(.BackCards, 0)
					Array.Copy(rest, 2, .BackCards, 2, 3)
					.BackRanking = Cards.Poker.Rank.OnePair
					.FrontRanking = Cards.Poker.Rank.HighCard
				End With
			Else
				' No pair: highest card in the back, the next two in front.
				With Me.CardHand(handNo)
					rest = Me.DequeueAllCards(totals)
					' For example, A, J, 9, 7, 5, 4 and 2 give a back of A 7 5 4 2 and a front of
					' J 9.
					Array.Copy(rest, 1, .FrontCards, 0, 2)
					Array.Copy(rest, 0, .BackCards, 0, 1)
					Array.Copy(rest, 3, .BackCards, 1, 4)
					.BackRanking = Cards.Poker.Rank.HighCard
					.FrontRanking = Cards.Poker.Rank.HighCard
				End With
			End If
			Return True
		End Function

		Public Function hIsStraight(ByVal totalFaceValues() As Queue, ByVal handNo As Integer) As Boolean
			Dim jokerCard As Cards.Deck.Card, jokerFace As Cards.Deck.Card
			Dim value As Integer
			Dim hasJoker As Boolean = (totalFaceValues(14).Count = 1)
			Dim jokerFree As Boolean = hasJoker
			Dim jokerGap As Integer
			Dim savedTotals() As Queue
			Dim pairCards() As Cards.Deck.Card
			Dim hd As Cards.Poker
			Dim straightCards As ArrayList
			Dim run As Integer = 0

			' Find a run of five face values, letting the joker fill one gap.
			If totalFaceValues(1).Count > 0 Then
				run = 1
			ElseIf hasJoker Then
				jokerFree = False
				run = 1
			End If
			value = 13
			jokerGap = -1
			' Values run from 13 down to 1, so an ace also counts at the bottom. A missing value
			' uses up the joker once and is recorded as jokerGap.
			Do
				If totalFaceValues(value).Count > 0 Then
					run += 1
				ElseIf jokerFree Then
					jokerGap = value
					jokerFree = False
					run += 1
				Else
					' When a run breaks short of five, the scan resumes just below the gap the
					' joker last filled, so the joker can be tried in a later gap. For example,
					' with the joker, 9, 8, 6 and 5, the joker ends up filling the 7 for a 9-to-5
					' run.
					If run >= 5 Then Exit Do
					If run > 0 Then
						run = 0
						jokerFree = hasJoker
						If jokerFree And Not (jokerGap = -1) Then value = jokerGap
					End If
				End If
				value -= 1
			Loop While value <> 0

			If run < 5 Then
				Return False
			Else
				jokerFree = hasJoker
				If totalFaceValues(14).Count = 1 Then
					' Decide which face value the joker takes.
					jokerCard = CType(totalFaceValues(14).Dequeue, Cards.Deck.Card)
					jokerFace = New Cards.Deck.Card(Suit.Spades, FaceValue.Ace)
					run = 1
					For value = 13 To 1 Step -1
						If totalFaceValues(value).Count > 0 Then
							run += 1
						ElseIf value = 1 Then
							run += 1
						Else
							If run >= 5 Then Exit For
							If run > 0 Then run = 0
						End If
					Next
					If run < 5 Then
						jokerFace = New Cards.Deck.Card(Suit.Spades, CType(jokerGap, FaceValue))
						Me.CardHand(handNo).JokerCardFace = jokerFace
					Else
						Me.CardHand(handNo).JokerCardFace = New Cards.Deck.Card(Suit.Spades, FaceValue.Ace)
					End If
					totalFaceValues(Me.CardHand(handNo).JokerCardFace.FaceValue).Enqueue(Me.CardHand(handNo).JokerCardFace)
				End If

				' A pair in front if the straight still holds without it.
				pairCards = New Cards.Deck.Card(1) {}
				savedTotals = Me.CopyTotalFaceValues(totalFaceValues)
				If Me.CardQueuePoker(totalFaceValues, 2, pairCards) Then
					If totalFaceValues(1).Count > 0 Then
						run = 1
					Else
						run = 0
					End If
					For value = 13 To 1 Step -1
						If totalFaceValues(value).Count > 0 Then
							run += 1
						Else
							If run = 5 Then Exit For
							If run > 0 Then run = 0
						End If
					Next
					If run = 5 Then
						Me.CardHand(handNo).FrontCards = pairCards
						Me.CardHand(handNo).FrontRanking = Cards.Poker.Rank.OnePair
						Me.DequeueAllCards(totalFaceValues).CopyTo(Me.CardHand(handNo).BackCards, 0)
						hd = New Cards.Poker(Me.CardHand(handNo).BackCards, True)
						Me.CardHand(handNo).BackCards = hd.Cards
						Me.CardHand(handNo).BackRanking = hd.Ranking
						' The hand is set; only the real joker is still to go back in.
						GoTo PutJokerBack
					End If
					' Restores the queues from the copy made before the pair was taken, so the
					' collection below sees every card.
					totalFaceValues = Me.CopyTotalFaceValues(savedTotals)
				End If

				' Collect the straight cards.
				straightCards = New ArrayList
				If totalFaceValues(1).Count > 0 Then
					straightCards.Add(totalFaceValues(1).Dequeue)
				End If
				For value = 13 To 1 Step -1
					If totalFaceValues(value).Count > 0 Then
						straightCards.Add(totalFaceValues(value).Dequeue)
					Else
						If straightCards.Count >= 5 Then Exit For
						For Each card As Cards.Deck.Card In straightCards
							totalFaceValues(card.FaceValue).Enqueue(card)
						Next
						straightCards.Clear()
					End If
				Next

				Dim highCard As Cards.Deck.Card
				' Five collected means the two leftovers go in front, highest first. Six or seven
				' means the front is built from the top or bottom of the run and any leftover, and
				' the back keeps five of the run.
				Select Case straightCards.Count
					Case 5
						Me.DequeueAllCards(totalFaceValues).CopyTo(Me.CardHand(handNo).FrontCards, 0)
						straightCards.ToArray.CopyTo(Me.CardHand(handNo).BackCards, 0)
					Case 6
						highCard = Me.DequeueAllCards(totalFaceValues)(0)
						If CType(straightCards(0), Cards.Deck.Card).FaceValue = FaceValue.Ace Then
							Me.CardHand(handNo).FrontCards(0) = CType(straightCards(0), Cards.Deck.Card)
							Me.CardHand(handNo).FrontCards(1) = highCard
						ElseIf CType(straightCards(5), Cards.Deck.Card).FaceValue = FaceValue.Ace Then
							Me.CardHand(handNo).FrontCards(0) = CType(straightCards(5), Cards.Deck.Card)
							Me.CardHand(handNo).FrontCards(1) = highCard
						ElseIf CardCompare(highCard, CType(straightCards(0), Cards.Deck.Card)) = 1 Then
							Me.CardHand(handNo).FrontCards(0) = highCard
							Me.CardHand(handNo).FrontCards(1) = CType(straightCards(0), Cards.Deck.Card)
						Else
							Me.CardHand(handNo).FrontCards(0) = CType(straightCards(0), Cards.Deck.Card)
							Me.CardHand(handNo).FrontCards(1) = highCard
						End If
						straightCards.CopyTo(1, Me.CardHand(handNo).BackCards, 0, 5)
					Case 7
						If CType(straightCards(0), Cards.Deck.Card).FaceValue = FaceValue.Ace Then
							straightCards.CopyTo(0, Me.CardHand(handNo).FrontCards, 0, 2)
							straightCards.CopyTo(2, Me.CardHand(handNo).BackCards, 0, 5)
						ElseIf CType(straightCards(6), Cards.Deck.Card).FaceValue = FaceValue.Ace Then
							' The low ace and the top card go in front, the five between behind.
							straightCards.CopyTo(6, Me.CardHand(handNo).FrontCards, 0, 1)
							straightCards.CopyTo(0, Me.CardHand(handNo).FrontCards, 1, 1)
							straightCards.CopyTo(1, Me.CardHand(handNo).BackCards, 0, 5)
						Else
							straightCards.CopyTo(0, Me.CardHand(handNo).FrontCards, 0, 2)
							straightCards.CopyTo(2, Me.CardHand(handNo).BackCards, 0, 5)
						End If
				End Select
				' The back hand is ranked by Cards.Poker, which can report a straight flush. The
				' front hand is always recorded as a high card here.
				hd = New Cards.Poker(Me.CardHand(handNo).BackCards, True)
				Me.CardHand(handNo).BackCards = hd.Cards
				Me.CardHand(handNo).BackRanking = hd.Ranking
				Me.CardHand(handNo).FrontRanking = Cards.Poker.Rank.HighCard

PutJokerBack:
				If jokerFree Then
					' Put the real joker card back in place of its stand-in.
					Dim found As Boolean = False
					For I As Integer = 0 To 1
						If Me.CardHand(handNo).FrontCards(I).IsSameAs(jokerFace) Then
							Me.CardHand(handNo).FrontCards(I) = jokerCard
							found = True
							Exit For
						End If
					Next
					If Not found Then
						For I As Integer = 0 To 4
							If Me.CardHand(handNo).BackCards(I).IsSameAs(jokerFace) Then
								Me.CardHand(handNo).BackCards(I) = jokerCard
								found = True
								Exit For
							End If
						Next
					End If
				End If
				Return True
			End If
		End Function

		Private Function hIsFlush(ByVal totals() As Queue, ByVal handNo As Integer) As Boolean
			Dim hd As Cards.Deck.Card
			Dim suitFound As Boolean = False
			Dim bestSuit As Suit
			Dim suitRef() As ArrayList
			Dim totalsCopy() As Queue = Me.CopyTotalFaceValues(totals)
			suitRef = New ArrayList(3) {}
			For I As Integer = 0 To 3
				suitRef(I) = New ArrayList
			Next

			' Sort the cards by suit, highest first (the joker stays in its queue).
			For Each value As Integer In Me.FaceValueOrder
				While totalsCopy(value).Count > 0
					hd = CType(totalsCopy(value).Dequeue, Cards.Deck.Card)
					suitRef(hd.Suit).Add(hd)
				End While
			Next

			' The first suit in enum order that qualifies is used.
			For bestSuit = Suit.Spades To Suit.Clubs
				If (suitRef(bestSuit).Count = 4 AndAlso totalsCopy(14).Count = 1) OrElse suitRef(bestSuit).Count >= 5 Then
					suitFound = True
					Exit For
				End If
			Next

			If Not suitFound Then
				Return False
			Else
				' The candidates are the face values missing from the flush suit, highest first,
				' then a 0 marker. The marker means the joker stands in as an ace of a suit that
				' has no cards.
				If totalsCopy(14).Count = 1 Then
					' Try the joker as each face value missing from the suit, then as an ace of another suit.
					Dim valuesOrder As New ArrayList
					For I As Integer = 0 To (Me.FaceValueOrder.Length - 1)
						valuesOrder.Add(CType(Me.FaceValueOrder(I), FaceValue))
					Next
					For I As Integer = 0 To (suitRef(bestSuit).Count - 1)
						valuesOrder.Remove(CType(suitRef(bestSuit)(I), Cards.Deck.Card).FaceValue)
					Next
					valuesOrder.Add(0)

					totalsCopy = Me.CopyTotalFaceValues(totals)
					Dim jokerCard As Cards.Deck.Card = CType(totalsCopy(14).Dequeue, Cards.Deck.Card)
					Dim jokerSuit As Suit = bestSuit
					' The highest missing value gives the first split, and every later candidate
					' has to beat it.
					Dim newCard As Cards.Deck.Card = New Cards.Deck.Card(jokerSuit, DirectCast(valuesOrder(0), FaceValue))
					totalsCopy(newCard.FaceValue).Enqueue(newCard)
					Me.PlaceFlush(totalsCopy, handNo)
					Dim bestJoker As Cards.Deck.Card = newCard

					' Best hands so far.
					Dim bestBack(4) As Cards.Deck.Card
					Me.CardHand(handNo).BackCards.CopyTo(bestBack, 0)
					Dim bestFront(1) As Cards.Deck.Card
					Me.CardHand(handNo).FrontCards.CopyTo(bestFront, 0)
					Dim bestBackRank As Cards.Poker.Rank = Me.CardHand(handNo).BackRanking
					Dim bestFrontRank As Cards.Poker.Rank = Me.CardHand(handNo).FrontRanking

					Dim valueNo As Integer = 1
					Do
						totalsCopy = Me.CopyTotalFaceValues(totals)
						totalsCopy(14).Dequeue()
						' The marker is skipped when the suit has only four cards, because the
						' joker is then needed to make the flush.
						If DirectCast(valuesOrder(valueNo), Integer) = 0 Then
							If suitRef(bestSuit).Count = 4 Then Exit Do
							' Use the joker as the ace of an empty suit.
							For jokerSuit = Suit.Spades To Suit.Clubs
								If jokerSuit <> bestSuit AndAlso suitRef(jokerSuit).Count = 0 Then
									Exit For
								End If
							Next
							newCard = New Cards.Deck.Card(jokerSuit, FaceValue.Ace)
							totalsCopy(1).Enqueue(newCard)
						Else
							newCard = New Cards.Deck.Card(jokerSuit, DirectCast(valuesOrder(valueNo), FaceValue))
							totalsCopy(DirectCast(valuesOrder(valueNo), FaceValue)).Enqueue(newCard)
						End If

						Me.PlaceFlush(totalsCopy, handNo)

						' Compare with the best hands so far.
						Dim compared(1) As Integer
						' A candidate wins when its front hand is better, by ranking and then card
						' by card, or when the front hands are equal and its back hand is better.
						If Me.CardHand(handNo).FrontRanking > bestFrontRank Then
							compared(0) = 1
						ElseIf Me.CardHand(handNo).FrontRanking < bestFrontRank Then
							compared(0) = -1
						Else
							compared(0) = 0
							For J As Integer = 0 To 1
								Dim retInt As Integer = Cards.Poker.CompareCard(Me.CardHand(handNo).FrontCards(J), bestFront(J))
								If retInt <> 0 Then
									compared(0) = retInt
									Exit For
								End If
							Next
						End If
						If Me.CardHand(handNo).BackRanking > bestBackRank Then
							compared(1) = 1
						ElseIf Me.CardHand(handNo).BackRanking < bestBackRank Then
							compared(1) = -1
						Else
							compared(1) = 0
							For J As Integer = 0 To 4
								Dim retInt As Integer = Cards.Poker.CompareCard(Me.CardHand(handNo).BackCards(J), bestBack(J))
								If retInt <> 0 Then
									compared(1) = retInt
									Exit For
								End If
							Next
						End If

						If compared(0) = 1 OrElse (compared(0) = 0 AndAlso compared(1) = 1) Then
							bestFrontRank = Me.CardHand(handNo).FrontRanking
							bestBackRank = Me.CardHand(handNo).BackRanking
							Me.CardHand(handNo).FrontCards.CopyTo(bestFront, 0)
							Me.CardHand(handNo).BackCards.CopyTo(bestBack, 0)
							bestJoker = newCard
						End If
						valueNo += 1
					Loop While valueNo <> valuesOrder.Count

					' Put the real joker card back in place of its stand-in.
					Dim found As Boolean = False
					For X As Integer = 0 To 1
						If bestFront(X).IsSameAs(bestJoker) Then
							bestFront(X) = jokerCard
							found = True
							Exit For
						End If
					Next
					If Not found Then
						For X As Integer = 0 To 4
							If bestBack(X).IsSameAs(bestJoker) Then
								bestBack(X) = jokerCard
								Exit For
							End If
						Next
					End If

					' Assignments.
					Me.CardHand(handNo).FrontRanking = bestFrontRank
					Me.CardHand(handNo).BackRanking = bestBackRank
					bestFront.CopyTo(Me.CardHand(handNo).FrontCards, 0)
					bestBack.CopyTo(Me.CardHand(handNo).BackCards, 0)
					Me.CardHand(handNo).JokerCardFace = bestJoker
				Else
					' No joker, the suit is already full.
					totalsCopy = Me.CopyTotalFaceValues(totals)
					Me.PlaceFlush(totalsCopy, handNo)
				End If
				Return True
			End If
		End Function

		''' <summary>
		''' Splits the hand around a flush, working on a copy of the queues. It first tries a pair
		''' in front with exactly five cards of one suit among the rest. Otherwise it puts the flush
		''' in the back and the best remaining cards in front.
		''' </summary>
		Private Function PlaceFlush(ByVal totals() As Queue, ByVal handNo As Integer) As Boolean
			Dim hd As Cards.Deck.Card
			Dim suitFound As Boolean
			Dim bestSuit As Suit
			Dim rest() As Cards.Deck.Card
			Dim totalsCopy() As Queue = Me.CopyTotalFaceValues(totals)
			Dim pairCards() As Cards.Deck.Card = New Cards.Deck.Card(1) {}
			Dim suitRef() As ArrayList = New ArrayList(3) {}
			For I As Integer = 0 To 3
				suitRef(I) = New ArrayList
			Next
			suitFound = False

			If Me.CardQueuePoker(totalsCopy, 2, pairCards) Then
				' With a pair in front, look for a five card flush in the rest.
				For Each value As Integer In Me.FaceValueOrder
					While totalsCopy(value).Count > 0
						hd = CType(totalsCopy(value).Dequeue, Cards.Deck.Card)
						suitRef(hd.Suit).Add(hd)
					End While
				Next
				For bestSuit = Suit.Spades To Suit.Clubs
					' Only exactly five cards of the suit count here, because all five remaining
					' cards must go in the back.
					If suitRef(bestSuit).Count = 5 Then
						suitFound = True
						Exit For
					End If
				Next
				If suitFound Then
					Me.CardHand(handNo).FrontCards = pairCards
					Me.CardHand(handNo).FrontRanking = Cards.Poker.Rank.OnePair
					suitRef(bestSuit).CopyTo(Me.CardHand(handNo).BackCards)
					With Me.CardHand(handNo)
						Dim hd1 As New Cards.Poker(.BackCards, True)
						.BackCards = hd1.Cards
						.BackRanking = hd1.Ranking
					End With
					Return True
				End If

				' Reset the suits.
				totalsCopy = Me.CopyTotalFaceValues(totals)
				For LoopCount As Integer = 0 To 3
					suitRef(LoopCount).Clear()
				Next
			End If

			For Each value As Integer In Me.FaceValueOrder
				While totalsCopy(value).Count > 0
					hd = CType(totalsCopy(value).Dequeue, Cards.Deck.Card)
					suitRef(hd.Suit).Add(hd)
				End While
			Next
			For bestSuit = Suit.Spades To Suit.Clubs
				If suitRef(bestSuit).Count >= 5 Then
					suitFound = True
					Exit For
				End If
			Next
			' Cards of the other suits go back to the queues.
			For otherSuit As Suit = Suit.Spades To Suit.Clubs
				If otherSuit <> bestSuit Then
					For Each card As Cards.Deck.Card In suitRef(otherSuit)
						totalsCopy(card.FaceValue).Enqueue(card)
					Next
				End If
			Next
			Me.CardHand(handNo).FrontRanking = Cards.Poker.Rank.HighCard
			Select Case suitRef(bestSuit).Count
				Case 5
					' Flush in the back, the other two cards in front.
					rest = DequeueAllCards(totalsCopy)
					Me.CardHand(handNo).FrontCards = rest
					suitRef(bestSuit).CopyTo(Me.CardHand(handNo).BackCards)
					With Me.CardHand(handNo)
						Dim hd1 As New Cards.Poker(.BackCards, True)
						.BackCards = hd1.Cards
						.BackRanking = hd1.Ranking
					End With
				Case 6, 7
					' With six suited cards, the front gets the suit's top card and the best other
					' card, higher first, and the back keeps the lower five of the suit. For
					' example, spades K, 10, 8, 6, 4 and 3 with the queen of hearts give a front
					' of K Q and a back of the five lower spades.
					If suitRef(bestSuit).Count = 6 Then
						rest = DequeueAllCards(totalsCopy)
						If Cards.Poker.CompareCard(CType(suitRef(bestSuit)(0), Cards.Deck.Card), rest(0)) = 1 Then
							Me.CardHand(handNo).FrontCards(0) = CType(suitRef(bestSuit)(0), Cards.Deck.Card)
							Me.CardHand(handNo).FrontCards(1) = rest(0)
						Else
							Me.CardHand(handNo).FrontCards(0) = rest(0)
							Me.CardHand(handNo).FrontCards(1) = CType(suitRef(bestSuit)(0), Cards.Deck.Card)
						End If
						suitRef(bestSuit).CopyTo(1, Me.CardHand(handNo).BackCards, 0, 5)
					Else
						' With seven suited cards, the top two go in front and the rest form the
						' back flush.
						suitRef(bestSuit).CopyTo(0, Me.CardHand(handNo).FrontCards, 0, 2)
						suitRef(bestSuit).CopyTo(2, Me.CardHand(handNo).BackCards, 0, 5)
					End If
					With Me.CardHand(handNo)
						Dim hd1 As New Cards.Poker(.BackCards, True)
						.BackCards = hd1.Cards
						.BackRanking = hd1.Ranking
					End With
			End Select
			Return True
		End Function

		''' <summary>
		''' Takes from the queues exactly count cards of one value and writes them into cards. Aces
		''' completed by the joker are checked first, with the joker placed at index 0, so one ace
		''' and the joker already count as a pair of aces. Otherwise the highest value in
		''' FaceValueOrder with exactly count cards is taken, so a set of three never counts as a
		''' pair. On False nothing is taken.
		''' </summary>
		Private Function CardQueuePoker(ByRef totals() As Queue, ByVal count As Integer, ByRef cards() As Cards.Deck.Card) As Boolean
			Dim found As Boolean = False
			If totals(1).Count = (count - 1) AndAlso totals(14).Count = 1 Then
				' The joker completes the aces.
				cards(0) = CType(totals(14).Dequeue, Cards.Deck.Card)
				For I As Integer = 1 To (count - 1)
					cards(I) = CType(totals(1).Dequeue, Cards.Deck.Card)
				Next
				found = True
			Else
				For Each value As Integer In Me.FaceValueOrder
					If totals(value).Count = count Then
						For I As Integer = 0 To (count - 1)
							cards(I) = CType(totals(value).Dequeue, Cards.Deck.Card)
						Next
						found = True
						Exit For
					End If
				Next
			End If
			Return found
		End Function

		Public NotInheritable Class Settings
			Inherits BRARETEC.Casino.CardGame.Settings

			Public Sub New(ByVal limits As Integer)
				MyBase.New(limits)
			End Sub

		End Class

		Private Class PaiGowPokerHand
			Inherits Hand

			''' <summary>
			''' Each entry is a row card index, or -1 when that front slot is empty.
			''' </summary>
			Private FrontSlots() As Integer = {-1, -1}
			Private FCards() As BRARETEC.Casino.Cards.Deck.Card = New BRARETEC.Casino.Cards.Deck.Card(1) {}
			Private BCards() As BRARETEC.Casino.Cards.Deck.Card = New BRARETEC.Casino.Cards.Deck.Card(4) {}
			Private Rankings() As BRARETEC.Casino.Cards.Poker.Rank = New BRARETEC.Casino.Cards.Poker.Rank(1) {}
			Private JokerCard As BRARETEC.Casino.Cards.Deck.Card

			Public Sub New(ByVal parent As CardGame, ByVal cardLocation As Point, ByVal chipLocation As Point)
				MyBase.New(parent, cardLocation, chipLocation)
			End Sub

			Public Function FrontCardTotal() As Integer
				Dim tot As Integer
				For I As Integer = 0 To 1
					If (Me.FrontSlots(I) <> -1) Then
						tot += 1
					End If
				Next
				Return tot
			End Function

			Public Function IsAtFront(ByVal cardNo As Integer) As Boolean
				' Returns true if the card no is at front.
				Return cardNo = Me.FrontSlots(0) OrElse cardNo = Me.FrontSlots(1)
			End Function

			''' <summary>
			''' Toggles a card. A front card returns to its own row position and frees its slot. A
			''' row card takes the first free front slot, at position 7 or 8. Returns True only when
			''' a card moved to the front, so a third front card is ignored and returns False.
			''' </summary>
			Public Overloads Function CardMove(ByVal cardNo As Integer) As Boolean
				' Moves a card between the back hand and the two front hand slots.
				Dim slot As Integer, frontPoint As Point
				If (cardNo = Me.FrontSlots(0)) OrElse (cardNo = Me.FrontSlots(1)) Then
					' The card goes back to its own place.
					If cardNo = Me.FrontSlots(0) Then
						slot = 0
					Else
						slot = 1
					End If
					Me.CardMove(cardNo, New Point((Me.Location.X + Me.CardLocationsBig(Me.FrontSlots(slot)).X), (Me.Location.Y + Me.CardLocationsBig(Me.FrontSlots(slot)).Y)))
					Me.FrontSlots(slot) = -1
				Else
					' The front hand only has space for two cards.
					For I As Integer = 0 To 1
						If (Me.FrontSlots(I) = -1) Then
							Me.FrontSlots(I) = cardNo
							frontPoint = New Point((Me.Location.X + Me.CardLocationsBig((7 + I)).X), (Me.Location.Y + Me.CardLocationsBig((7 + I)).Y))
							Me.CardMove(cardNo, frontPoint)
							Return True
						End If
					Next
				End If
				Return False
			End Function

			Public Sub MoveAllToback()
				' Each front card goes back through the toggle in CardMove, which leaves both
				' slots at -1.
				For X As Integer = 0 To 1
					If Me.FrontSlots(X) <> -1 Then
						Me.CardMove(Me.FrontSlots(X))
					End If
				Next
			End Sub

			''' <summary>
			''' Only the front slots are cleared here. The front and back arrays and the rankings
			''' keep their values until the next split overwrites them.
			''' </summary>
			Public Overrides Sub Reset()
				MyBase.Reset()
				Me.FrontSlots(0) = -1
				Me.FrontSlots(1) = -1
			End Sub

			''' <summary>
			''' The getter returns the hand's own array, so element writes through it, such as
			''' FrontCards(0) = card, change the hand directly. The setter replaces the array with
			''' the caller's.
			''' </summary>
			Public Property FrontCards() As BRARETEC.Casino.Cards.Deck.Card()
				Get
					Return Me.FCards
				End Get
				Set(ByVal Value As BRARETEC.Casino.Cards.Deck.Card())
					Me.FCards = Value
				End Set
			End Property

			Public Property BackCards() As BRARETEC.Casino.Cards.Deck.Card()
				Get
					Return Me.BCards
				End Get
				Set(ByVal Value As BRARETEC.Casino.Cards.Deck.Card())
					Me.BCards = Value
				End Set
			End Property

			''' <summary>
			''' Rankings(0) is the front hand and Rankings(1) is the back hand.
			''' </summary>
			Public Property FrontRanking() As BRARETEC.Casino.Cards.Poker.Rank
				Get
					Return Me.Rankings(0)
				End Get
				Set(ByVal Value As BRARETEC.Casino.Cards.Poker.Rank)
					Me.Rankings(0) = Value
				End Set
			End Property

			Public Property BackRanking() As BRARETEC.Casino.Cards.Poker.Rank
				Get
					Return Me.Rankings(1)
				End Get
				Set(ByVal Value As BRARETEC.Casino.Cards.Poker.Rank)
					Me.Rankings(1) = Value
				End Set
			End Property

			''' <summary>
			''' The card the joker stood in for in the last straight or flush split, as set by
			''' hIsStraight or hIsFlush.
			''' </summary>
			Public Property JokerCardFace() As BRARETEC.Casino.Cards.Deck.Card
				Get
					Return Me.JokerCard
				End Get
				Set(ByVal Value As BRARETEC.Casino.Cards.Deck.Card)
					Me.JokerCard = Value
				End Set
			End Property

		End Class

	End Class

End Namespace
