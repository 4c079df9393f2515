Imports BRARETEC.Casino.Cards

Namespace Casino.CardGame
    ''' <summary>
    ''' Blackjack. Hand 0 is the dealer; hands 1 to 4 are the player's, hand 1 holding the bet and
    ''' the others the hands split from it. Before the dealer peeks, insurance and early surrender
    ''' are offered where the settings allow them; then each hand is played with Hit, Stand,
    ''' Double, Split and Surrender. Blackjack pays 3:2, insurance 2:1.
    ''' </summary>
    Public Class Blackjack
        Inherits CardGame

#Region " Enums "
        ''' <summary>
        ''' Who is offered insurance. None never offers it. DealerHasAce offers it whenever the up
        ''' card is an ace and the bank covers half the stake. PlayerHasBlackjack offers it only
        ''' when hand 1 also holds 21 on two cards.
        ''' </summary>
        Public Enum InsuranceCondition
            None
            DealerHasAce
            PlayerHasBlackjack
        End Enum

        ''' <summary>
        ''' Late allows surrender on an unsplit two-card hand after the peek. Anytime allows it on
        ''' an unsplit hand of any size. Early offers it before the peek wherever the dealer will
        ''' peek, and EarlyVs10 does so only against a ten-valued up card. Where an early mode was
        ''' not offered before the peek, it acts as late surrender.
        ''' </summary>
        Public Enum SurrenderCondition
            None
            Late
            Anytime
            Early
            EarlyVs10
        End Enum

        ''' <summary>
        ''' DrawOneCard gives each split ace one card and stands both hands. NormalPlay plays split
        ''' aces like any other hand. NotAllowed keeps CanSplit from offering a pair led by an ace.
        ''' </summary>
        Public Enum SplitAcesRule
            DrawOneCard
            NormalPlay
            NotAllowed
        End Enum

        ''' <summary>
        ''' Which up cards make the dealer look under the hole card. With no hole card, DealerPeeks
        ''' returns False whatever this says.
        ''' </summary>
        Public Enum DealerPeeksOn
            DoesNotPeek
            Ten
            Ace
            TenAndAce
        End Enum
#End Region

#Region " Class Settings "
        ''' <summary>
        ''' The table rules read by Blackjack's rule functions; an instance is passed in or built
        ''' from the limits, and the game keeps it in m_settings.
        ''' </summary>
        Public NotInheritable Class Settings
            Inherits BRARETEC.Casino.CardGame.Settings

            ''' <summary>
            ''' The field initialisers are the defaults: six decks, penetration 20, a hole card,
            ''' insurance on a dealer ace, no surrender and three splits. Any two ten-valued cards
            ''' split, a split ace draws one card and a split blackjack pays as 21. A hand may
            ''' double after a split and on soft totals, on totals 9 to 11 with two cards. The
            ''' dealer stands on soft 17 and peeks on tens and aces, and DealerWinsAll is off.
            ''' </summary>
            Private m_totalDecks As Integer = 6
            Private m_penetration As Integer = 20
            Private m_holeCard As Boolean = True
            Private m_insurance As Blackjack.InsuranceCondition = Blackjack.InsuranceCondition.DealerHasAce
            Private m_surrender As Blackjack.SurrenderCondition = Blackjack.SurrenderCondition.None
            Private m_resplits As Integer = 3
            Private m_exactPairOnly As Boolean = False
            Private m_splitBJisBJ As Boolean = False
            Private m_splitAces As Blackjack.SplitAcesRule = Blackjack.SplitAcesRule.DrawOneCard
            Private m_ddAfterSplit As Boolean = True
            Private m_ddOnSoftCount As Boolean = True
            ''' <summary>
            ''' Two totals, lowest then highest, both inclusive in CanDouble.
            ''' </summary>
            Private m_ddOnTotalRange() As Integer = {9, 11}
            Private m_ddCardNo As Integer = 2
            Private m_dealerStandOnSoft17 As Boolean = True
            Private m_dealerWinsAll As Boolean = False
            Private m_dealerPeeksOn As Blackjack.DealerPeeksOn = Blackjack.DealerPeeksOn.TenAndAce

            Public Sub New(ByVal limits As Integer)
                MyBase.New(limits)
            End Sub

            ''' <summary>
            ''' Read only by the Blackjack constructor, where it sizes the shoe.
            ''' </summary>
            Public Property TotalDecks() As Integer
                Get
                    Return m_totalDecks
                End Get
                Set(ByVal Value As Integer)
                    m_totalDecks = Value
                End Set
            End Property

            ''' <summary>
            ''' The shoe is shuffled once more than this percent of it has been dealt.
            ''' </summary>
            Public Property Penetration() As Integer
                Get
                    Return m_penetration
                End Get
                Set(ByVal Value As Integer)
                    m_penetration = Value
                End Set
            End Property

            ''' <summary>
            ''' Without a hole card the dealer's second card comes after the player has played.
            ''' </summary>
            Public Property HoleCard() As Boolean
                Get
                    Return m_holeCard
                End Get
                Set(ByVal Value As Boolean)
                    m_holeCard = Value
                End Set
            End Property

            ''' <summary>
            ''' Read by InsuranceOffered each time the player's first two cards have been dealt.
            ''' </summary>
            Public Property InsuranceCondition() As Blackjack.InsuranceCondition
                Get
                    Return m_insurance
                End Get
                Set(ByVal Value As Blackjack.InsuranceCondition)
                    m_insurance = Value
                End Set
            End Property

            ''' <summary>
            ''' Read by EarlySurrenderOffered and CanSurrender; the SurrenderCondition enum
            ''' describes what each value allows.
            ''' </summary>
            Public Property SurrenderCondition() As Blackjack.SurrenderCondition
                Get
                    Return m_surrender
                End Get
                Set(ByVal Value As Blackjack.SurrenderCondition)
                    m_surrender = Value
                End Set
            End Property

            ''' <summary>
            ''' How many splits a round may have.
            ''' </summary>
            Public Property ResplitsAllowed() As Integer
                Get
                    Return m_resplits
                End Get
                Set(ByVal Value As Integer)
                    m_resplits = Value
                End Set
            End Property

            ''' <summary>
            ''' Only cards of one face split; otherwise any two cards worth ten do too.
            ''' </summary>
            Public Property splitExactPairOnly() As Boolean
                Get
                    Return m_exactPairOnly
                End Get
                Set(ByVal Value As Boolean)
                    m_exactPairOnly = Value
                End Set
            End Property

            ''' <summary>
            ''' An ace and a ten on a split hand pay as a blackjack.
            ''' </summary>
            Public Property SplitBJisBJ() As Boolean
                Get
                    Return m_splitBJisBJ
                End Get
                Set(ByVal Value As Boolean)
                    m_splitBJisBJ = Value
                End Set
            End Property

            ''' <summary>
            ''' Checked by CanSplit for a pair led by an ace, and by the split handler to decide
            ''' whether each ace gets one card and stands.
            ''' </summary>
            Public Property splitAcesRule() As Blackjack.SplitAcesRule
                Get
                    Return m_splitAces
                End Get
                Set(ByVal Value As Blackjack.SplitAcesRule)
                    m_splitAces = Value
                End Set
            End Property

            ''' <summary>
            ''' When False, CanDouble refuses any hand whose IsSplit flag is set.
            ''' </summary>
            Public Property DDAllowedAfterSplit() As Boolean
                Get
                    Return m_ddAfterSplit
                End Get
                Set(ByVal Value As Boolean)
                    m_ddAfterSplit = Value
                End Set
            End Property

            ''' <summary>
            ''' A hand whose ace counts 11 may double.
            ''' </summary>
            Public Property DDOnSoftCount() As Boolean
                Get
                    Return m_ddOnSoftCount
                End Get
                Set(ByVal Value As Boolean)
                    m_ddOnSoftCount = Value
                End Set
            End Property

            ''' <summary>
            ''' The lowest (0) and highest (1) total a hand may double on.
            ''' </summary>
            Public Property DDOnTotalRange(ByVal index As Integer) As Integer
                Get
                    ' Only indices 0 and 1 exist; any other index throws from the array.
                    Return m_ddOnTotalRange(index)
                End Get
                Set(ByVal Value As Integer)
                    m_ddOnTotalRange(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' The most cards a hand may hold and still double.
            ''' </summary>
            Public Property DDCardNo() As Integer
                Get
                    Return m_ddCardNo
                End Get
                Set(ByVal Value As Integer)
                    m_ddCardNo = Value
                End Set
            End Property

            ''' <summary>
            ''' When False the dealer draws to soft 17 and stands only on soft 18 or better; hard 17
            ''' stands either way.
            ''' </summary>
            Public Property DealerStandOnSoft17() As Boolean
                Get
                    Return m_dealerStandOnSoft17
                End Get
                Set(ByVal Value As Boolean)
                    m_dealerStandOnSoft17 = Value
                End Set
            End Property

            ''' <summary>
            ''' A dealer blackjack found after play takes doubles and splits too; otherwise only
            ''' the first bet is lost.
            ''' </summary>
            Public Property DealerWinsAll() As Boolean
                Get
                    Return m_dealerWinsAll
                End Get
                Set(ByVal Value As Boolean)
                    m_dealerWinsAll = Value
                End Set
            End Property

            ''' <summary>
            ''' Read by DealerPeeks, and only when HoleCard is True.
            ''' </summary>
            Public Property DealerPeeksOn() As Blackjack.DealerPeeksOn
                Get
                    Return m_dealerPeeksOn
                End Get
                Set(ByVal Value As Blackjack.DealerPeeksOn)
                    m_dealerPeeksOn = Value
                End Set
            End Property
        End Class
#End Region

#Region " Class PlayerHand "
        ''' <summary>
        ''' A hand plus the flags that play and settlement need. The dealer's hand at index 0 uses
        ''' the same type, but its flags stay at their reset values.
        ''' </summary>
        Private Class PlayerHand
            Inherits Hand

            ''' <summary>
            ''' Doubled and Stood are set by the double, stand and split handlers, and Stood makes
            ''' PlayHand pass the hand on. IsSplit marks both hands of a split and gates doubling
            ''' after a split and the blackjack payout. FirstBet is hand 1's stake at the deal,
            ''' before any double.
            ''' </summary>
            Public Doubled As Boolean
            Public Surrendered As Boolean
            Public IsSplit As Boolean
            Public Stood As Boolean
            Public FirstBet As Integer

            Public Sub New(ByVal parent As CardGame, ByVal location As Point, ByVal chipLocation As Point)
                MyBase.New(parent, location, chipLocation)
            End Sub

            ''' <summary>
            ''' The new-game handler calls this on every hand, dealer included, so flags and stake
            ''' start clean each round.
            ''' </summary>
            Public Overrides Sub Reset()
                MyBase.Reset()
                Doubled = False
                Surrendered = False
                IsSplit = False
                Stood = False
                FirstBet = 0
            End Sub

            ''' <summary>
            ''' The best total: an ace counts 11 while that keeps the hand at 21 or under, and soft
            ''' tells whether one does.
            ''' </summary>
            Public Function Total(ByRef soft As Boolean) As Integer
                ' Card values above ten are capped at ten, so a king and a queen count 20. At most
                ' one ace can count 11, since two would pass 21, so one flag and one added ten are
                ' enough.
                Dim sum As Integer
                Dim aces As Boolean
                For i As Integer = 0 To Me.TotalCards - 1
                    sum += Math.Min(CInt(Me.Cards(i).FaceValue), 10)
                    aces = aces OrElse Me.Cards(i).FaceValue = FaceValue.Ace
                Next
                ' The hand is soft only when it holds an ace and the extra ten keeps the sum at 21
                ' or under. For example, a hand with an ace that sums to 16 stays 16, because 26
                ' is over.
                soft = aces AndAlso sum + 10 <= 21
                If soft Then
                    sum += 10
                End If
                Return sum
            End Function

            ''' <summary>
            ''' Passing the literal False for the ByRef soft hands over a temporary, so the soft
            ''' result is discarded.
            ''' </summary>
            Public Function Total() As Integer
                Return Total(False)
            End Function

            ''' <summary>
            ''' Only checks the card count and the total; IsBlackjack decides whether it pays as a
            ''' blackjack on a split hand.
            ''' </summary>
            Public Function IsTwentyOneOnTwo() As Boolean
                Return Me.TotalCards = 2 AndAlso Total() = 21
            End Function

            ''' <summary>
            ''' The total as shown: a soft total gives both counts, as 7/17.
            ''' </summary>
            Public Function TotalText() As String
                ' A soft sum of 17 shows as 7/17, by subtracting the ten that Total added.
                Dim soft As Boolean
                Dim sum As Integer = Total(soft)
                If soft Then
                    Return (sum - 10) & "/" & sum
                End If
                Return sum.ToString()
            End Function
        End Class
