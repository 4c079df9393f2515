' Plays Casino War against a dealer, with three main betting spots and a matching 10:1 tie bet
' above each. Bets are placed by clicking spots in OnMouseUp; Deal records them for Rebet and
' starts a worker thread that deals one card to each bet spot and to the dealer, then runs Play on
' the control's thread. Play compares one hand at a time in index order, chaining through
' NextHand, and on a tie waits for the Surrender or War button, whose handlers start a short
' worker that invokes NextHand again. When no hand remains, any hands that went to war get one
' more card each in Threaded_War. Threaded_ShowOutcome then tallies wins and losses into mWinTotal
' and mBetTotal, which ButtonNewGame pays into the bank before resetting the hands. The shared
' index mHand and each hand's State carry the round between these steps, so the steps must run in
' that order.
Option Explicit On
Option Strict On

Imports BRARETEC.Casino
Imports BRARETEC.Casino.Cards
Imports System.Threading

Namespace Casino.CardGame
    Public NotInheritable Class CasinoWar
        Inherits CardGame

#Region " Private member variables "

        ''' <summary>
        ''' Extra buttons shown only while a main hand is tied with the dealer; both are hidden
        ''' again as soon as either one is clicked.
        ''' </summary>
        Private WithEvents btnSurrender As CGButton
        Private WithEvents btnWar As CGButton

        Private Const DEF_DECKS As Integer = 4
        ''' <summary>
        ''' Vertical offset, in pixels, from a hand's location to where the arrow is placed to mark
        ''' the tied hand awaiting a decision.
        ''' </summary>
        Private Const ARROW_OFFSET_Y As Integer = -22

        Private mSettings As Settings
        ''' <summary>
        ''' Tracks the current mouse gesture: whether a press landed on a hand or bet spot, which
        ''' hand index it was, and whether the pointer is still inside it. It is reset to not
        ''' clicked at the end of every mouse-up.
        ''' </summary>
        Private mClickState As ClickState
        ''' <summary>
        ''' Index 0 is the dealer, 1 to 3 are the main spots and 4 to 6 the tie bets, where tie spot
        ''' ii + 3 belongs to main spot ii; many loops below rely on that offset of 3.
        ''' </summary>
        Private Hands(6) As WarHand
        ''' <summary>
        ''' Index of the hand being resolved; it moves upward through 1 to 3 and is set to 0 before
        ''' the war round.
        ''' </summary>
        Private mHand As Integer
        ''' <summary>
        ''' Used by the worker threads to run callbacks on the control's own thread, since hands,
        ''' buttons and the info text are changed there.
        ''' </summary>
        Private ThreadInvoke As ControlInvoker = New ControlInvoker(Me)
        ''' <summary>
        ''' Filled by Threaded_ShowOutcome and paid into the bank by ButtonNewGame: mWinTotal holds
        ''' winnings and mBetTotal holds the stakes to give back.
        ''' </summary>
        Private mWinTotal As Single
        Private mBetTotal As Single

#End Region 'Private member variables

#Region " Constructors "

        Public Sub New(ByVal limits As Integer)
            MyClass.New(New Settings(limits))
        End Sub

        Public Sub New(ByVal settings As Settings)
            MyBase.New(2)

            Me.Text = "Casino War"

            Me.mSettings = settings

            ' The table minimum and maximum also serve as the per-spot limits in OnMouseUp.
            MyBase.BetTotalMin = mSettings.BetMin
            MyBase.BetTotalMax = mSettings.BetMax

            'Initialize war and surrender buttons
            Me.btnWar = New CGButton(Me, "War", BtnDeal.Bounds)
            ' The War button takes the Deal button's place on screen; both extra buttons stay
            ' hidden until Play finds a tie.
            btnWar.Visible = False
            Me.btnSurrender = New CGButton(Me, "Surr.", New Rectangle(162, 222, 38, 20))
            btnSurrender.Visible = False

            'Build card locations
            Dim ii As Integer
            Dim cardLocations(4) As Point
            ' Each further card sits 13 px right and 2 px down, so the five offsets step from
            ' (0,0) to (52,8).
            For ii = 0 To 4
                cardLocations(ii) = New Point(13 * ii, ii * 2)
            Next

            'Initialize dealer hand
            Hands(0) = New WarHand(Me, New Point(84, 8), New Point(0, 0))
            Hands(0).Layers(1, 1, 1)
            ' The dealer gets its own copy of the offsets, while the three main hands below are
            ' given the same array.
            Hands(0).CardLocationsBig = CType(cardLocations.Clone(), Point())

            'Initialize main hands
            For ii = 1 To 3
                ' Main spots are laid out right to left, 80 px apart: hand 1's cards at x 178,
                ' hand 2's at 98 and hand 3's at 18, with chips 15 px further right and 48 px
                ' lower.
                Hands(ii) = New WarHand(Me, New Point(178 - (ii - 1) * 80, 142), New Point(193 - (ii - 1) * 80, 190))
                Hands(ii).Layers(1, 1, 1)
                Hands(ii).CardLocationsBig = cardLocations
                ' Bet region x is 260 - 80 * ii, giving 180, 100 and 20 for hands 1 to 3, each 40
                ' by 54.
                Hands(ii).BetRegion = New Rectangle(240 - (ii * 80) + 20, 154, 40, 54)
                Hands(ii).Text = New String() {"Hand " & CStr(ii) & ", bet win", "Odds 1:1"}
            Next

            'initialize tie hands
            For ii = 4 To 6
                ' Tie spots get an empty card location because they never receive cards; only
                ' their chips and bet regions are used.
                Hands(ii) = New WarHand(Me, New Point, New Point(193 - (ii - 4) * 80, 104))
                Hands(ii).Layers(1, 1, 1)
                ' Tie regions sit above the main spots at x 170, 90 and 10, 60 by 30. Clicks at y
                ' 94 to 123 reach a tie bet, and clicks at y 154 to 207 reach a main bet.
                Hands(ii).BetRegion = New Rectangle(240 - (ii - 3) * 80 + 10, 94, 60, 30)
                Hands(ii).Text = New String() {"Hand " & CStr(ii - 3) & ", bet tie", "Odds 10:1"}
            Next

            'Get background
            Me.Background = CType(RM.GetObject("CasinoWarTable.png"), Bitmap)

            'Get deck
            Me.Deck = New Deck(mSettings.TotalDecks)
            ' The shoe is shuffled once here; later reshuffles are left to Shuffle in
            ' ButtonNewGame.
            Me.Deck.Shuffle()

            'Draw initial buttons / controls
            Me.Draw()
            Me.Update()

        End Sub

#End Region 'Constructors

#Region " User Control overriden methods "

        ''' <summary>
        ''' A press is handled in one of two ways. While neither Deal nor Rebet is shown, a round is
        ''' in progress or over, and clicks only report a hand's bet or result. Otherwise, clicks
        ''' pick a spot to bet on.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)

            If MyBase.ClicksDisabled = True Then Exit Sub

            'Check for card clicks
            If BtnDeal.Visible = False AndAlso BtnRebet.Visible = False Then

                'Find the hand clicked
                For ii As Integer = 1 To 3
                    ' There is no Exit For here, so if several spots matched, the highest-numbered
                    ' one is kept. A main spot counts only once it has cards, and a tie spot only
                    ' when it carries a bet.
                    If Hands(ii).TotalCards > 0 AndAlso Hands(ii).Contains(e.X, e.Y) Then
                        Me.mClickState.Clicked = True
                        Me.mClickState.Hand = ii
                    ElseIf Hands(ii + 3).Bet > 0 AndAlso Hands(ii + 3).Contains(e.X, e.Y) Then
                        Me.mClickState.Clicked = True
                        Me.mClickState.Hand = ii + 3
                    End If
                Next

                'Player clicks on no hand
                If Me.mClickState.Clicked = False Then
                    ' With no spot hit, the table limits are shown instead.
                    Me.Info("Min: $" & CStr(MyBase.BetTotalMin) & ", " & "Max: $" & MyBase.BetTotalMax.ToString("N0"))
                    'Check for current outcome
                ElseIf BtnNewGame.Visible Then
                    ' Once New Game is offered the round is settled, so the hand's result lines
                    ' are shown rather than its stake.
                    Me.Info(Hands(Me.mClickState.Hand).Result)
                Else
                    Me.Info("Bet: $" & Hands(Me.mClickState.Hand).Bet)
                End If

            Else

                'Find the hand clicked
                For ii As Integer = 1 To 6
                    ' In betting mode the whole bet region counts, even for empty spots, and the
                    ' first match wins.
                    Dim region As Rectangle = Hands(ii).BetRegion
                    If region.Contains(e.X, e.Y) Then
                        Me.mClickState.Clicked = True
                        Me.mClickState.Hand = ii
                        Exit For
                    End If
                Next

                'Player clicks on no hand
                If Me.mClickState.Clicked = False Then Exit Sub

                'Initialize cursor
                If Hands(Me.mClickState.Hand).Bet > 0 OrElse MyBase.Bet > 0 Then
                    ' The chip placeholder follows the mouse as a preview. It copies the spot's
                    ' current chip image, or image 0 for an empty spot, and appears only if there
                    ' is a stake or a selected chip value.
                    If Hands(Me.mClickState.Hand).Bet > 0 Then
                        Me.ChipPlaceHolder.Index = Hands(Me.mClickState.Hand).Chips(0).Index
                    Else
                        Me.ChipPlaceHolder.Index = 0
                    End If
                    Me.ChipPlaceHolder.Location = Hands(mClickState.Hand).ChipsLocation(0)
                    Me.ChipPlaceHolder.Visible = True
                End If

                'Display the bet
                Me.Info(Hands(mClickState.Hand).Text)

            End If

        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

            ' The first branch covers play mode and reacts only if a press started on a hand; the
            ' second covers betting mode with a press on a bet region.
            If Me.mClickState.Clicked = False OrElse (BtnDeal.Visible = False AndAlso BtnRebet.Visible = False) Then

                'Exit if there is nothing to do with bets
                If Me.mClickState.Clicked = False Then Exit Sub

                ' WithinBounds flips only on crossing the edge, so the info text is rewritten once
                ' per entry or exit rather than on every move.
                If Me.mClickState.WithinBounds = True Then
                    If Hands(mClickState.Hand).Contains(e.X, e.Y) = False Then
                        Me.mClickState.WithinBounds = False
                        Me.Info(String.Empty)
                    End If
                ElseIf Hands(mClickState.Hand).Contains(e.X, e.Y) = True Then
                    Me.mClickState.WithinBounds = True
                    If Me.BtnNewGame.Visible Then
                        Me.Info(Hands(mClickState.Hand).Result)
                    Else
                        Me.Info("Bet: $" & Hands(mClickState.Hand).Bet)
                    End If
                End If
                'Rebet button is visible
            Else

                If Me.mClickState.WithinBounds = True Then
                    If Hands(Me.mClickState.Hand).BetRegion.Contains(e.X, e.Y) = False Then
                        Me.mClickState.WithinBounds = False
                        If Me.ChipPlaceHolder.Visible Then Me.ChipPlaceHolder.Index = 2
                        Me.Info(String.Empty)
                    End If
                ElseIf Hands(Me.mClickState.Hand).BetRegion.Contains(e.X, e.Y) = True Then
                    Me.mClickState.WithinBounds = True
                    If Me.ChipPlaceHolder.Visible Then Me.ChipPlaceHolder.Index = 2
                    If Hands(Me.mClickState.Hand).Bet > 0 Then
                        Me.ChipPlaceHolder.Index = Hands(Me.mClickState.Hand).Chips(0).Index
                    Else
                        Me.ChipPlaceHolder.Index = 0
                    End If
                    Me.ChipPlaceHolder.Visible = True
                    Me.Info(Hands(Me.mClickState.Hand).Text)
                End If
            End If

        End Sub

        ''' <summary>
        ''' A bet change is applied only in betting mode, and only when WithinBounds was left set by
        ''' the last move over the pressed spot.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)

            'Show bet menu if player clicked no cards
            If Me.mClickState.Clicked = False Then MyBase.OnClick(e)

            'Turn off the cursor if its on
            If Me.ChipPlaceHolder.Visible Then Me.ChipPlaceHolder.Visible = False

            ' In play mode, releasing the button restores the round's overall result once New Game
            ' is offered.
            If BtnDeal.Visible = False AndAlso BtnRebet.Visible = False Then

                If Me.BtnNewGame.Visible Then
                    Me.Info(Me.Result)
                ElseIf mClickState.WithinBounds = True Then
                    Me.Info(String.Empty)
                End If

            Else

                Me.Info(String.Empty)

                'User clicked within hand bets area
                If Me.mClickState.WithinBounds = True Then

                    'Remove some bet if mouse button was right-clicked on the bet region
                    If MyBase.RemoveChip = True AndAlso Hands(mClickState.Hand).Bet > 0 Then

                        'Play sound
                        MyBase.SoundPlayChip()

                        ' Removal path, taken when the base class flags a chip removal and the
                        ' spot holds money.
                        Dim currentHand As WarHand = Hands(Me.mClickState.Hand)
                        Dim spotsRemovedBet As Integer

                        If MyBase.RemoveAllChips = True Then
                            ' RemoveAllChips empties the spot; otherwise the selected chip value
                            ' is taken.
                            spotsRemovedBet = currentHand.Bet
                        Else
                            'Figure out how much money to take from current spot
                            spotsRemovedBet = MyBase.Bet
                        End If

                        ' The removal is clamped to the stake, and everything is taken if the
                        ' remainder would fall below the minimum. With minimum 5, stake 8 and a 5
                        ' chip, 3 would remain, so all 8 come off.
                        If spotsRemovedBet > currentHand.Bet Then spotsRemovedBet = currentHand.Bet
                        If currentHand.Bet - spotsRemovedBet <> 0 AndAlso currentHand.Bet - spotsRemovedBet < MyBase.BetTotalMin Then spotsRemovedBet = currentHand.Bet

                        'Perform the transfer of money
                        currentHand.Bet -= spotsRemovedBet
                        ' The money goes back to the bank and out of the table total in the same
                        ' step, so Bank + BetTotal is unchanged.
                        MyBase.Bank += spotsRemovedBet
                        MyBase.BetTotal -= spotsRemovedBet

                        If currentHand.Bet > 0 Then
                            ' The chip sprite toggles between images 0 and 1 to show that the
                            ' stake has changed.
                            currentHand.Chips(0).Index = (currentHand.Chips(0).Index + 1) Mod 2
                        End If
                        currentHand = Nothing

                        'Disable clear bets button if needed
                        If MyBase.BetTotal = 0 Then
                            MyBase.BtnClearBets.Visible = False
                            ' With nothing on the table and a saved rebet, Rebet replaces Deal.
                            If MyBase.Rebet.Count > 0 Then
                                MyBase.BtnDeal.Visible = False
                                MyBase.BtnRebet.Visible = True
                            End If
                        End If

                        'Add some bet
                    ElseIf Bet <> 0 Then

                        'Don't try to bet more if this hand maxed
                        Dim currentHand As WarHand = Hands(mClickState.Hand)
                        ' BetTotalMax acts as the cap for a single spot here, not for the sum of
                        ' all spots.
                        If currentHand.Bet = BetTotalMax Then
                            MyBase.SoundPlayDisabled()
                            Exit Sub
                        End If

                        'Insure the spot has atleast the minimum bet before adding cash
                        Dim betAmount As Integer = MyBase.Bet
                        ' A first chip on an empty spot is raised to the minimum, so with minimum
                        ' 5 and a 1 chip, 5 is placed. The amount is then trimmed to the cap, so
                        ' with max 100 and 98 already down, a 25 chip adds 2.
                        If currentHand.Bet = 0 AndAlso betAmount < MyBase.BetTotalMin Then betAmount = MyBase.BetTotalMin

                        'Insure spot's max will not be exceeded
                        If betAmount + currentHand.Bet > MyBase.BetTotalMax Then betAmount = MyBase.BetTotalMax - currentHand.Bet

                        'Insure what is being taken from the bank is all we have
                        If betAmount > MyBase.Bank Then
                            ' If the bank cannot cover the amount, nothing is placed; the amount
                            ' is not reduced to what remains in the bank.
                            MyBase.SoundPlayDisabled()
                            Exit Sub
                        End If

                        'DoTheMoneyTransfer
                        MyBase.SoundPlayChip()

                        If currentHand.Bet = 0 Then
                            'Add chip
                            currentHand.Chips(0) = New Sprite(Me.Chip(), 4, 1, Me)
                            currentHand.Chips(0).Location = currentHand.ChipsLocation(0)
                        Else
                            currentHand.Chips(0).Index = (currentHand.Chips(0).Index + 1) Mod 2
                        End If

                        currentHand.Bet += betAmount
                        MyBase.Bank -= betAmount
                        MyBase.BetTotal += betAmount

                        ' Placing a bet while Rebet is offered switches back to Deal, since the
                        ' new bet replaces the saved one.
                        If BtnRebet.Visible Then
                            BtnRebet.Visible = False
                            BtnDeal.Visible = True
                        End If

                        If BtnClearBets.Visible = False Then
                            BtnClearBets.Visible = True
                        End If

                        currentHand = Nothing

                    End If

                    'Display new bet text
                    If BetTotal = 0 Then
                        Me.Info(MSG_PLACE_BET)
                    Else
                        Me.Info(MSG_DEAL)
                    End If

                End If

            End If

            'Destroy clicking
            Me.mClickState.Clicked = False
        End Sub

