' Runs a Caribbean-style stud poker table on a card-game form. The player drags chips onto an ante
' region, and Deal starts a worker thread that deals five cards each to player and dealer and then
' offers Fold or Play. Both choices start a second worker thread that reveals and re-lays the
' dealer's cards, decides whether the dealer qualifies, and settles the ante and play bet into
' Bank. Worker threads reach the UI only through the ControlInvoker, and each checks
' ThreadCloseRequested after every pause so it can stop early. Three Hand objects are shared
' throughout: index 0 is the dealer, 1 the ante and 2 the play bet, and the mouse handlers use the
' visibility of the Deal, Rebet and NewGame buttons as the phase flag.
Imports System.Windows.Forms
Imports System.Threading
Imports BRARETEC.Casino.Cards
Imports BRARETEC.Casino.Cards.Poker.Rank

Namespace Casino.CardGame
    Public NotInheritable Class CaribbeanPoker
        Inherits CardGame

        ''' <summary>
        ''' Fold and Play stay hidden until Prep shows them after the deal, and both click handlers
        ''' hide them again before starting the reveal.
        ''' </summary>
        Dim WithEvents btnFold As CGButton
        Dim WithEvents btnPlay As CGButton

        ''' <summary>
        ''' Per-seat state added to the base hand: the evaluated poker hand built from its cards,
        ''' and a fold flag that Results reads to choose the payout branch.
        ''' </summary>
        Private Class Hand : Inherits CardGame.Hand

            ''' <summary>
            ''' Reset does not clear this. Deal and Fold rebuild it from the hand's cards each round
            ''' before it is read.
            ''' </summary>
            Private _CardsHand As Cards.Poker
            ''' <summary>
            ''' For the player this means the player folded. For the dealer, Flip sets it when the
            ''' dealer hand does not qualify.
            ''' </summary>
            Private _Fold As Boolean = False

            Public Sub New(ByVal parent As CardGame, ByVal cardLocation As Point, ByVal chipLocation As Point)
                MyBase.New(parent, cardLocation, chipLocation)
            End Sub

            ''' <summary>
            ''' Clears the fold flag so a new round starts with neither side folded.
            ''' btnNewGame_Clicked calls this on all three hands.
            ''' </summary>
            Public Overrides Sub Reset()
                MyBase.Reset()
                _Fold = False
            End Sub

            Public Property Fold() As Boolean
                Get
                    Return _Fold
                End Get
                Set(ByVal Value As Boolean)
                    _Fold = Value
                End Set
            End Property

            Public Property CardsHand() As Cards.Poker
                Get
                    Return _CardsHand
                End Get
                Set(ByVal Value As Cards.Poker)
                    _CardsHand = Value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Only forwards the limits value to the shared settings base, whose BetMin and BetMax
        ''' become the ante limits.
        ''' </summary>
        Public NotInheritable Class Settings
            Inherits Global.BRARETEC.Casino.CardGame.Settings
            Public Sub New(ByVal limits As Integer)
                MyBase.New(limits)
            End Sub
        End Class

        Private _Settings As Settings
        ''' <summary>
        ''' Tracks one press-drag-release: whether the press hit the ante region, which hand it
        ''' targets (only hand 1 is ever set), and whether the pointer is currently inside the
        ''' relevant area.
        ''' </summary>
        Private _ClickState As ClickState
        Private Hands(2) As Hand
        ''' <summary>
        ''' Multipliers for the play bet on a player win. They are read by position using the player
        ''' hand's Ranking value, one entry per ranking named in Flip, from high card up to royal
        ''' flush.
        ''' </summary>
        Private PayTable() As Integer = {1, 1, 2, 3, 4, 5, 7, 20, 50, 100}
        ''' <summary>
        ''' Marshals calls from the Deal and Fold worker threads onto the form's thread before they
        ''' touch controls.
        ''' </summary>
        Private Invoker As New ControlInvoker(Me)

        Public Sub New(ByVal limits As Integer)

            ' Wraps the limits in a Settings so both constructors share one setup path.
            MyClass.New(New Settings(limits))

        End Sub

        Public Sub New(ByVal settings As Settings)
            MyBase.New(2)

            Me.Text = "Caribbean Poker"
            _Settings = settings
            BetTotalMin = _Settings.BetMin
            BetTotalMax = _Settings.BetMax

            ' The Play button reuses the Deal button's bounds, so it appears in the same spot once
            ' Deal is hidden.
            btnPlay = New CGButton(Me, "Play", BtnDeal.Bounds)
            btnPlay.Visible = False
            btnFold = New CGButton(Me, "Fold", New Rectangle(162, 222, 38, 20))
            btnFold.Visible = False

            ' Fan offsets for five cards: each card sits 13 px right of and 2 px lower than the
            ' one before, giving (0,0), (13,2), (26,4), (39,6), (52,8).
            Dim locations(4) As Point
            For i As Integer = 0 To 4
                locations(i) = New Point(13 * i, i * 2)
            Next

            Hands(0) = New Hand(Me, New Point(79, 16), New Point(0, 0))
            With Hands(0)
                .Layers(1, 1, 1)
                ' Cloned so the dealer and player hands each own a separate offset array.
                .CardLocationsBig = CType(locations.Clone(), Point())
            End With

            Hands(1) = New Hand(Me, New Point(147, 142), New Point(113, 135))
            With Hands(1)
                .Layers(1, 1, 1)
                .BetRegion = New Rectangle(95, 120, 50, 50)
                .CardLocationsBig = CType(locations.Clone(), Point())

                ' Shown by OnMouseDown when the player presses on the ante region.
                .Text = New String() {"Ante"}
            End With

            ' The play-bet hand holds only a chip, so it gets no card location or card offsets.
            ' Its chip is created in btnPlay_Click.
            Hands(2) = New Hand(Me, New Point(), New Point(113, 188))
            With Hands(2)
                .Layers(1, 1, 1)
                .BetRegion = New Rectangle(95, 173, 50, 50)
            End With

            Background = CType(RM.GetObject("CaribbeanPokerTable.png"), Bitmap)
            Deck = New Cards.Deck(1)
            Deck.Shuffle()
            Draw()
            Update()
        End Sub

        ''' <summary>
        ''' Starts a chip drag only during the betting phase (Deal or Rebet visible) and only on the
        ''' ante region. A press elsewhere just shows the table limits.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            If ClicksDisabled Then Exit Sub

            If (BtnDeal.Visible OrElse BtnRebet.Visible) Then

                If Hands(1).BetRegion.Contains(e.X, e.Y) Then
                    _ClickState.Clicked = True
                    _ClickState.Hand = 1
                End If

                If Not _ClickState.Clicked Then
                    Info("Min: $" & BetTotalMin & ", Max: $" & BetTotalMax.ToString("N0"))

                Else
                    ' A placeholder chip follows the drag when there is a chip already on the ante
                    ' or a nonzero per-click Bet amount. It shows the ante chip's frame, or frame
                    ' 0 for an empty ante.
                    If Hands(_ClickState.Hand).Bet > 0 OrElse Bet > 0 Then
                        If Hands(_ClickState.Hand).Bet > 0 Then
                            ChipPlaceHolder.Index = Hands(_ClickState.Hand).Chips(0).Index
                        Else
                            ChipPlaceHolder.Index = 0
                        End If

                        ChipPlaceHolder.Location = Hands(_ClickState.Hand).ChipsLocation(0)
                        ChipPlaceHolder.Visible = True
                    End If

                    Info(Hands(_ClickState.Hand).Text)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs only while a press is held. After betting, it tracks whether the pointer is over
        ''' the hand and reports the result or bet when it re-enters. During betting, it tracks the
        ''' ante region and sets the placeholder chip's frame as the pointer leaves or returns.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            If Not _ClickState.Clicked Then Exit Sub
            If Not (BtnDeal.Visible OrElse BtnRebet.Visible) Then

                If _ClickState.WithinBounds Then
                    If Not Hands(_ClickState.Hand).Contains(e.X, e.Y) Then
                        _ClickState.WithinBounds = False
                    End If
                ElseIf Hands(_ClickState.Hand).Contains(e.X, e.Y) Then
                    _ClickState.WithinBounds = True
                    If BtnNewGame.Visible Then
                        Info(Hands(_ClickState.Hand).Result)
                    Else
                        Info("Bet: $" & Hands(_ClickState.Hand).Bet)
                    End If
                End If

            ElseIf _ClickState.WithinBounds Then
                If Not Hands(_ClickState.Hand).BetRegion.Contains(e.X, e.Y) Then
                    _ClickState.WithinBounds = False
                    If ChipPlaceHolder.Visible Then
                        ChipPlaceHolder.Index = 2
                    End If
                End If
            ElseIf Hands(_ClickState.Hand).BetRegion.Contains(e.X, e.Y) Then
                _ClickState.WithinBounds = True
                If ChipPlaceHolder.Visible Then
                    ChipPlaceHolder.Index = 2
                End If
                If Hands(_ClickState.Hand).Bet > 0 Then
                    ChipPlaceHolder.Index = Hands(_ClickState.Hand).Chips(0).Index
                Else
                    ChipPlaceHolder.Index = 0
                End If
                ChipPlaceHolder.Visible = True
            End If
        End Sub

        ''' <summary>
        ''' Completes a press. During play it only updates the info line. During betting, a release
        ''' inside the ante region removes or adds chips, keeping the ante at zero or between
        ''' BetTotalMin and BetTotalMax, and adding only what Bank covers.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            Dim betRemoved As Integer
            If _ClickState.Clicked Then
                If ChipPlaceHolder.Visible Then
                    ChipPlaceHolder.Visible = False
                End If

                If Not (BtnDeal.Visible OrElse BtnRebet.Visible) Then 'game in progress
                    If BtnNewGame.Visible Then 'hand in progress
                        Info(Hands(_ClickState.Hand).Result)
                    ElseIf _ClickState.WithinBounds Then
                        Info("")
                    End If
                ElseIf _ClickState.WithinBounds Then

                    ' Remove Bet
                    If RemoveChip AndAlso Hands(_ClickState.Hand).Bet > 0 Then
                        SoundPlayChip()
                        With Hands(_ClickState.Hand)

                            ' Removes the whole ante when RemoveAllChips is set, otherwise one Bet
                            ' amount, clamped to what is on the hand.
                            betRemoved = IIf(RemoveAllChips, _
                                                .Bet, Bet)
                            If betRemoved > .Bet Then
                                betRemoved = .Bet
                            End If
                            ' A removal that would leave a nonzero ante below the minimum takes
                            ' everything instead. For example, with minimum 5, ante 10 and Bet 7,
                            ' 3 would remain, so all 10 goes back to Bank.
                            If (.Bet - betRemoved <> 0) AndAlso (.Bet - betRemoved < BetTotalMin) Then
                                betRemoved = Hands(_ClickState.Hand).Bet
                            End If
                            .Bet -= betRemoved
                            Bank += betRemoved
                            BetTotal -= betRemoved

                            ' Chip frames alternate between 0 and 1 on each change of a nonzero
                            ' ante.
                            If .Bet > 0 Then
                                'Change chip values
                                .Chips(0).Index = (.Chips(0).Index + 1) Mod 2
                            End If
                        End With
                        If BetTotal = 0 Then
                            'No bets left on the table

                            BtnClearBets.Visible = False
                            ' With the table empty and a previous round's bet remembered, Rebet
                            ' replaces Deal as the way to start.
                            If Rebet.Count > 0 Then
                                BtnDeal.Visible = False
                                BtnRebet.Visible = True
                            End If
                        End If
                        'Add Bet
                    ElseIf Bet Then

                        'Check if maximum can be bet
                        With Hands(_ClickState.Hand)
                            ' An ante already at the maximum cannot grow, so the click only plays
                            ' the disabled sound.
                            If .Bet = BetTotalMax Then
                                SoundPlayDisabled()
                            Else

                                Dim _bet As Integer = Bet

                                'Betting minimums
                                If (.Bet = 0) AndAlso (_bet < BetTotalMin) Then
                                    ' The first chip is raised to the minimum, and any chip is cut
                                    ' so the ante stops at the maximum. For example, with minimum
                                    ' 5, maximum 100, ante 95 and Bet 10, only 5 is added.
                                    _bet = BetTotalMin
                                End If

                                'Betting maximums
                                If (_bet + .Bet) > BetTotalMax Then
                                    _bet = BetTotalMax - .Bet
                                End If

                                ' If the adjusted amount exceeds Bank, nothing changes and the
                                ' disabled sound plays.
                                If _bet > Bank Then
                                    SoundPlayDisabled()

                                    'Process bet
                                Else
                                    SoundPlayChip()
                                    If .Bet = 0 Then
                                        ' The first chip creates the four-frame sprite at the
                                        ' hand's chip location. Later chips only flip its frame.
                                        .Chips(0) = New Sprite(Chip(), 4, 1, Me)
                                        .Chips(0).Location = .ChipsLocation(0)
                                    Else
                                        'Change chip values
                                        .Chips(0).Index = (.Chips(0).Index + 1) Mod 2
                                    End If

                                    .Bet += _bet
                                    Bank -= _bet
                                    BetTotal += _bet
                                    ' Placing a bet turns Rebet back into Deal and makes Clear
                                    ' Bets available.
                                    If BtnRebet.Visible Then
                                        BtnRebet.Visible = False
                                        BtnDeal.Visible = True
                                    End If
                                    If Not BtnClearBets.Visible Then
                                        BtnClearBets.Visible = True
                                    End If
                                End If
                            End If
                        End With


                    End If

                    'display info
                    If BetTotal = 0 Then
                        Info(MSG_PLACE_BET)
                    Else
                        Info(MSG_DEAL)
                    End If
                End If
                ' Ends the drag, so later mouse moves are ignored until the next press on the
                ' ante.
                _ClickState.Clicked = False

            ElseIf BtnDeal.Visible OrElse BtnRebet.Visible Then
                If BetTotal = 0 Then
                    Info(MSG_PLACE_BET)

                Else
                    Info(MSG_DEAL)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only the ante and the table total are reset. The play-bet hand holds no money during
        ''' betting, so it needs no clearing.
        ''' </summary>
        Private Sub BtnClearBets_Clicked() Handles MyBase.ButtonClearBets_Clicked
            Hands(1).Bet = 0
            BetTotal = 0
        End Sub

        Private Sub BtnDeal_Clicked() Handles MyBase.ButtonDeal_Clicked
            BtnClearBets.Visible = False
            BtnDeal.Visible = False

            ' Stores the round's total as the single entry that btnRebet_Clicked reads back
            ' through Item(1).
            Rebet.Clear()
            Rebet.Add(1, BetTotal)

            Info("Dealing…")

            ' Dealing runs on a worker thread so the pauses between cards do not block the form.
            ' Its UI steps go through Invoker.
            Thread = New System.Threading.Thread(AddressOf Deal)
            Thread.Start()

        End Sub

        ''' <summary>
        ''' Worker: deals five player cards, evaluates them and announces the rank via Flip, then
        ''' deals five dealer cards and offers Fold and Play via Prep. ThreadRunning is cleared on
        ''' every exit path, including an early stop when ThreadCloseRequested is set after a card.
        ''' </summary>
        Private Sub Deal()

            ThreadRunning = True
            Hands(0).CardsToBig()
            Hands(1).CardsToBig()
            'Deal 5 cards to player
            For i As Integer = 0 To 4
                Hands(1).AddCard(False) = Deck.Deal()
                System.Threading.Thread.Sleep(250)

                If ThreadCloseRequested Then
                    ThreadRunning = False
                    Exit Sub
                End If
            Next

            ' Evaluates the player's five cards once here. Results and Flip read this object
            ' rather than the card sprites.
            Hands(1).CardsHand = New Cards.Poker(Hands(1).ToArray, False)

            Invoker.Invoke(New ControlCallback(AddressOf Flip), New Object() {1})

            Dim delay As Integer = 125

            'Deal 5 cards to dealer
            For i As Integer = 0 To 4
                ' The dealer's first four cards are added with True and the fifth with False, the
                ' same flag every player card uses.
                Hands(0).AddCard(i <> 4) = Deck.Deal()
                System.Threading.Thread.Sleep(delay)

                If ThreadCloseRequested Then
                    ThreadRunning = False
                    Exit Sub
                End If
            Next

            ' Prep runs on the form thread after the last dealer card, so Fold and Play cannot be
            ' pressed before the deal finishes.
            Invoker.Invoke(New ControlCallback(AddressOf Prep), New Object() {})
            ThreadRunning = False
        End Sub

        ''' <summary>
        ''' Worker started by both Fold and Play. It evaluates the dealer's hand, takes the dealer's
        ''' cards off from last to first, and lays them back in the order held by CardsHand. It then
        ''' qualifies the dealer via Flip(0), waits two seconds and settles via Results.
        ''' </summary>
        Private Sub Fold()
            ThreadRunning = True

            ' Built before the cards are removed, because the re-laid cards come from this object.
            Hands(0).CardsHand = New Cards.Poker(Hands(0).ToArray, False)

            For i As Integer = 4 To 0 Step -1
                Hands(0).RemoveCard(i)
                ' Redraws the card now on top after each removal.
                If i > 0 Then
                    Hands(0).RedrawCard(i - 1)
                End If

                System.Threading.Thread.Sleep(125)
                If ThreadCloseRequested Then
                    ThreadRunning = False
                    Exit Sub
                End If
            Next

            For i As Integer = 0 To 4
                Hands(0).AddCard(False) = Hands(0).CardsHand.Cards(i)
                System.Threading.Thread.Sleep(250)

                If ThreadCloseRequested Then
                    ThreadRunning = False
                    Exit Sub
                End If
            Next

            ' Flip(0) must run before Results because it sets the dealer's Fold flag that Results
            ' branches on.
            Invoker.Invoke(New ControlCallback(AddressOf Flip), New Object() {0})

            System.Threading.Thread.Sleep(2000)
            If ThreadCloseRequested Then
                ThreadRunning = False
                Exit Sub
            End If

            Invoker.Invoke(New ControlCallback(AddressOf Results), New Object() {})

            ThreadRunning = False
        End Sub

        ''' <summary>
        ''' Fold is always offered. Play is offered only when Bank covers a play bet of twice the
        ''' ante; for example, an ante of 10 needs a Bank of at least 20.
        ''' </summary>
        Private Sub Prep(ByVal tag() As Object)
            btnFold.Visible = True
            If Bank >= Hands(1).Bet * 2 Then
                btnPlay.Visible = True
            End If
        End Sub

        ''' <summary>
        ''' Settles the round on the form thread. Win and returned amounts are added to Bank
        ''' together at the end. Losses need no Bank change because the stakes were taken from Bank
        ''' when placed.
        ''' </summary>
        Private Sub Results(ByVal tag() As Object)
            Dim win As Double
            Dim lose As Double
            Dim returned As Double

            Info("")

            ' A player fold loses only the ante, since no play bet was placed.
            If Hands(1).Fold Then
                lose = Hands(1).Bet
                Hands(1).Bet = 0
                Result = New String() {"Fold, lose: $" & lose.ToString("N2")}
            ElseIf Not Hands(0).Fold Then
                ' Reached only when the dealer qualifies. CompareHandWith returning 1 means a
                ' player win, -1 a dealer win, and anything else counts as a tie.
                Select Case Hands(1).CardsHand.CompareHandWith(Hands(0).CardsHand)

                    ' The ante pays even money, the play bet pays its PayTable multiple, and both
                    ' stakes come back. For example, ante 10, play 20 and a multiplier of 3 give a
                    ' win of 10 + 60 = 70 and 30 returned, so Bank gains 100.
                    Case 1
                        'Player Win

                        win = Hands(1).Bet + (Hands(2).Bet * PayTable(Hands(1).CardsHand.Ranking))
                        Hands(1).Chips(0).Index = 2
                        Hands(2).Chips(0).Index = 2
                        returned = Hands(1).Bet + Hands(2).Bet
                        Result = New String() {"Win: $" & win.ToString("N2")}
                        VoicePlay("vYouWin", False)

                    ' Both stakes are lost and zeroed on their hands.
                    Case -1
                        'Dealer Win
                        lose = Hands(1).Bet + Hands(2).Bet
                        Hands(1).Bet = 0
                        Hands(2).Bet = 0
                        Result = New String() {"Lose: $" & lose.ToString("N2")}
                        VoicePlay("vDealerWins", False)

                    ' Both stakes are returned and nothing is won.
                    Case Else
                        'Tie

                        returned = Hands(1).Bet + Hands(2).Bet
                        Result = New String() {"Tie, bet returned"}
                        VoicePlay("vPush", False)
                End Select

            Else
                'Dealer fold

                win = Hands(1).Bet
                ' A dealer who does not qualify pays the ante even money and returns both stakes,
                ' with nothing extra on the play bet. For example, ante 10 and play 20 give Bank
                ' 10 + 30 = 40.
                Hands(1).Chips(0).Index = 2
                returned = Hands(1).Bet + Hands(2).Bet
                Result = New String() {"Win: $" & win.ToString("N2")}
            End If

            Info(Result)
            ' NewGame is now the way forward, and its visibility tells the mouse handlers the hand
            ' is finished.
            BtnNewGame.Visible = True

            Bank += win + returned
        End Sub

        ''' <summary>
        ''' Resets all three hands, switches the dealer's card color for the next round, and calls
        ''' the base Shuffle.
        ''' </summary>
        Private Sub btnNewGame_Clicked() Handles MyBase.ButtonNewGame_Clicked
            Dim i As Integer
            For i = 0 To 2
                Hands(i).Reset()
            Next
            Hands(0).RedCards = Not Hands(0).RedCards
            Shuffle(0)
        End Sub

        ''' <summary>
        ''' Replays the stored total as the ante if Bank can cover it. The Deal button is shown
        ''' whether or not the bet was placed.
        ''' </summary>
        Private Sub btnRebet_Clicked() Handles MyBase.ButtonRebet_Clicked
            Dim betSize As Integer = CType(Rebet.Item(1), Integer)

            If Bank >= betSize Then
                SoundPlayChip()

                Hands(1).Chips(0) = New Sprite(Chip(), 4, 1, Me)
                Hands(1).Chips(0).Location = Hands(1).ChipsLocation(0)

                Hands(1).Bet = betSize
                BtnClearBets.Visible = True
                BetTotal = betSize
                Bank -= betSize
                Update()

            End If

            BtnDeal.Visible = True
        End Sub

        ''' <summary>
        ''' Runs on the form thread with the hand index in tag(0). For the dealer (0) it decides
        ''' qualification: a high-card hand qualifies only when its first two cards in CardsHand
        ''' order are an Ace then a King, and a dealer who does not qualify is marked folded. For
        ''' the player it announces the ranking.
        ''' </summary>
        Private Sub Flip(ByVal tag() As Object)
            Dim index As Integer = CType(tag(0), Integer)
            Dim strInfo As String = Nothing

            If index = 0 Then
                If Hands(0).CardsHand.Ranking <= HighCard AndAlso _
                    Not (Hands(0).CardsHand.Cards(0).FaceValue = FaceValue.Ace AndAlso _
                    Hands(0).CardsHand.Cards(1).FaceValue = FaceValue.King) Then

                    Info("Dealer does not qualify")
                    VoicePlay("vDealerDoesNotQualify", False)
                    Hands(0).Fold = True
                Else
                    Info("Dealer qualifies")
                    VoicePlay("vDealerQualifies", False)
                End If
            Else
                Select Case Hands(index).CardsHand.Ranking
                    ' The high-card message names the face of the first card in CardsHand order.
                    Case HighCard : strInfo = (Hands(1).CardsHand.Cards(0).FaceValue.ToString().ToLower() & " High Card")
                    Case OnePair : strInfo = "a Pair"
                    Case TwoPair : strInfo = "Two Pair"
                    Case ThreeOfaKind : strInfo = "a Three of a Kind"
                    Case Straight : strInfo = "a Straight"
                    Case Flush : strInfo = "a Flush"
                    Case FullHouse : strInfo = "a Full House"
                    Case FourOfaKind : strInfo = "a Four of a Kind"
                    Case StraightFlush : strInfo = "a Straight Flush"
                    Case RoyalFlush : strInfo = "a ROYAL FLUSH!"
                End Select
                Info("You have " & strInfo)
            End If
        End Sub

        ''' <summary>
        ''' Folding still runs the dealer reveal thread, so the dealer's cards are shown before
        ''' Results reports the ante lost.
        ''' </summary>
        Private Sub btnFold_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFold.Click
            btnFold.Visible = False
            btnPlay.Visible = False

            Info("")
            Hands(1).Fold = True
            Thread = New System.Threading.Thread(AddressOf Fold)
            Thread.Start()
        End Sub

        Private Sub btnPlay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPlay.Click
            btnFold.Visible = False
            btnPlay.Visible = False

            Info("")
            Hands(2).Chips(0) = New Sprite(Chip(), 4, 1, Me)
            Hands(2).Chips(0).Location = Hands(2).ChipsLocation(0)
            ' The play bet is always twice the ante and is taken from Bank now. Prep showed Play
            ' only if Bank could cover it.
            Hands(2).Bet = Hands(1).Bet * 2
            Bank -= Hands(2).Bet

            Thread = New System.Threading.Thread(AddressOf Fold)
            Thread.Start()
        End Sub

        ''' <summary>
        ''' Disposes the three hands and every child control before the base form.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Hands(0).Dispose()
            Hands(1).Dispose()
            Hands(2).Dispose()
            For Each c As Control In Controls
                c.Dispose()
                c = Nothing
            Next
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Keys C, D, F, N, P and R press the matching button only while it is visible, so keys
        ''' follow the same phase rules as clicks.
        ''' </summary>
        Public Overrides Sub ShortCutKey(ByVal key As Keys)
            Select Case key
                Case Keys.C
                    If BtnClearBets.Visible Then
                        BtnClearBets_Click(Nothing, Nothing)
                    End If
                Case Keys.D
                    If BtnDeal.Visible Then
                        BtnDeal_Click(Nothing, Nothing)
                    End If
                Case Keys.F
                    If btnFold.Visible Then
                        btnFold_Click(Nothing, Nothing)
                    End If
                Case Keys.N
                    If BtnNewGame.Visible Then
                        BtnNewGame_Click(Nothing, Nothing)
                    End If
                Case Keys.P
                    If btnPlay.Visible Then
                        btnPlay_Click(Nothing, Nothing)
                    End If
                Case Keys.R
                    If BtnRebet.Visible Then
                        BtnRebet_Click(Nothing, Nothing)
                    End If
            End Select
        End Sub

    End Class
End Namespace