#End Region

#Region " Constants "
        ''' <summary>
        ''' Player hands run from index 1 to TOTAL_HANDS, so a round holds at most four player
        ''' hands.
        ''' </summary>
        Private Const TOTAL_HANDS As Integer = 4
        ''' <summary>
        ''' The pause in milliseconds that the worker threads pass to Thread.Sleep after each dealt
        ''' card.
        ''' </summary>
        Private Const DELAY_CARD As Integer = 250
#End Region

#Region " Member Variables "
        ''' <summary>
        ''' The constructor creates these buttons, and each phase shows its own; HideButtons hides
        ''' all seven before new choices are shown.
        ''' </summary>
        Private WithEvents m_btnHit As CGButton
        Private WithEvents m_btnStand As CGButton
        Private WithEvents m_btnDouble As CGButton
        Private WithEvents m_btnSplit As CGButton
        Private WithEvents m_btnSurrender As CGButton
        Private WithEvents m_btnInsurance As CGButton
        Private WithEvents m_btnNo As CGButton

        Private m_settings As Settings
        ''' <summary>
        ''' Carries the hand a mouse press began on, and whether the pointer is over the bet region,
        ''' from OnMouseDown through OnMouseMove to OnMouseUp.
        ''' </summary>
        Private m_clickState As ClickState
        ''' <summary>
        ''' Declares indices 0 to 4: index 0 is the dealer and 1 to 4 are the player's hands.
        ''' </summary>
        Private m_hands(TOTAL_HANDS) As PlayerHand
        ''' <summary>
        ''' The number of player hands in use this round: 1 after the deal, raised by each split,
        ''' and 0 after a new game. Loops over the hands run from 1 to this value.
        ''' </summary>
        Private m_handsInPlay As Integer
        ''' <summary>
        ''' The index of the hand being played; NextHand steps it past m_handsInPlay to hand play
        ''' over to the dealer.
        ''' </summary>
        Private m_active As Integer
        ''' <summary>
        ''' The splits made this round, which CanSplit compares with ResplitsAllowed.
        ''' </summary>
        Private m_splits As Integer
        ''' <summary>
        ''' The insurance stake taken from the bank, or 0 when none was bought; the new-game handler
        ''' clears it.
        ''' </summary>
        Private m_insurance As Integer
        ''' <summary>
        ''' Worker threads call Offer and Settle through this rather than directly.
        ''' </summary>
        Private m_invoker As New ControlInvoker(Me)
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Builds default Settings for the given limits.
        ''' </summary>
        Public Sub New(ByVal limits As Integer)
            Me.New(New Settings(limits))
        End Sub

        Public Sub New(ByVal settings As Settings)
            MyBase.New(2)

            Me.Text = "Blackjack"
            m_settings = settings
            ' The table limits come from the settings, and OnMouseUp keeps each added bet between
            ' them.
            BetTotalMin = m_settings.BetMin
            BetTotalMax = m_settings.BetMax

            m_btnHit = New CGButton(Me, "Hit", New Rectangle(2, 222, 38, 20))
            m_btnStand = New CGButton(Me, "Stand", New Rectangle(42, 222, 38, 20))
            m_btnDouble = New CGButton(Me, "Dbl.", New Rectangle(82, 222, 38, 20))
            m_btnSplit = New CGButton(Me, "Split", New Rectangle(122, 222, 38, 20))
            ' Insurance shares Split's place on the table. Offer shows insurance before the peek,
            ' PlayHand shows split after it, and Peek hides every button in between.
            m_btnInsurance = New CGButton(Me, "Ins.", New Rectangle(122, 222, 38, 20))
            m_btnSurrender = New CGButton(Me, "Surr.", New Rectangle(162, 222, 38, 20))
            ' No sits where Deal does. Deal is hidden once dealing starts, so the two never show
            ' together.
            m_btnNo = New CGButton(Me, "No", BtnDeal.Bounds)
            HideButtons()

            ' The dealer fans left to right; the player's hands stand side by side, each fanning
            ' down to the right over its chips.
            Dim dealer(11) As Point
            Dim player(11) As Point
            ' For example, the fourth dealer card (i = 3) sits 39 right and 6 down from the hand's
            ' location, and the fourth player card sits 21 right and 18 down.
            For i As Integer = 0 To 11
                dealer(i) = New Point(13 * i, 2 * i)
                player(i) = New Point(7 * i, 6 * i)
            Next

            m_hands(0) = New PlayerHand(Me, New Point(70, 12), New Point(0, 0))
            m_hands(0).Layers(1, 1, 1)
            m_hands(0).CardLocationsBig = dealer
            For i As Integer = 1 To TOTAL_HANDS
                ' The player's hands are 60 pixels apart, at x = 4, 64, 124 and 184 for hands 1 to
                ' 4, with their chips 8 pixels further right at y 200.
                m_hands(i) = New PlayerHand(Me, New Point(4 + 60 * (i - 1), 120), New Point(12 + 60 * (i - 1), 200))
                m_hands(i).Layers(1, 1, 1)
                m_hands(i).CardLocationsBig = player
            Next
            ' Only hand 1 takes bets by mouse; split hands get their stake from the split handler.
            m_hands(1).BetRegion = New Rectangle(4, 194, 56, 26)
            m_hands(1).Text = New String() {"Bet", "Blackjack pays 3:2"}

            Background = CType(RM.GetObject("BlackjackTable.png"), Bitmap)
            ' One shoe of TotalDecks decks serves the whole game. NextCard reshuffles it when it
            ' runs out, and the new-game handler calls Shuffle with the penetration.
            Deck = New Deck(m_settings.TotalDecks)
            Deck.Shuffle()
            Draw()
            Update()
        End Sub