#End Region 'User Control overriden methods

#Region " ButtonDealEvents "

        ''' <summary>
        ''' Zeroes the stake on each of spots 1 to 6; the dealer hand is not touched.
        ''' </summary>
        Private Sub ButtonClearBets() Handles Me.ButtonClearBets_Clicked

            For ii As Integer = 1 To 6
                If Hands(ii).Bet > 0 Then Hands(ii).Bet = 0
            Next

        End Sub

        Private Sub ButtonDeal() Handles Me.ButtonDeal_Clicked

            ' A tie bet is allowed only next to a main bet on the same spot. The first offending
            ' pair aborts the deal with nothing changed.
            For ii As Integer = 4 To 6
                If Hands(ii).Bet > 0 AndAlso Hands(ii - 3).Bet = 0 Then
                    Me.MsgBox("Tie bet must include a main bet.")
                    Exit Sub
                End If
            Next

            'Update buttons
            Me.BtnClearBets.Visible = False
            Me.BtnDeal.Visible = False

            'Save current bets
            Me.Rebet.Clear()
            ' The saved bets are keyed by hand index, so ButtonRebet can place each amount back on
            ' the same spot.
            For ii As Integer = 1 To 6
                If Hands(ii).Bet > 0 Then Me.Rebet.Add(ii, Hands(ii).Bet)
            Next

            Me.Info("Dealing…")
            ' Dealing runs on a worker thread so the 250 ms pauses between cards don't block the
            ' control.
            Me.Thread = New System.Threading.Thread(AddressOf Me.Threaded_Deal)
            Me.Thread.Start()

        End Sub

        ''' <summary>
        ''' Runs on the worker thread. After each card it sleeps and then checks
        ''' ThreadCloseRequested, so closing the game can stop the deal between cards. ThreadRunning
        ''' is cleared on every exit path.
        ''' </summary>
        Private Sub Threaded_Deal()
            Me.ThreadRunning = True

            For ii As Integer = 1 To 3
                'Define hands
                If Hands(ii).Bet > 0 Then
                    'Deal
                    Hands(ii).CardsToBig()
                    ' Each dealt hand is switched to big card layout first. One card goes to every
                    ' main spot with a bet, in index order, before the dealer's single card.
                    Hands(ii).AddCard(False) = Me.Deck.Deal()
                    System.Threading.Thread.Sleep(250)
                    If Me.ThreadCloseRequested Then
                        Me.ThreadRunning = False
                        Exit Sub
                    End If
                End If
            Next

            'Deal dealer hand
            Hands(0).CardsToBig()
            Hands(0).AddCard(False) = Me.Deck.Deal()
            System.Threading.Thread.Sleep(250)
            If Me.ThreadCloseRequested Then
                Me.ThreadRunning = False
                Exit Sub
            End If

            ' mHand starts at the lowest-numbered main spot with a bet; Play then works upward
            ' from there.
            For ii As Integer = 1 To 3
                If Hands(ii).Bet > 0 Then
                    mHand = ii
                    Exit For
                End If
            Next

            ' Both calls run on the control's thread because Play changes buttons and hand states
            ' and may start further threads.
            Me.ThreadInvoke.Invoke(New ControlCallback(AddressOf Me.CallInfo), "")
            Me.ThreadInvoke.Invoke(New ControlCallback(AddressOf Me.Play))
            Me.ThreadRunning = False

        End Sub

        ''' <summary>
        ''' Resolves hand mHand against the dealer by the last card of each. A higher or lower card
        ''' settles the hand and moves on through NextHand, which calls Play again for the next bet
        ''' spot, so decisive hands chain without waiting. On a tie the chain stops until Surrender
        ''' or War is clicked.
        ''' </summary>
        Private Sub Play(ByVal args() As Object)

            Dim playerScore As Integer = GetScore(mHand)
            Dim dealerScore As Integer = GetScore(0)

            If playerScore > dealerScore Then
                Hands(mHand).State = GameState.Win

                ' A tie bet loses whenever the main hand and the dealer differ, whoever wins.
                If Hands(mHand + 3).Bet > 0 Then Hands(mHand + 3).State = GameState.Lose
                NextHand(Nothing)

            ElseIf playerScore < dealerScore Then
                Hands(mHand).State = GameState.Lose

                If Hands(mHand + 3).Bet > 0 Then Hands(mHand + 3).State = GameState.Lose
                NextHand(Nothing)
            Else
                Me.ArrowMoveTo(Hands(mHand).Location.X + 4, Hands(mHand).Location.Y + ARROW_OFFSET_Y, True)
                Me.btnSurrender.Visible = True
                ' War needs a second stake equal to the bet, so its button appears only if the
                ' bank can cover it; Surrender is always offered.
                If MyBase.Bank >= Hands(mHand).Bet Then
                    Me.btnWar.Visible = True
                End If
                ' On a tie the side bet wins at this point, before the player chooses war or
                ' surrender.
                If Hands(mHand + 3).Bet > 0 Then Hands(mHand + 3).State = GameState.Win

            End If

        End Sub

        ''' <summary>
        ''' Settles all spots on the control's thread. Losing stakes are zeroed and added to
        ''' lostTotal. Winning spots add profit to mWinTotal and their stake to mBetTotal, which
        ''' ButtonNewGame later pays out together. For example, a winning 10 bet adds 10 to each
        ''' total, so 20 returns to the bank.
        ''' </summary>
        Private Sub Threaded_ShowOutcome(ByVal args() As Object)

            Dim winnings, lostTotal As Single

            Me.Info(String.Empty)

            Me.mWinTotal = 0
            Me.mBetTotal = 0

            For ii As Integer = 1 To 3
                If Hands(ii).Bet > 0 Then
                    Select Case Hands(ii).State
                        Case GameState.Lose
                            lostTotal += Hands(ii).Bet
                            Hands(ii).Result = New String() {"Bet lose: $" & Hands(ii).Bet.ToString("N2")}
                            Hands(ii).Bet = 0
                        Case GameState.Surrender
                            ' Half the bet was already refunded to the bank when Surrender was
                            ' clicked, so only the lost half is counted and nothing goes to
                            ' mBetTotal.
                            winnings = CSng(Hands(ii).Bet * 0.5)
                            lostTotal += winnings
                            Hands(ii).Result = New String() {"Surrender, lose: $" & winnings.ToString("N2")}
                        Case GameState.Win
                            Me.mWinTotal += Hands(ii).Bet
                            Me.mBetTotal += Hands(ii).Bet
                            Hands(ii).Result = New String() {"Bet win: $" & Hands(ii).Bet.ToString("N2")}
                            Hands(ii).Chips(0).Index = 2
                        Case GameState.War
                            ' Scores now come from the card dealt in the war round, since GetScore
                            ' reads the last card.
                            Dim playerScore As Integer = GetScore(ii)
                            Dim dealerScore As Integer = GetScore(0)

                            'Bet ties
                            If playerScore >= dealerScore Then

                                ' Bet already holds the doubled stake. With a 10 bet raised to 20,
                                ' a war win pays 10 (half) plus the 20 back, for 30. If the war
                                ' ties again and TieTiePlayerWinsMainBet is set, it pays 20 plus
                                ' 20, for 40.
                                If mSettings.TieTiePlayerWinsMainBet = True AndAlso playerScore = dealerScore Then
                                    winnings = Hands(ii).Bet
                                    Me.mWinTotal += winnings
                                    Me.mBetTotal += Hands(ii).Bet
                                    Hands(ii).Chips(0).Index = 2 'Update chip
                                Else
                                    winnings = CSng(Hands(ii).Bet * 0.5)
                                    Me.mWinTotal += winnings
                                    Me.mBetTotal += Hands(ii).Bet
                                End If

                                ' Chips(1) is the second chip placed by the War handler.
                                Hands(ii).Chips(1).Index = 2 'Update chip
                                Hands(ii).Result = New String() {"Bet win: $" & winnings.ToString("N2")}

                                'Bet loses
                            ElseIf playerScore < dealerScore Then
                                lostTotal += Hands(ii).Bet
                                Hands(ii).Result = New String() {"Bet lose: $" & Hands(ii).Bet.ToString("N2")}
                                Hands(ii).Bet = 0

                            End If
                    End Select
                End If
            Next

            For ii As Integer = 4 To 6
                If Hands(ii).Bet > 0 Then
                    Select Case Hands(ii).State
                        Case GameState.Win
                            ' Tie bets pay 10 to 1 and get their stake back: a 5 tie bet adds 50
                            ' to winnings and 5 to the returned stakes.
                            winnings = CSng(Hands(ii).Bet * 10)
                            Me.mWinTotal += winnings
                            Me.mBetTotal += Hands(ii).Bet
                            Hands(ii).Result = New String() {"Bet win: $" & winnings.ToString("N2")}
                            Hands(ii).Chips(0).Index = 2 'Update chip
                        ' Lose is also the state a hand is reset to, so a tie bet whose main hand
                        ' was never assigned another state falls here.
                        Case GameState.Lose
                            lostTotal += Hands(ii).Bet
                            Hands(ii).Bet = 0
                    End Select
                End If
            Next

            ' lostTotal includes the lost half of surrendered bets.
            Me.Result = New String() {"Win: $" & Me.mWinTotal.ToString("N2"), "Lose: $" & lostTotal.ToString("N2")}
            Me.Info(Me.Result)

            ' The round ends here; OnMouseDown and OnMouseUp switch to showing results while New
            ' Game is visible.
            Me.BtnNewGame.Visible = True

        End Sub

        Private Sub ButtonNewGame() Handles Me.ButtonNewGame_Clicked

            ' Pays out the winnings and the returned stakes of winning spots in one step; losing
            ' stakes were already zeroed in Threaded_ShowOutcome.
            Bank += (Me.mWinTotal + Me.mBetTotal)

            'Clear player hand
            Hands(0).Reset()

            'Clear other hands
            For ii As Integer = 1 To 6
                ' Only used spots are reset, which also sets their State back to Lose for the next
                ' round. Penetration is then handed to Shuffle to decide on a reshuffle.
                If Hands(ii).TotalCards > 0 OrElse Hands(ii).Bet > 0 Then Hands(ii).Reset()
            Next

            'Decide whether to shuffle or not
            Shuffle(mSettings.Penetration)

        End Sub

        ''' <summary>
        ''' Places the saved bets again in Rebet's enumeration order, skipping any the remaining
        ''' bank cannot cover. For example, with a bank of 25, 10 on hand 1 and 20 on its tie spot,
        ''' the 10 is placed and the 20 is skipped, since only 15 would remain.
        ''' </summary>
        Private Sub ButtonRebet() Handles Me.ButtonRebet_Clicked

            Dim amount, handIndex As Integer
            Dim entry As IDictionaryEnumerator = Me.Rebet.GetEnumerator()
            Dim totalUsed As Integer

            While (entry.MoveNext())
                handIndex = CType(entry.Key, Integer)
                amount = CType(entry.Value, Integer)
                If Bank - totalUsed >= amount Then
                    Me.Hands(handIndex).Bet = amount
                    Me.Hands(handIndex).Chips(0) = New Sprite(Me.Chip(), 4, 1, Me)
                    Me.Hands(handIndex).Chips(0).Location = Me.Hands(handIndex).ChipsLocation(0)
                    totalUsed += amount
                End If
            End While

            'Update buttons
            Me.BtnDeal.Visible = True

            ' Bank and table total change once, by the sum of placed bets. If none could be
            ' afforded, no money moves and Clear Bets stays hidden.
            If totalUsed > 0 Then
                'Remove cash and chips from the total bet
                Me.SoundPlayChip()
                MyBase.BtnClearBets.Visible = True
                Me.BetTotal += totalUsed
                Me.Bank -= totalUsed
                Me.Update()
            End If

        End Sub

#End Region 'ButtonDealEvents

#Region " Async "

        ''' <summary>
        ''' War round on a worker thread. The dealer gets three cards passed with True, each spot
        ''' marked War gets one more card, and then the dealer gets one more. The last of these
        ''' cards decides each war in Threaded_ShowOutcome, which is invoked on the control's thread
        ''' at the end.
        ''' </summary>
        Private Sub Threaded_War()
            Me.ThreadRunning = True

            For jj As Integer = 1 To 3
                'Deal
                Hands(0).AddCard(True) = Me.Deck.Deal()
                System.Threading.Thread.Sleep(250)
                If Me.ThreadCloseRequested Then
                    Me.ThreadRunning = False
                    Exit Sub
                End If
            Next

            For ii As Integer = 1 To 3
                If Hands(ii).State = GameState.War Then
                    'Deal
                    Hands(ii).AddCard(False) = Me.Deck.Deal()
                    System.Threading.Thread.Sleep(250)
                    If Me.ThreadCloseRequested Then
                        Me.ThreadRunning = False
                        Exit Sub
                    End If
                End If
            Next

            'Deal dealer hand
            Hands(0).AddCard(False) = Me.Deck.Deal()
            System.Threading.Thread.Sleep(250)
            If Me.ThreadCloseRequested Then
                Me.ThreadRunning = False
                Exit Sub
            End If

            Me.ThreadInvoke.Invoke(New ControlCallback(AddressOf Me.Threaded_ShowOutcome))
            Me.ThreadRunning = False

        End Sub

        ''' <summary>
        ''' Pauses briefly after a surrender or war choice, then continues with the next hand on the
        ''' control's thread. Both the Surrender and the War handlers start it; the war cards
        ''' themselves are dealt later by Threaded_War.
        ''' </summary>
        Private Sub Threaded_Surrender()
            Me.ThreadRunning = True
            ArrowVisible = False
            System.Threading.Thread.Sleep(250)
            If Me.ThreadCloseRequested Then
                Me.ThreadRunning = False
                Exit Sub
            End If

            Me.ThreadInvoke.Invoke(New ControlCallback(AddressOf Me.NextHand))
            Me.ThreadRunning = False

        End Sub

