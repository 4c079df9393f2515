Imports BRARETEC.Casino
Imports BRARETEC.Casino.CardGame

''' <summary>
''' Blackjack from the main window, and each of its settings through New Blackjack(settings).
''' Every table starts with a $10 bet; the shoe is stacked player, dealer up, player, hole card,
''' then the cards drawn in play.
''' </summary>
Public Class BlackjackTests

    ''' <summary>
    ''' Two presses on the betting spot make the $10 bet that every bank figure below starts from,
    ''' so a table reads 10000 − 10 = 9990 before its first deal.
    ''' </summary>
    Private Shared Sub PlaceTen(ByVal game As Game)
        Press(game, 30, 207)
        Press(game, 30, 207)
    End Sub

    ''' <summary>
    ''' Stack runs before D so the deal takes the given cards, and Settle lets the deal finish
    ''' before a test reads the table or presses another key.
    ''' </summary>
    Private Shared Sub Round(ByVal game As Game, ByVal ParamArray cards() As String)
        Stack(game, cards)
        game.ShortCutKey(Keys.D)
        Settle(game)
    End Sub

    ''' <summary>
    ''' A table with these rules, $10 bet and dealt.
    ''' </summary>
    Private Shared Function Table(ByVal window As frmMain, ByVal rules As Action(Of Blackjack.Settings), ByVal ParamArray cards() As String) As Game
        ' A Nothing rules keeps the settings' defaults; otherwise the action changes only the
        ' fields its test names, before the game is built from them.
        Dim settings As New Blackjack.Settings(0)
        If rules IsNot Nothing Then
            rules(settings)
        End If
        Dim game As New Blackjack(settings)
        ' HostGame closes the previous table and hands this one the window's bank, so the tables
        ' one test opens share one running bank. That is why assertions compare against a
        ' window.Bank read earlier.
        window.HostGame(game)
        PlaceTen(game)
        Round(game, cards)
        Return game
    End Function

    Private Shared Function Showing(ByVal game As Game, ByVal button As String) As Boolean
        ' Member reads the named field of the game. A visible button is how the table offers a
        ' move, so these tests check each rule by what the player is offered.
        Return CType(Member(game, button), Control).Visible
    End Function

    ''' <summary>
    ''' Unlike a bare ShortCutKey, this waits for the table to settle after the key.
    ''' </summary>
    Private Shared Sub Key(ByVal game As Game, ByVal k As Keys)
        game.ShortCutKey(k)
        Settle(game)
    End Sub

    <Fact>
    Public Sub ARoundOfBlackjack()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Blackjack", 0)
            PlaceTen(game)

            ' Split eights; the first doubles on 11 to 21, the second stands on 17; the dealer
            ' busts: both hands win 1:1.
            Round(game, "8S", "6H", "8D", "10C", "3S", "10H", "9C", "KD")
            ' The split gives 3S to the first eight; D doubles it, 11 + 10H = 21 at $20; the
            ' second eight takes 9C for 17 and stands; the dealer's 6H + 10C draws KD to 26. Bank:
            ' 9990 − 10 split − 10 double + 40 + 20 = 10030.
            Key(game, Keys.P)
            Key(game, Keys.D)
            Key(game, Keys.S)
            Assert.Equal(10030.0, game.Bank)

            ' Insurance against the ace is lost; the blackjack pays 3:2.
            Key(game, Keys.N)
            ' R places the last $10 again, 10030 − 10 = 10020; insurance costs $5 and the 3:2
            ' blackjack returns $25, so 10020 − 5 + 25 = 10040.
            Key(game, Keys.R)
            Round(game, "AS", "AH", "KD", "5C")
            Key(game, Keys.I)
            Assert.Equal(10040.0, game.Bank)

            ' Insurance pays 2:1 on the dealer's blackjack, which takes the bet.
            Key(game, Keys.N)
            ' 10S + 9D against AH over KC: the rebet and insurance leave 10025, insurance returns
            ' 5 + 10 and the bet is lost, so the bank stays 10040.
            Key(game, Keys.R)
            Round(game, "10S", "AH", "9D", "KC")
            Key(game, Keys.I)
            Assert.Equal(10040.0, game.Bank)

            ' 18 against 18 pushes.
            Key(game, Keys.N)
            Key(game, Keys.R)
            Round(game, "10S", "9H", "8D", "9C")
            Key(game, Keys.S)
            Assert.Equal(10040.0, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub SixFiveBlackjackOpensWithItsTitleAndTheSameRules()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("6:5 Blackjack", 0)
            ' HostGame copies the game's Text into the window's title.
            Assert.Equal("6:5 Blackjack", window.Text)
            PlaceTen(game)
            ' 10S + QD = 20 beats the dealer's 7H + 10C = 17 at 1:1, so 10000 + 10.
            Round(game, "10S", "7H", "QD", "10C")
            Key(game, Keys.S)
            Assert.Equal(10010.0, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub SoftAndHardTotalsAndTheDealersSoft17()
        Using window As frmMain = MainWindow()
            Dim game As Game = Table(window, Nothing, "AS", "10H", "6D", "7C")
            ' The soft hand shows both counts of the ace, 1 and 11.
            Assert.StartsWith("Hand 1: 7/17", Info(game))
            Key(game, Keys.H)
            Assert.StartsWith("Hand 1: 17", Info(game))
            Key(game, Keys.S)

            ' Standing on soft 17 the dealer keeps two cards; hitting it, a third.
            game = Table(window, Nothing, "10S", "AH", "9D", "6C", "2S")
            ' The player's 19 stands against the dealer's soft 17, AH and 6C; the 2S is there only
            ' for a dealer who hits.
            Key(game, Keys.N)
            Key(game, Keys.S)
            ' The first of m_hands holds the dealer's cards: two when the dealer stands on soft
            ' 17, so 19 beats 17 for $10.
            Assert.Equal(2, CType(Member(game, "m_hands"), Array).Cast(Of CardGame.Hand)().First().TotalCards)
            Assert.Equal(10010.0, window.Bank)
            game = Table(window, Sub(s) s.DealerStandOnSoft17 = False, "10S", "AH", "9D", "6C", "2S")
            Key(game, Keys.N)
            Key(game, Keys.S)
            ' Hitting soft 17 with the 2S gives the dealer 19, a push, so the bank stays 10010.
            Assert.Equal(3, CType(Member(game, "m_hands"), Array).Cast(Of CardGame.Hand)().First().TotalCards)
            Assert.Equal(10010.0, window.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub SplitAndDoublePermissions()
        Using window As frmMain = MainWindow()
            ' Doubling: on 9 to 11, on two cards, on soft counts, after splits, as set.
            Assert.True(Showing(Table(window, Nothing, "5S", "6H", "4D", "10C"), "m_btnDouble"))
            Assert.False(Showing(Table(window, Nothing, "7S", "6H", "5D", "10C"), "m_btnDouble"))
            Dim game As Game = Table(window, Nothing, "2S", "6H", "3D", "10C", "4S")
            ' 2 + 3 + 4S = 9 on three cards is refused until DDCardNo allows a third card.
            Key(game, Keys.H)
            Assert.False(Showing(game, "m_btnDouble"))
            game = Table(window, Sub(s) s.DDCardNo = 3, "2S", "6H", "3D", "10C", "4S")
            Key(game, Keys.H)
            Assert.True(Showing(game, "m_btnDouble"))
            Dim softRange As Action(Of Blackjack.Settings) = Sub(s)
                                                                 s.DDOnTotalRange(0) = 13
                                                                 s.DDOnTotalRange(1) = 20
                                                             End Sub
            ' AS + 6D is soft 17, inside the widened 13 to 20 range, until DDOnSoftCount forbids
            ' soft counts.
            Assert.True(Showing(Table(window, softRange, "AS", "6H", "6D", "10C"), "m_btnDouble"))
            Assert.False(Showing(Table(window, Sub(s)
                                                   softRange(s)
                                                   s.DDOnSoftCount = False
                                               End Sub, "AS", "6H", "6D", "10C"), "m_btnDouble"))
            game = Table(window, Nothing, "8S", "6H", "8D", "10C", "3C")
            ' The first split eight draws 3C for 11, a doubling total.
            Key(game, Keys.P)
            Assert.True(Showing(game, "m_btnDouble"))
            game = Table(window, Sub(s) s.DDAllowedAfterSplit = False, "8S", "6H", "8D", "10C", "3C")
            Key(game, Keys.P)
            Assert.False(Showing(game, "m_btnDouble"))

            ' Splitting: any two tens unless exact pairs only, as many splits as allowed, aces
            ' by their rule.
            Assert.True(Showing(Table(window, Nothing, "KS", "6H", "QD", "10C"), "m_btnSplit"))
            Assert.False(Showing(Table(window, Sub(s) s.splitExactPairOnly = True, "KS", "6H", "QD", "10C"), "m_btnSplit"))
            ' ResplitsAllowed counts the first split too: 0 hides splitting altogether, while 1
            ' allows the split but not a second split when the next eight, 8C, comes.
            Assert.False(Showing(Table(window, Sub(s) s.ResplitsAllowed = 0, "8S", "6H", "8D", "10C"), "m_btnSplit"))
            game = Table(window, Sub(s) s.ResplitsAllowed = 1, "8S", "6H", "8D", "10C", "8C")
            Key(game, Keys.P)
            Assert.False(Showing(game, "m_btnSplit"))
            Assert.False(Showing(Table(window, Sub(s) s.splitAcesRule = Blackjack.SplitAcesRule.NotAllowed, "AS", "6H", "AD", "10C"), "m_btnSplit"))

            ' Split aces draw one card each and stand; 21 there pays 3:2 only as a split
            ' blackjack.
            Dim bank As Double = window.Bank
            ' Each split ace draws a king for 21 against the dealer's 6H + 10C + 2C = 18. Two $10
            ' hands won at 1:1 net $20, or $30 at 3:2.
            game = Table(window, Nothing, "AS", "6H", "AD", "10C", "KS", "KH", "2C")
            Key(game, Keys.P)
            Assert.Equal(bank + 20, game.Bank)
            bank = game.Bank
            game = Table(window, Sub(s) s.SplitBJisBJ = True, "AS", "6H", "AD", "10C", "KS", "KH", "2C")
            Key(game, Keys.P)
            Assert.Equal(bank + 30, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub SurrenderAndInsuranceConditions()
        Using window As frmMain = MainWindow()
            Dim late As Action(Of Blackjack.Settings) = Sub(s) s.SurrenderCondition = Blackjack.SurrenderCondition.Late
            ' By default there is no surrender on 10 + 6 against 9H.
            Assert.False(Showing(Table(window, Nothing, "10S", "9H", "6D", "8C"), "m_btnSurrender"))
            Dim game As Game = Table(window, late, "10S", "9H", "6D", "8C", "2S")
            Assert.True(Showing(game, "m_btnSurrender"))
            ' Late surrender goes away once the player draws.
            Key(game, Keys.H)
            Assert.False(Showing(game, "m_btnSurrender"))
            game = Table(window, Sub(s) s.SurrenderCondition = Blackjack.SurrenderCondition.Anytime, "10S", "9H", "6D", "8C", "2S")
            Key(game, Keys.H)
            Dim bank As Double = game.Bank
            ' bank is read after the hit with the $10 still in play, so the surrendered half comes
            ' back as +5.
            Key(game, Keys.U)
            Assert.Equal(bank + 5, game.Bank)

            ' Early surrender comes before the peek, so it holds against a blackjack; not against
            ' an ace under EarlyVs10. Against the other up cards it is late surrender.
            bank = window.Bank
            ' bank is read from the previous table before this one takes its $10. Surrendering 16
            ' against AH over KC keeps half, bank − 5, instead of the − 10 the blackjack would
            ' take.
            game = Table(window, Sub(s) s.SurrenderCondition = Blackjack.SurrenderCondition.Early, "10S", "AH", "6D", "KC")
            Key(game, Keys.U)
            Assert.Equal(bank - 5, game.Bank)
            Assert.False(Showing(Table(window, Sub(s) s.SurrenderCondition = Blackjack.SurrenderCondition.EarlyVs10, "10S", "AH", "6D", "5C"), "m_btnSurrender"))
            Assert.True(Showing(Table(window, Sub(s) s.SurrenderCondition = Blackjack.SurrenderCondition.EarlyVs10, "10S", "KH", "6D", "5C"), "m_btnSurrender"))
            bank = window.Bank
            ' Against 9H over 8C, early surrender acts as late surrender: KS + 4D = 14 gives up
            ' half, bank − 5.
            game = Table(window, Sub(s) s.SurrenderCondition = Blackjack.SurrenderCondition.Early, "KS", "9H", "4D", "8C")
            Key(game, Keys.U)
            Assert.Equal(bank - 5, game.Bank)

            ' Insurance: against an ace, never, or with a player blackjack only.
            Assert.True(Showing(Table(window, Nothing, "10S", "AH", "6D", "5C"), "m_btnInsurance"))
            Assert.False(Showing(Table(window, Sub(s) s.InsuranceCondition = Blackjack.InsuranceCondition.None, "10S", "AH", "6D", "5C"), "m_btnInsurance"))
            Dim blackjackOnly As Action(Of Blackjack.Settings) = Sub(s) s.InsuranceCondition = Blackjack.InsuranceCondition.PlayerHasBlackjack
            ' PlayerHasBlackjack offers insurance for AS + KD but not for 10 + 6 against the same
            ' ace.
            Assert.False(Showing(Table(window, blackjackOnly, "10S", "AH", "6D", "5C"), "m_btnInsurance"))
            Assert.True(Showing(Table(window, blackjackOnly, "AS", "AH", "KD", "5C"), "m_btnInsurance"))
        End Using
    End Sub

    <Fact>
    Public Sub ADealerBlackjackAfterPlayTakesDoublesOnlyWhenItWinsAll()
        Using window As frmMain = MainWindow()
            ' No hole card: the dealer's king comes after the player doubles 11 to 20.
            Dim game As Game = Table(window, Sub(s) s.HoleCard = False, "5S", "AH", "6D", "9C", "KC")
            Assert.Equal(1, CType(Member(game, "m_hands"), Array).Cast(Of CardGame.Hand)().First().TotalCards)
            Key(game, Keys.N)
            Key(game, Keys.D)
            ' Doubling 5 + 6 with 9C makes 20 at $20. The dealer's KC then makes blackjack, yet
            ' only the first $10 is lost: 10000 − 10 = 9990.
            Assert.Equal(9990.0, game.Bank)
            game = Table(window, Sub(s)
                                     s.HoleCard = False
                                     s.DealerWinsAll = True
                                 End Sub, "5S", "AH", "6D", "9C", "KC")
            Key(game, Keys.N)
            Key(game, Keys.D)
            ' DealerWinsAll takes the doubled stake too: 9990 − 20 = 9970.
            Assert.Equal(9970.0, game.Bank)
        End Using
    End Sub

End Class