#End Region

#Region " Mouse "
        ''' <summary>
        ''' The betting phase is while Deal or Rebet shows; both stay hidden during a round.
        ''' </summary>
        Private ReadOnly Property Betting() As Boolean
            Get
                Return BtnDeal.Visible OrElse BtnRebet.Visible
            End Get
        End Property

        ''' <summary>
        ''' During play, a press on a hand in play marks that hand for a message on release. While
        ''' betting, a press on hand 1's bet region starts a chip press and may show a placeholder
        ''' chip; a press anywhere else shows the limits.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            If ClicksDisabled Then Exit Sub

            If Not Betting Then
                ' When hand areas overlap the later hand wins, since the loop does not stop at the
                ' first match.
                For i As Integer = 1 To m_handsInPlay
                    If m_hands(i).Contains(e.X, e.Y) Then
                        m_clickState.Clicked = True
                        m_clickState.Hand = i
                    End If
                Next
            ElseIf m_hands(1).BetRegion.Contains(e.X, e.Y) Then
                m_clickState.Clicked = True
                m_clickState.Hand = 1
                ' The placeholder shows only when hand 1 has a stake or Bet is above zero. It
                ' takes the frame of the current stake's chip, or frame 0 for a first chip.
                If m_hands(1).Bet > 0 OrElse Bet > 0 Then
                    If m_hands(1).Bet > 0 Then
                        ChipPlaceHolder.Index = m_hands(1).Chips(0).Index
                    Else
                        ChipPlaceHolder.Index = 0
                    End If
                    ChipPlaceHolder.Location = m_hands(1).ChipsLocation(0)
                    ChipPlaceHolder.Visible = True
                End If
                Info(m_hands(1).Text)
            Else
                Info("Min: $" & BetTotalMin & ", Max: $" & BetTotalMax.ToString("N0"))
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            ' Only a press made while betting needs tracking. WithinBounds changes only when the
            ' pointer crosses the edge of the bet region, so the chip is updated once per
            ' crossing.
            If Not m_clickState.Clicked OrElse Not Betting Then Exit Sub

            Dim within As Boolean = m_hands(1).BetRegion.Contains(e.X, e.Y)
            If within <> m_clickState.WithinBounds Then
                m_clickState.WithinBounds = within
                ' Off the bet the chip shows it will not be placed.
                If ChipPlaceHolder.Visible AndAlso Not within Then
                    ChipPlaceHolder.Index = 2
                ElseIf within AndAlso m_hands(1).Bet > 0 Then
                    ChipPlaceHolder.Index = m_hands(1).Chips(0).Index
                End If
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            ' A release without a press of this class's own goes to the base OnClick, but only
            ' while betting.
            If Not m_clickState.Clicked Then
                If Betting Then
                    MyBase.OnClick(e)
                End If
                Exit Sub
            End If
            ' Releasing ends the press, and with it WithinBounds.
            Dim within As Boolean = m_clickState.WithinBounds
            m_clickState.Clicked = False
            ChipPlaceHolder.Visible = False

            ' During play a release only reports on the pressed hand: its result once the round is
            ' settled and New Game shows, otherwise its stake and total.
            If Not Betting Then
                Dim hand As PlayerHand = m_hands(m_clickState.Hand)
                If BtnNewGame.Visible Then
                    Info(hand.Result)
                Else
                    Info("Bet: $" & hand.Bet & ", total: " & hand.TotalText())
                End If
                Exit Sub
            End If

            ' A chip released off the bet region places or removes nothing.
            If Not within Then Exit Sub

            With m_hands(1)
                If RemoveChip AndAlso .Bet > 0 Then
                    SoundPlayChip()
                    ' Takes the whole stake when RemoveAllChips is set; otherwise it takes one
                    ' Bet's worth, never more than the stake.
                    Dim removed As Integer = CInt(IIf(RemoveAllChips, .Bet, Math.Min(Bet, .Bet)))
                    ' A remainder under the table minimum comes off too.
                    If .Bet - removed < BetTotalMin Then
                        removed = .Bet
                    End If
                    .Bet -= removed
                    Bank += removed
                    BetTotal -= removed
                    If .Bet > 0 Then
                        ' The chip sprite alternates between frames 0 and 1 so that each change
                        ' shows.
                        .Chips(0).Index = (.Chips(0).Index + 1) Mod 2
                    ElseIf Rebet.Count > 0 Then
                        BtnClearBets.Visible = False
                        BtnDeal.Visible = False
                        BtnRebet.Visible = True
                    Else
                        BtnClearBets.Visible = False
                    End If
                ElseIf Not RemoveChip Then
                    ' The amount is at least Bet and at least enough to reach the minimum, then
                    ' capped at what reaches the maximum. With a minimum of 10 and a maximum of
                    ' 500, a stake of 0 with a Bet of 5 adds 10, a stake of 495 with a Bet of 25
                    ' adds 5, and a stake of 500 adds 0.
                    Dim added As Integer = Math.Max(Bet, BetTotalMin - .Bet)
                    added = Math.Min(added, BetTotalMax - .Bet)
                    ' Nothing is placed when the stake is already at the maximum or the bank
                    ' cannot cover the amount.
                    If added <= 0 OrElse added > Bank Then
                        SoundPlayDisabled()
                    Else
                        SoundPlayChip()
                        PlaceChips(m_hands(1), added)
                    End If
                End If
            End With

            ' Prompts either for a bet or for the deal, depending on the running total.
            If BetTotal = 0 Then
                Info(MSG_PLACE_BET)
            Else
                Info(MSG_DEAL)
            End If
        End Sub

        ''' <summary>
        ''' Takes amount from the bank onto the hand's bet and shows its chip.
        ''' </summary>
        Private Sub PlaceChips(ByVal hand As PlayerHand, ByVal amount As Integer)
            ' The first chip creates the sprite at the hand's first chip spot; later chips only
            ' flip its frame.
            If hand.Bet = 0 Then
                hand.Chips(0) = New Sprite(Chip(), 4, 1, Me)
                hand.Chips(0).Location = hand.ChipsLocation(0)
            Else
                hand.Chips(0).Index = (hand.Chips(0).Index + 1) Mod 2
            End If
            hand.Bet += amount
            Bank -= amount
            BetTotal += amount
            ' A bet placed while Rebet shows brings Deal back in its place.
            If BtnRebet.Visible Then
                BtnRebet.Visible = False
                BtnDeal.Visible = True
            End If
            BtnClearBets.Visible = True
        End Sub