#End Region 'Async

#Region " Game Functionality "

        ''' <summary>
        ''' Advances mHand to the next main spot with a bet and plays it. When none remain, any spot
        ''' marked War starts the war round; otherwise the outcome is shown at once. Because Play
        ''' calls NextHand and NextHand calls Play, three decisive hands resolve in a single nested
        ''' chain.
        ''' </summary>
        Private Sub NextHand(ByVal args() As Object)

            'Move on to the next hand with a bet
            Dim found As Boolean = False
            While mHand < 3
                mHand += 1
                If Hands(mHand).Bet > 0 Then
                    found = True
                    Exit While
                End If
            End While

            If found Then
                Play(Nothing)
            Else
                'Check for hands going to war
                Dim warPending As Boolean = False
                For ii As Integer = 1 To 3
                    If Hands(ii).State = GameState.War Then
                        warPending = True
                        Exit For
                    End If
                Next

                If warPending Then
                    ' mHand is cleared before the war deal, since Threaded_War picks spots by
                    ' State rather than by mHand.
                    mHand = 0
                    Me.Thread = New System.Threading.Thread(AddressOf Me.Threaded_War)
                    Me.Thread.Start()
                Else
                    Threaded_ShowOutcome(Nothing)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Surrender returns half the stake to the bank at once. The spot's Bet is left as it is,
        ''' and its State tells Threaded_ShowOutcome to count only the other half as lost.
        ''' </summary>
        Private Sub Threaded_Surrender_EventHandler(ByVal sender As Object, ByVal e As EventArgs) Handles btnSurrender.Click

            Me.btnSurrender.Visible = False
            Me.btnWar.Visible = False
            Me.ArrowVisible = False
            Hands(Me.mHand).State = GameState.Surrender
            Me.Bank += (Hands(Me.mHand).Bet) * 0.5
            Me.Thread = New System.Threading.Thread(AddressOf Me.Threaded_Surrender)
            Me.Thread.Start()

        End Sub

        ''' <summary>
        ''' Going to war takes a second stake equal to the bet from the bank and doubles the spot's
        ''' Bet: 10 becomes 20, with 10 more taken. A second chip is drawn 16 px right of the first.
        ''' </summary>
        Private Sub Threaded_War_EventHandler(ByVal sender As Object, ByVal e As EventArgs) Handles btnWar.Click

            Me.btnSurrender.Visible = False
            Me.btnWar.Visible = False
            Me.ArrowVisible = False
            Hands(Me.mHand).State = GameState.War
            Me.Bank -= Hands(Me.mHand).Bet
            Hands(Me.mHand).Bet += Hands(Me.mHand).Bet
            Hands(Me.mHand).Chips(1) = New Sprite(Me.Chip(), 4, 1, Me)
            Hands(Me.mHand).Chips(1).Location = New Point(Hands(Me.mHand).Chips(0).Location.X + 16, Hands(Me.mHand).Chips(0).Location.Y)
            Me.Thread = New System.Threading.Thread(AddressOf Me.Threaded_Surrender)
            Me.Thread.Start()

        End Sub

        ''' <summary>
        ''' Returns the rank of the hand's last card, with an ace (face value 1) counted as 14 so
        ''' that it beats a king's 13. The hand must hold at least one card.
        ''' </summary>
        Private Function GetScore(ByVal handIndex As Integer) As Integer

            Dim score As Integer = CInt(Hands(handIndex).Cards(Hands(handIndex).TotalCards - 1).FaceValue)
            If score = 1 Then score = 14

            Return score

        End Function

