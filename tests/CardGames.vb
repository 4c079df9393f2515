Imports BRARETEC.Casino
Imports BRARETEC.Casino.CardGame

''' <summary>
''' The four card tables, opened from the main window as the Games menu opens them. The shoe is
''' stacked where a test needs given cards.
''' </summary>
Public Class CardGameTests

    Private Shared Function Hands(ByVal game As Game, ByVal field As String) As CardGame.Hand()
        Return CType(Member(game, field), Array).Cast(Of CardGame.Hand)().ToArray()
    End Function

    Private Shared Sub Deal(ByVal game As Game)
        game.ShortCutKey(Keys.D)
        Settle(game)
    End Sub

#Region " Baccarat "
    <Fact>
    Public Sub BaccaratPaysPlayerBankerAndTie()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Baccarat", 0)
            ' Two $5 chips on the player, then cleared; then $10 on the player, $10 on the
            ' banker and $5 on the tie.
            Press(game, 120, 187)
            Press(game, 120, 187)
            Assert.Equal(9990.0, game.Bank)
            game.ShortCutKey(Keys.C)
            Assert.Equal(10000.0, game.Bank)
            For Each spot As Point In {New Point(120, 187), New Point(120, 187), New Point(120, 128), New Point(120, 128), New Point(120, 87)}
                Press(game, spot.X, spot.Y)
            Next
            Assert.Equal(9975.0, game.Bank)

            ' The player's natural 9 against 7: the player bet wins 1:1.
            Stack(game, "4S", "3H", "5D", "4C")
            Deal(game)
            Assert.Equal(9995.0, game.Bank)

            ' Rebet; the banker's natural 8 against 5 wins 1:1 less 5%.
            game.ShortCutKey(Keys.N)
            game.ShortCutKey(Keys.R)
            Assert.Equal(9970.0, game.Bank)
            Stack(game, "2S", "4H", "3D", "4C")
            Deal(game)
            Assert.Equal(9989.5, game.Bank)

            ' A tie pays 8:1 and returns the player and banker bets.
            game.ShortCutKey(Keys.N)
            game.ShortCutKey(Keys.R)
            Stack(game, "4S", "4H", "5D", "5C")
            Deal(game)
            Assert.Equal(10029.5, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub BaccaratDrawsByTheThirdCardRules()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Baccarat", 0)
            Press(game, 120, 187)

            ' Each shoe: player, banker, player, banker, then the third cards. The counts are the
            ' cards the player and the banker end with.
            Dim rounds()() As String = {
                New String() {"2S", "3H", "3D", "KC", "8S", "9H"},
                New String() {"2S", "3H", "3D", "KC", "7S", "9H"},
                New String() {"3S", "2H", "3D", "3C", "AS", "9H"},
                New String() {"3S", "3H", "4D", "3C", "AS", "9H"},
                New String() {"AS", "3H", "2D", "3C", "6S", "2H"},
                New String() {"AS", "3H", "2D", "3C", "5S", "2H"},
                New String() {"5S", "KH", "4D", "8C", "9S", "2H"}}
            Dim counts(,) As Integer = {{3, 2}, {3, 3}, {2, 3}, {2, 2}, {3, 3}, {3, 2}, {2, 2}}

            For r As Integer = 0 To rounds.Length - 1
                If r > 0 Then
                    game.ShortCutKey(Keys.N)
                    game.ShortCutKey(Keys.R)
                End If
                Stack(game, rounds(r))
                Deal(game)
                Dim hand() As CardGame.Hand = Hands(game, "_hand")
                Assert.Equal(String.Format("{0}: {1} {2}", r, counts(r, 0), counts(r, 1)), String.Format("{0}: {1} {2}", r, hand(1).TotalCards, hand(0).TotalCards))
            Next

            ' The player wins the last four shoes (the king counts 0) and ties the first three.
            Assert.Equal(10020.0, game.Bank)
        End Using
    End Sub
#End Region

#Region " Caribbean Poker "
    <Fact>
    Public Sub CaribbeanPokerPlaysTheAnteAndPaysThePlayBetFromThePayTable()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Caribbean Poker", 0)
            Press(game, 120, 145)
            Press(game, 120, 145)
            Assert.Equal(9990.0, game.Bank)

            ' A pair of nines against the dealer's ace-king: the ante wins 1:1 and the play bet
            ' (twice the ante) its pay table's 1.
            Stack(game, "9S", "9H", "KD", "4C", "2S", "AS", "KH", "7D", "5C", "3S")
            Deal(game)
            game.ShortCutKey(Keys.P)
            Assert.Equal(9970.0, game.Bank)
            Settle(game)
            Assert.Equal(10030.0, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub CaribbeanPokerDealerQualificationFoldAndPayTable()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Caribbean Poker", 0)
            Press(game, 120, 145)
            Press(game, 120, 145)
            Dim bank As Double = 10000

            ' Each shoe: the player's five cards, the dealer's five, the key pressed and what the
            ' round brings: the dealer without ace-king pays the ante and returns the play bet; a
            ' fold loses the ante; a better dealer takes both; a flush pays the play bet 5:1.
            Dim rounds()() As String = {
                New String() {"2S", "5H", "8D", "10C", "JS", "QS", "JH", "7D", "5C", "3S"},
                New String() {"9S", "9H", "KD", "4C", "2S", "AS", "KH", "7D", "5C", "3S"},
                New String() {"2S", "2H", "KD", "4C", "6S", "3S", "3H", "7D", "5C", "9S"},
                New String() {"KH", "9H", "7H", "4H", "2H", "3S", "3H", "7D", "5C", "9S"}}
            Dim presses() As Keys = {Keys.P, Keys.F, Keys.P, Keys.P}
            Dim results() As Double = {10, -10, -30, 110}

            For r As Integer = 0 To rounds.Length - 1
                If r > 0 Then
                    game.ShortCutKey(Keys.N)
                    game.ShortCutKey(Keys.R)
                End If
                Stack(game, rounds(r))
                Deal(game)
                game.ShortCutKey(presses(r))
                Settle(game)
                bank += results(r)
                Assert.Equal(bank, game.Bank)
            Next
        End Using
    End Sub
#End Region

#Region " Casino War "
    <Fact>
    Public Sub CasinoWarPaysHigherCardsTiesAndWar()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Casino War", 0)
            ' $10 on spot 1, $5 on its tie, $10 on spot 2.
            For Each spot As Point In {New Point(200, 181), New Point(200, 181), New Point(200, 109), New Point(120, 181), New Point(120, 181)}
                Press(game, spot.X, spot.Y)
            Next
            Assert.Equal(9975.0, game.Bank)

            ' Spot 1 ties the dealer's king; spot 2 loses with a queen. War doubles spot 1,
            ' three cards are burnt, and its queen beats the two: the war pays the first bet and
            ' the tie bet 10:1.
            Stack(game, "KS", "QS", "KH", "AS", "AH", "AD", "QD", "2H")
            Deal(game)
            game.ShortCutKey(Keys.W)
            Assert.Equal(9965.0, game.Bank)
            Settle(game)
            game.ShortCutKey(Keys.N)
            Assert.Equal(9965.0 + 10 + 20 + 50 + 5, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub CasinoWarTieHandling()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Casino War", 0)

            ' A tie bet alone is refused.
            Press(game, 200, 109)
            game.ShortCutKey(Keys.D)
            Assert.True(game.Controls.OfType(Of Casino.MsgBox)().Single().Visible)
            Assert.Equal(0, Hands(game, "Hands")(0).TotalCards)
            Tap(game.Controls.OfType(Of Casino.MsgBox)().Single().Controls.OfType(Of CGButton)().Single())
            game.ShortCutKey(Keys.C)

            ' Spot 1 ties each time. Surrender gives half back; a war lost costs both stakes; a
            ' war tied again pays the first stake.
            Press(game, 200, 181)
            Press(game, 200, 181)
            Dim shoes()() As String = {
                New String() {"7S", "7H"},
                New String() {"7S", "7H", "AS", "AH", "AD", "2D", "QH"},
                New String() {"7S", "7H", "AS", "AH", "AD", "QD", "QH"}}
            Dim presses() As Keys = {Keys.S, Keys.W, Keys.W}
            Dim results() As Double = {-5, -20, 10}
            Dim bank As Double = 10000

            For r As Integer = 0 To shoes.Length - 1
                If r > 0 Then
                    game.ShortCutKey(Keys.R)
                End If
                Stack(game, shoes(r))
                Deal(game)
                game.ShortCutKey(presses(r))
                Settle(game)
                game.ShortCutKey(Keys.N)
                bank += results(r)
                Assert.Equal(bank, game.Bank)
            Next
        End Using
    End Sub
#End Region

#Region " Pai Gow Poker "
    Private Shared Sub TapCard(ByVal game As Game, ByVal index As Integer)
        Press(game, 8 + 32 * index + 14, 183)
    End Sub

    ''' <summary>
    ''' The player's front or back hand ("FrontCards", "BackCards") as card names.
    ''' </summary>
    Private Shared Function Half(ByVal game As Game, ByVal field As String) As String
        Dim hand As Object = Hands(game, "CardHand")(1)
        Return String.Join(" ", CType(Member(hand, field), Cards.Deck.Card()).Select(Function(c) c.ToString()))
    End Function

    Private Shared Function Front(ByVal game As Game) As String
        Return Half(game, "FrontCards")
    End Function

    Private Shared Function Back(ByVal game As Game) As String
        Return Half(game, "BackCards")
    End Function

    <Fact>
    Public Sub PaiGowPokerPlaysTheSplitAgainstTheDealersHouseWay()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Pai Gow Poker", 0)
            Press(game, 120, 80)
            Press(game, 120, 80)
            Assert.Equal(9990.0, game.Bank)

            ' King-queen in front and the aces behind beat the dealer's 9-8 and jack high: both
            ' hands win, paid 1:1 less 5%.
            Stack(game, "AS", "AH", "KD", "QC", "9S", "5H", "3D", "2C", "3C", "4H", "6D", "8C", "9D", "JC")
            Deal(game)
            TapCard(game, 2)
            TapCard(game, 3)
            Assert.Equal("King Queen", Front(game))
            Tap(CType(Member(game, "btnDone"), Control))
            Settle(game)
            Assert.Equal(10009.5, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub PaiGowPokerRefusesAStrongerFrontAndSetsTheHouseWay()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Pai Gow Poker", 0)
            Press(game, 120, 80)
            Press(game, 120, 80)

            ' Two aces in front over king high behind are refused with a message box.
            Stack(game, "AS", "AH", "KD", "QC", "9S", "5H", "3D", "2C", "3C", "4H", "6D", "8C", "9D", "JC")
            Deal(game)
            TapCard(game, 0)
            TapCard(game, 1)
            Dim box As Casino.MsgBox = game.Controls.OfType(Of Casino.MsgBox)().Single()
            Assert.True(box.Visible)
            Tap(box.Controls.OfType(Of CGButton)().Single())

            ' The house way keeps a lone pair behind and the next two cards in front.
            game.ShortCutKey(Keys.H)
            Assert.Equal("King Queen", Front(game))

            ' With two high pairs the house way splits them, the lower in front; one hand each
            ' pushes.
            Tap(CType(Member(game, "btnDone"), Control))
            Settle(game)
            game.ShortCutKey(Keys.N)
            game.ShortCutKey(Keys.R)
            Stack(game, "KS", "KH", "QD", "QC", "9S", "5H", "3D", "AC", "AD", "4H", "6D", "8C", "9D", "JC")
            Deal(game)
            game.ShortCutKey(Keys.H)
            Assert.Equal("Queen Queen", Front(game))
            Dim bank As Double = game.Bank
            Tap(CType(Member(game, "btnDone"), Control))
            Settle(game)
            Assert.Equal(bank + 10, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub PaiGowPokerHouseWayWithTripsStraightsAndTheJoker()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Pai Gow Poker", 0)
            Press(game, 120, 80)
            Dim dealer() As String = {"2C", "3C", "4H", "6D", "8C", "9C", "JC"}

            ' Aces over kings: a pair of the aces in front. Seven-card straights: the ace in
            ' front with the top card left over, or with the king. A straight holding a pair of
            ' aces made with the joker: the pair in front, with the joker itself.
            Dim hands()() As String = {
                New String() {"AS", "AH", "AD", "KC", "KS", "KH", "9D"},
                New String() {"7S", "6H", "5D", "4C", "3S", "2H", "AD"},
                New String() {"AS", "KH", "QD", "JC", "10S", "9H", "8D"},
                New String() {"AH", "KD", "QC", "JS", "10H", "9D", "JK"}}
            Dim splits() As String = {
                "Ace Ace / King King King Ace Nine",
                "Ace Seven / Six Five Four Three Two",
                "Ace King / Queen Jack Ten Nine Eight",
                "Ace Joker / King Queen Jack Ten Nine"}
            For r As Integer = 0 To hands.Length - 1
                Stack(game, hands(r).Concat(dealer).ToArray())
                Deal(game)
                game.ShortCutKey(Keys.H)
                Assert.Equal(splits(r), Front(game) & " / " & Back(game))
                Tap(CType(Member(game, "btnDone"), Control))
                Settle(game)
                game.ShortCutKey(Keys.N)
                game.ShortCutKey(Keys.R)
            Next

            ' Split by hand with the joker behind: the back is the best hand it makes, in order.
            Stack(game, New String() {"JK", "9S", "8H", "7D", "6C", "KS", "QH"}.Concat(dealer).ToArray())
            Deal(game)
            TapCard(game, 5)
            TapCard(game, 6)
            Assert.Equal("King Queen / Nine Eight Seven Six Five", Front(game) & " / " & Back(game))
        End Using
    End Sub
#End Region

End Class