#End Region

#Region " Table Buttons "
        Private Sub Blackjack_ButtonClearBets_Clicked() Handles MyBase.ButtonClearBets_Clicked
            ' Only hand 1 holds a stake while betting, so only its stake is zeroed here.
            m_hands(1).Bet = 0
        End Sub

        Private Sub Blackjack_ButtonRebet_Clicked() Handles MyBase.ButtonRebet_Clicked
            ' Rebet key 1 holds the previous round's BetTotal, stored at the deal. The stake is
            ' placed only if the bank covers it.
            Dim stake As Integer = CInt(Rebet.Item(1))
            If Bank >= stake Then
                SoundPlayChip()
                PlaceChips(m_hands(1), stake)
            End If
            BtnDeal.Visible = True
        End Sub

        Private Sub Blackjack_ButtonNewGame_Clicked() Handles MyBase.ButtonNewGame_Clicked
            ' Resets the dealer and all four player hands, not only those in play, and clears the
            ' round's counters before Shuffle is called with the penetration.
            For i As Integer = 0 To TOTAL_HANDS
                m_hands(i).Reset()
            Next
            m_insurance = 0
            m_splits = 0
            m_handsInPlay = 0
            Shuffle(m_settings.Penetration)
        End Sub

        Private Sub Blackjack_ButtonDeal_Clicked() Handles MyBase.ButtonDeal_Clicked
            BtnClearBets.Visible = False
            BtnDeal.Visible = False
            ' Mouse clicks stay off while the cards are dealt; Offer turns them back on.
            ClicksDisabled = True

            Rebet.Clear()
            ' The whole stake is kept for Rebet, and hand 1's stake is kept as FirstBet for
            ' settling a dealer blackjack found after play.
            Rebet.Add(1, BetTotal)
            m_hands(1).FirstBet = m_hands(1).Bet
            m_handsInPlay = 1
            m_active = 1

            Info("Dealing…")
            ' Dealing runs on a worker thread so that the pauses between cards do not block the
            ' form.
            Thread = New System.Threading.Thread(AddressOf ThreadDeal)
            Thread.Start()
        End Sub