#End Region 'Game Functionality

#Region " Disposable "

        ''' <summary>
        ''' Disposes every hand, including the dealer, and each child control before the base class.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            For Each item As WarHand In Hands
                item.Dispose()
            Next

            For Each ctrl As Control In Me.Controls
                ctrl.Dispose()
                ctrl = Nothing
            Next

            'Dispose any managed resources
            MyBase.Dispose(disposing)
        End Sub

#End Region 'Disposable

#Region " Key functions "

        ''' <summary>
        ''' Keyboard shortcuts act only when the matching button is visible, so a key cannot trigger
        ''' a step out of turn. C, D, N, R, S and W map to Clear Bets, Deal, New Game, Rebet,
        ''' Surrender and War.
        ''' </summary>
        Public Overrides Sub ShortCutKey(ByVal key As System.Windows.Forms.Keys)
            Select Case key
                'Do button clear bets
                Case Keys.C
                    If Me.BtnClearBets.Visible = True Then Me.BtnClearBets_Click(Nothing, Nothing)
                    'Do button deal
                Case Keys.D
                    If Me.BtnDeal.Visible = True Then Me.BtnDeal_Click(Nothing, Nothing)
                    'New game
                Case Keys.N
                    If Me.BtnNewGame.Visible = True Then Me.BtnNewGame_Click(Nothing, Nothing)
                    'Do button Rebet
                Case Keys.R
                    If Me.BtnRebet.Visible = True Then Me.BtnRebet_Click(Nothing, Nothing)
                    'Surrender
                Case Keys.S
                    If Me.btnSurrender.Visible = True Then Me.Threaded_Surrender_EventHandler(Nothing, Nothing)
                    'War
                Case Keys.W
                    If Me.btnWar.Visible = True Then Me.Threaded_War_EventHandler(Nothing, Nothing)
            End Select

        End Sub

#End Region 'Key functions

#Region " Settings "

        ''' <summary>
        ''' Casino War options on top of the shared limits; the limits value is passed straight to
        ''' the base settings.
        ''' </summary>
        Public NotInheritable Class Settings
            Inherits BRARETEC.Casino.CardGame.Settings
            ''' <summary>
            ''' TotalDecks sizes the shoe in the constructor; Penetration is handed to Shuffle after
            ''' each game to decide on reshuffling.
            ''' </summary>
            Private mTotalDecks As Integer = 6
            Private mPenetration As Integer = 16
            ''' <summary>
            ''' When set, a war that ties again pays the whole doubled stake instead of half of it.
            ''' </summary>
            Private mTieTiePlayerWinsMainBet As Boolean = False

            Public Sub New(ByVal limits As Integer)
                MyBase.New(limits)
            End Sub

            Public Property TotalDecks() As Integer
                Get
                    Return mTotalDecks
                End Get
                Set(ByVal Value As Integer)
                    mTotalDecks = Value
                End Set
            End Property

            Public Property Penetration() As Integer
                Get
                    Return mPenetration
                End Get
                Set(ByVal Value As Integer)
                    mPenetration = Value
                End Set
            End Property

            Public Property TieTiePlayerWinsMainBet() As Boolean
                Get
                    Return mTieTiePlayerWinsMainBet
                End Get
                Set(ByVal Value As Boolean)
                    mTieTiePlayerWinsMainBet = Value
                End Set
            End Property

        End Class 'Settings

#End Region 'Settings

#Region " Hand "

        ''' <summary>
        ''' A hand that also records how its round ended; Play, NextHand and Threaded_ShowOutcome
        ''' read that state.
        ''' </summary>
        Private NotInheritable Class WarHand
            Inherits Hand

            Private mState As GameState

            Public Sub New(ByVal parent As CardGame, ByVal cardLocation As Point, ByVal chipLocation As Point)
                MyBase.New(parent, cardLocation, chipLocation)
            End Sub

            Public Property State() As GameState
                Get
                    Return mState
                End Get
                Set(ByVal Value As GameState)
                    mState = Value
                End Set
            End Property

            ''' <summary>
            ''' Reset puts the state back to Lose, the enum's zero value.
            ''' </summary>
            Public Overrides Sub Reset()
                MyBase.Reset()
                mState = GameState.Lose
            End Sub

        End Class 'WarHand

        ''' <summary>
        ''' Lose is 0, so it is also the state of a hand that was never assigned one.
        ''' </summary>
        Private Enum GameState As Integer
            Lose = 0
            Surrender = 1
            War = 2
            Win = 3
        End Enum 'GameState

#End Region 'Hand

    End Class 'CasinoWar

End Namespace 'BRARETEC.Casino.CardGame