#End Region

#Region " Threads "
        ''' <summary>
        ''' The next card of the shoe; an empty shoe is shuffled first.
        ''' </summary>
        Private Function NextCard() As Deck.Card
            ' An empty shoe is reshuffled even in the middle of a round, so dealing never runs out
            ' of cards.
            If Deck.RemainingCards = 0 Then
                Deck.Shuffle()
            End If
            Return Deck.Deal()
        End Function

        ''' <summary>
        ''' Deals player, dealer, player and, with a hole card, the dealer's card face down.
        ''' </summary>
        Private Sub ThreadDeal()
            ThreadRunning = True

            ' Each entry names the hand that gets the next card: player, dealer, player, dealer.
            Dim order() As Integer = {1, 0, 1, 0}
            For i As Integer = 0 To 3
                ' The player's cards and the dealer's first card always come. The fourth card
                ' comes only with HoleCard; without it the dealer holds one card until
                ' ThreadDealer.
                If order(i) = 1 OrElse i = 1 OrElse m_settings.HoleCard Then
                    ' The argument is True only for i = 3, the hole card dealt face down.
                    m_hands(order(i)).AddCard(i = 3) = NextCard()
                    System.Threading.Thread.Sleep(DELAY_CARD)
                    ' A close request ends the thread at once, without making any offer.
                    If ThreadCloseRequested Then
                        ThreadRunning = False
                        Exit Sub
                    End If
                End If
            Next

            ' Once all the cards are out, the next step passes to Offer through m_invoker.
            m_invoker.Invoke(New ControlCallback(AddressOf Offer))
            ThreadRunning = False
        End Sub

        ''' <summary>
        ''' Shows the hole card, or deals the dealer's second card, then draws while the dealer
        ''' must, and settles.
        ''' </summary>
        Private Sub ThreadDealer()
            ThreadRunning = True

            Dim dealer As PlayerHand = m_hands(0)
            ' One card means no hole card was dealt, so the second card is drawn now; otherwise
            ' the hole card is turned up.
            If dealer.TotalCards = 1 Then
                dealer.AddCard(False) = NextCard()
            Else
                dealer.TurnOverCard(1)
            End If
            System.Threading.Thread.Sleep(DELAY_CARD)

            ' With no live hand (all bust, surrendered or blackjack), the dealer shows the hand
            ' but draws nothing.
            If LiveHands() Then
                Dim soft As Boolean
                Do
                    Dim total As Integer = dealer.Total(soft)
                    ' The dealer stands on 18 or more and on hard 17, and stands on soft 17 only
                    ' with DealerStandOnSoft17. A total of 16 draws, and soft 17 draws when the
                    ' setting is False.
                    If total > 17 OrElse (total = 17 AndAlso (Not soft OrElse m_settings.DealerStandOnSoft17)) Then
                        Exit Do
                    End If
                    dealer.AddCard(False) = NextCard()
                    System.Threading.Thread.Sleep(DELAY_CARD)
                    If ThreadCloseRequested Then
                        ThreadRunning = False
                        Exit Sub
                    End If
                Loop
            End If

            ' Settle runs through m_invoker whether or not the dealer drew.
            m_invoker.Invoke(New ControlCallback(AddressOf Settle))
            ThreadRunning = False
        End Sub
#End Region

#Region " Rules "
        Private Shared Function IsTen(ByVal card As Deck.Card) As Boolean
            ' The Ten and every face ranked above it count as ten-valued.
            Return card.FaceValue >= FaceValue.Ten
        End Function

        Private ReadOnly Property UpCard() As Deck.Card
            Get
                Return m_hands(0).Cards(0)
            End Get
        End Property

        ''' <summary>
        ''' The dealer looks under a hole card when the up card is one DealerPeeksOn names.
        ''' </summary>
        Private Function DealerPeeks() As Boolean
            ' Without a hole card there is nothing to look under.
            If Not m_settings.HoleCard Then
                Return False
            End If
            Select Case m_settings.DealerPeeksOn
                Case DealerPeeksOn.Ten
                    Return IsTen(UpCard)
                Case DealerPeeksOn.Ace
                    Return UpCard.FaceValue = FaceValue.Ace
                Case DealerPeeksOn.TenAndAce
                    Return IsTen(UpCard) OrElse UpCard.FaceValue = FaceValue.Ace
            End Select
            ' DoesNotPeek, like any other unlisted value, falls through to False.
            Return False
        End Function

        Private Function InsuranceOffered() As Boolean
            ' Insurance needs an ace up and a bank that covers half the stake, rounded down by
            ' integer division: a stake of 25 needs 12.
            If UpCard.FaceValue <> FaceValue.Ace OrElse Bank < m_hands(1).Bet \ 2 Then
                Return False
            End If
            Select Case m_settings.InsuranceCondition
                Case InsuranceCondition.DealerHasAce
                    Return True
                Case InsuranceCondition.PlayerHasBlackjack
                    Return m_hands(1).IsTwentyOneOnTwo()
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Early surrender comes before the dealer peeks, so only where the dealer will peek.
        ''' </summary>
        Private Function EarlySurrenderOffered() As Boolean
            ' Offered only where the dealer will peek. EarlyVs10 also needs a ten-valued up card,
            ' so it is never offered early against an ace.
            Select Case m_settings.SurrenderCondition
                Case SurrenderCondition.Early
                    Return DealerPeeks()
                Case SurrenderCondition.EarlyVs10
                    Return IsTen(UpCard) AndAlso DealerPeeks()
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Late surrender on the first two cards, or at any time, of a hand not split. Early
        ''' surrender is late surrender against the up cards it was not offered on before the peek.
        ''' </summary>
        Private Function CanSurrender(ByVal hand As PlayerHand) As Boolean
            ' No surrender once the round has more than one hand.
            If m_handsInPlay > 1 Then
                Return False
            End If
            Select Case m_settings.SurrenderCondition
                Case SurrenderCondition.Late, SurrenderCondition.Early, SurrenderCondition.EarlyVs10
                    ' An early mode that was already offered before the peek is not offered again.
                    ' One that was not offered acts as late surrender on two cards.
                    Return hand.TotalCards = 2 AndAlso Not EarlySurrenderOffered()
                Case SurrenderCondition.Anytime
                    ' Anytime allows surrender after hits too, on an unsplit hand.
                    Return True
            End Select
            Return False
        End Function

        Private Function CanDouble(ByVal hand As PlayerHand) As Boolean
            Dim soft As Boolean
            Dim total As Integer = hand.Total(soft)
            ' The bank must cover the stake again, and the card count, split, soft and total rules
            ' must all pass. With the defaults, a 5 and a 4 (9) can double, a 10 and a 2 (12)
            ' cannot, and no hand of three cards can.
            Return Bank >= hand.Bet _
                AndAlso hand.TotalCards <= m_settings.DDCardNo _
                AndAlso (Not hand.IsSplit OrElse m_settings.DDAllowedAfterSplit) _
                AndAlso (Not soft OrElse m_settings.DDOnSoftCount) _
                AndAlso total >= m_settings.DDOnTotalRange(0) AndAlso total <= m_settings.DDOnTotalRange(1)
        End Function

        Private Function CanSplit(ByVal hand As PlayerHand) As Boolean
            ' Needs exactly two cards, a split left under ResplitsAllowed, and a bank that covers
            ' a second stake of the same size.
            If hand.TotalCards <> 2 OrElse m_splits >= m_settings.ResplitsAllowed OrElse Bank < hand.Bet Then
                Return False
            End If
            Dim first As Deck.Card = hand.Cards(0)
            Dim second As Deck.Card = hand.Cards(1)
            If first.FaceValue = FaceValue.Ace AndAlso m_settings.splitAcesRule = SplitAcesRule.NotAllowed Then
                Return False
            End If
            If m_settings.splitExactPairOnly Then
                Return first.FaceValue = second.FaceValue
            End If
            ' Without the exact-pair rule, values above ten count as ten, so a king splits with a
            ' ten or a queen.
            Return Math.Min(CInt(first.FaceValue), 10) = Math.Min(CInt(second.FaceValue), 10)
        End Function

        ''' <summary>
        ''' A blackjack pays 3:2: two cards making 21 on the first hand, or on a split hand where
        ''' SplitBJisBJ says so.
        ''' </summary>
        Private Function IsBlackjack(ByVal hand As PlayerHand) As Boolean
            ' A two-card 21 on a split hand counts as a blackjack only when SplitBJisBJ is set;
            ' otherwise it settles as a plain 21.
            Return hand.IsTwentyOneOnTwo() AndAlso (Not hand.IsSplit OrElse m_settings.SplitBJisBJ)
        End Function

        ''' <summary>
        ''' A hand the dealer must beat: not bust, surrendered or a blackjack.
        ''' </summary>
        Private Function LiveHands() As Boolean
            ' Returns True as soon as one hand needs the dealer to draw, and False when no hands
            ' are in play.
            For i As Integer = 1 To m_handsInPlay
                Dim hand As PlayerHand = m_hands(i)
                If Not hand.Surrendered AndAlso hand.Total() <= 21 AndAlso Not IsBlackjack(hand) Then
                    Return True
                End If
            Next
            Return False
        End Function
#End Region

#Region " Play "
        Private Sub HideButtons()
            ' Hides the seven play buttons and leaves the base's table buttons alone.
            For Each button As CGButton In New CGButton() {m_btnHit, m_btnStand, m_btnDouble, m_btnSplit, m_btnSurrender, m_btnInsurance, m_btnNo}
                button.Visible = False
            Next
        End Sub

        ''' <summary>
        ''' Before the dealer peeks: insurance and early surrender, where offered.
        ''' </summary>
        Private Sub Offer(ByVal parms() As Object)
            ' Clicks come back on now that the dealing thread is done.
            ClicksDisabled = False
            Dim insurance As Boolean = InsuranceOffered()
            Dim surrender As Boolean = EarlySurrenderOffered()

            ' Both offers can show at once, and No declines both; the prompt names insurance
            ' whenever it is offered.
            If insurance OrElse surrender Then
                m_btnInsurance.Visible = insurance
                m_btnSurrender.Visible = surrender
                m_btnNo.Visible = True
                If insurance Then
                    Info(New String() {"Insurance?", "Pays 2:1, costs $" & (m_hands(1).Bet \ 2)})
                Else
                    Info("Surrender?")
                End If
            Else
                ' With nothing to offer, play goes straight to the peek.
                Peek()
            End If
        End Sub

        ''' <summary>
        ''' The dealer looks for a blackjack where the rules say; one found ends the round.
        ''' </summary>
        Private Sub Peek()
            HideButtons()
            ' Only a peek that finds a dealer blackjack ends the round early. The hole card is
            ' shown and Settle runs at once, before any hand is played, so hand 1's stake still
            ' equals its FirstBet.
            If DealerPeeks() AndAlso m_hands(0).IsTwentyOneOnTwo() Then
                m_hands(0).TurnOverCard(1)
                Settle(Nothing)
            Else
                ' Otherwise play starts with the active hand, hand 1.
                PlayHand()
            End If
        End Sub

        ''' <summary>
        ''' Offers the active hand its choices, or moves on when it is done.
        ''' </summary>
        Private Sub PlayHand()
            Dim hand As PlayerHand = m_hands(m_active)
            ' A hand that stood, went bust or reached 21 needs no choice and passes on. The Hit
            ' and Split handlers rely on this check to move on.
            If hand.Stood OrElse hand.Total() >= 21 Then
                NextHand()
                Exit Sub
            End If

            ' Points the arrow just above the active hand.
            ArrowMoveTo(hand.Location.X + 4, hand.Location.Y - 22, True)
            m_btnHit.Visible = True
            m_btnStand.Visible = True
            m_btnDouble.Visible = CanDouble(hand)
            m_btnSplit.Visible = CanSplit(hand)
            m_btnSurrender.Visible = CanSurrender(hand)
            ' The up card shows with values above ten counted as ten.
            Info(New String() {"Hand " & m_active & ": " & hand.TotalText(), "Dealer shows " & Math.Min(CInt(UpCard.FaceValue), 10)})
        End Sub

        ''' <summary>
        ''' Moves to the next hand, dealing a split hand its second card; after the last one the
        ''' dealer plays.
        ''' </summary>
        Private Sub NextHand()
            HideButtons()
            m_active += 1
            If m_active <= m_handsInPlay Then
                ' A hand split off holds one card until it is reached and gets its second card
                ' here. Split aces that draw one card already have two.
                If m_hands(m_active).TotalCards = 1 Then
                    m_hands(m_active).AddCard(False) = NextCard()
                End If
                PlayHand()
            Else
                ArrowVisible = False
                Info("Dealer's turn…")
                ' After the last hand the dealer plays on a worker thread, which then settles the
                ' round.
                Thread = New System.Threading.Thread(AddressOf ThreadDealer)
                Thread.Start()
            End If
        End Sub

        Private Sub m_btnInsurance_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnInsurance.Click
            SoundPlayChip()
            ' Half the stake, rounded down, is taken now. Settle pays 2:1 and returns the
            ' insurance on a dealer blackjack: a stake of 25 buys 12 of insurance, which brings
            ' back 24 plus the 12.
            m_insurance = m_hands(1).Bet \ 2
            Bank -= m_insurance
            Peek()
        End Sub

        Private Sub m_btnNo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnNo.Click
            ' Declining insurance or early surrender goes straight to the peek.
            Peek()
        End Sub

        Private Sub m_btnHit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnHit.Click
            ' PlayHand checks the new total, so a bust or a 21 passes on.
            m_hands(m_active).AddCard(False) = NextCard()
            PlayHand()
        End Sub

        Private Sub m_btnStand_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnStand.Click
            m_hands(m_active).Stood = True
            NextHand()
        End Sub

        ''' <summary>
        ''' Doubles the bet for one more card, and the hand stands.
        ''' </summary>
        Private Sub m_btnDouble_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnDouble.Click
            Dim hand As PlayerHand = m_hands(m_active)
            SoundPlayChip()
            ' The bank pays the original stake again before it doubles, so a stake of 20 costs 20
            ' more and becomes 40.
            Bank -= hand.Bet
            hand.Bet *= 2
            hand.Doubled = True
            ' A second chip sprite at the hand's second chip spot shows the doubled stake.
            hand.Chips(1) = New Sprite(Chip(), 4, 1, Me)
            hand.Chips(1).Location = hand.ChipsLocation(1)
            ' The hand gets exactly one card, and Stood keeps it from being offered more.
            hand.AddCard(False) = NextCard()
            hand.Stood = True
            NextHand()
        End Sub

        ''' <summary>
        ''' The second card starts a new hand with the same bet. Split aces drawing one card get
        ''' it at once and stand.
        ''' </summary>
        Private Sub m_btnSplit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnSplit.Click
            Dim hand As PlayerHand = m_hands(m_active)
            ' The new hand takes the next unused index, so split hands are played in index order
            ' after the current one.
            m_splits += 1
            m_handsInPlay += 1
            Dim other As PlayerHand = m_hands(m_handsInPlay)

            ' The second card moves to the new hand, and the old hand is redrawn with the card it
            ' keeps.
            Dim card As Deck.Card = hand.Cards(1)
            hand.RemoveCard(1)
            hand.RedrawCard(0)
            hand.IsSplit = True
            other.IsSplit = True
            other.AddCard(False) = card

            SoundPlayChip()
            other.Chips(0) = New Sprite(Chip(), 4, 1, Me)
            other.Chips(0).Location = other.ChipsLocation(0)
            other.Bet = hand.Bet
            ' The new hand's stake, the same size as the old one, comes from the bank.
            Bank -= hand.Bet

            ' The current hand gets its second card now. The new hand waits for NextHand, unless
            ' split aces draw one card each.
            hand.AddCard(False) = NextCard()
            If card.FaceValue = FaceValue.Ace AndAlso m_settings.splitAcesRule = SplitAcesRule.DrawOneCard Then
                other.AddCard(False) = NextCard()
                hand.Stood = True
                other.Stood = True
            End If
            ' When split aces have both stood, PlayHand passes straight on to NextHand.
            PlayHand()
        End Sub

        ''' <summary>
        ''' Half the bet comes back; before the peek this ends the round.
        ''' </summary>
        Private Sub m_btnSurrender_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnSurrender.Click
            Dim hand As PlayerHand = m_hands(m_active)
            hand.Surrendered = True
            ' Half the stake comes back now; Settle later records the other half as the loss and
            ' zeroes the stake.
            Bank += hand.Bet / 2
            ' If No is showing, this is the offer stage and so an early surrender: the round ends
            ' with the dealer's hand shown, and there is no peek and no play.
            If m_btnNo.Visible Then
                HideButtons()
                m_hands(0).TurnOverCard(1)
                Settle(Nothing)
            Else
                ' A late surrender ends only this hand.
                NextHand()
            End If
        End Sub

        ''' <summary>
        ''' Pays each hand against the dealer: 1:1 a win, 3:2 a blackjack, the bet back on a push,
        ''' 2:1 the insurance when the dealer has blackjack.
        ''' </summary>
        Private Sub Settle(ByVal parms() As Object)
            ' Worked out once, so every hand is settled against the same final dealer total and
            ' blackjack.
            Dim dealerTotal As Integer = m_hands(0).Total()
            Dim dealerBlackjack As Boolean = m_hands(0).IsTwentyOneOnTwo()
            ' win holds the profit and returned holds the stakes given back; both go to the bank
            ' at the end. Losses add nothing, because each stake left the bank when it was placed.
            Dim win, lose, returned As Double

            HideButtons()
            ArrowVisible = False
            For i As Integer = 1 To m_handsInPlay
                Dim hand As PlayerHand = m_hands(i)
                Dim total As Integer = hand.Total()
                Dim stake As Integer = hand.Bet

                ' Surrender is checked first and bust second, so a bust hand loses even when the
                ' dealer also busts.
                If hand.Surrendered Then
                    lose += stake / 2
                    hand.Result = New String() {"Surrender, lose: $" & (stake / 2).ToString("N2")}
                    hand.Bet = 0
                ElseIf total > 21 Then
                    lose += stake
                    hand.Result = New String() {"Bust, lose: $" & stake.ToString("N2")}
                    hand.Bet = 0
                ElseIf IsBlackjack(hand) AndAlso Not dealerBlackjack Then
                    win += stake * 1.5
                    returned += stake
                    hand.Result = New String() {"Blackjack, win: $" & (stake * 1.5).ToString("N2")}
                    hand.Chips(0).Index = 2
                ElseIf dealerBlackjack AndAlso Not IsBlackjack(hand) Then
                    ' Without DealerWinsAll a blackjack found after play takes only the first bet.
                    Dim taken As Integer = stake
                    If Not m_settings.DealerWinsAll Then
                        ' Hand 1 loses only its FirstBet and gets any doubled part back, while
                        ' split hands lose nothing. For example, a stake of 10 doubled to 20 loses
                        ' 10 and gets 10 back.
                        taken = CInt(IIf(i = 1, m_hands(1).FirstBet, 0))
                    End If
                    lose += taken
                    returned += stake - taken
                    hand.Result = New String() {"Dealer blackjack, lose: $" & taken.ToString("N2")}
                    ' The stake is cleared only when all of it was lost.
                    If taken = stake Then
                        hand.Bet = 0
                    End If
                ElseIf dealerTotal > 21 OrElse total > dealerTotal Then
                    win += stake
                    returned += stake
                    hand.Result = New String() {"Win: $" & stake.ToString("N2")}
                    hand.Chips(0).Index = 2
                ElseIf total = dealerTotal Then
                    returned += stake
                    hand.Result = New String() {"Push, bet returned"}
                Else
                    lose += stake
                    hand.Result = New String() {"Lose: $" & stake.ToString("N2")}
                    hand.Bet = 0
                End If
            Next

            ' Insurance is settled once, apart from the hands: it pays 2:1 plus its stake on a
            ' dealer blackjack and is lost otherwise.
            If m_insurance > 0 Then
                If dealerBlackjack Then
                    win += m_insurance * 2
                    returned += m_insurance
                Else
                    lose += m_insurance
                End If
            End If

            ' The bank gets the profit and the stakes together; the Result totals are shown, and
            ' New Game ends the round.
            Bank += win + returned
            Result = New String() {"Win: $" & win.ToString("N2"), "Lose: $" & lose.ToString("N2")}
            Info(Result)
            BtnNewGame.Visible = True
        End Sub
#End Region

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Disposes all five hands, dealer included, before the base is disposed.
            For Each hand As PlayerHand In m_hands
                hand.Dispose()
            Next
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Each key acts only while its button shows. D deals, or doubles in play; N starts a new
        ''' game, or declines the insurance.
        ''' </summary>
        Public Overrides Sub ShortCutKey(ByVal key As Keys)
            ' Each key checks that its button shows, so no key can act in the wrong phase. The
            ' handlers get Nothing for both sender and args.
            Select Case key
                Case Keys.C
                    If BtnClearBets.Visible Then BtnClearBets_Click(Nothing, Nothing)
                Case Keys.D
                    ' D deals while betting and doubles during play; both cannot apply at once,
                    ' since Deal is hidden once dealing starts.
                    If BtnDeal.Visible Then
                        BtnDeal_Click(Nothing, Nothing)
                    ElseIf m_btnDouble.Visible Then
                        m_btnDouble_Click(Nothing, Nothing)
                    End If
                Case Keys.H
                    If m_btnHit.Visible Then m_btnHit_Click(Nothing, Nothing)
                Case Keys.I
                    If m_btnInsurance.Visible Then m_btnInsurance_Click(Nothing, Nothing)
                Case Keys.N
                    ' New Game takes priority; No shows only during the offer stage.
                    If BtnNewGame.Visible Then
                        BtnNewGame_Click(Nothing, Nothing)
                    ElseIf m_btnNo.Visible Then
                        m_btnNo_Click(Nothing, Nothing)
                    End If
                Case Keys.P
                    If m_btnSplit.Visible Then m_btnSplit_Click(Nothing, Nothing)
                Case Keys.R
                    If BtnRebet.Visible Then BtnRebet_Click(Nothing, Nothing)
                Case Keys.S
                    If m_btnStand.Visible Then m_btnStand_Click(Nothing, Nothing)
                Case Keys.U
                    If m_btnSurrender.Visible Then m_btnSurrender_Click(Nothing, Nothing)
            End Select
        End Sub

    End Class
End Namespace
