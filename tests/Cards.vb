Imports BRARETEC.Casino.Cards

Public Class CardsTests

    ''' <summary>
    ''' Builds a five-card Poker hand from names such as "9S". Card reads every name but "JK" as a
    ''' face followed by a one-letter suit, so "10H" keeps both digits as its face.
    ''' </summary>
    Private Shared Function Hand(ByVal ParamArray cards() As String) As Poker
        Return New Poker(cards.Select(Function(name) Card(name)).ToArray(), False)
    End Function

    <Fact>
    Public Sub ADeckDealsEveryCardOnceThenThrows()
        ' Two decks make 2 × 52 = 104 cards. That is why the loop deals exactly 104 and each of
        ' the 52 suit-and-face keys must count 2.
        Dim shoe As New Deck(2)
        shoe.Shuffle()

        Dim seen As New Dictionary(Of String, Integer)
        For i As Integer = 1 To 104
            Dim card As Deck.Card = shoe.Deal()
            Dim key As String = card.Suit.ToString() & card.FaceValue.ToString()
            ' A key seen for the first time reads 0 and stores 1. A card dealt three times, or
            ' never dealt, fails the count check below.
            seen(key) = If(seen.ContainsKey(key), seen(key), 0) + 1
        Next

        Assert.Equal(52, seen.Count)
        Assert.All(seen.Values, Sub(count) Assert.Equal(2, count))
        ' The 105th Deal, made on an empty shoe, must throw InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Function() shoe.Deal())
    End Sub

    <Fact>
    Public Sub EveryShuffleGivesTheSameOrderWhileFeatureBitsIsUnset()
        Dim first As New Deck(1)
        first.Shuffle()
        Dim order() As Deck.Card = first.RemainingCardsArray()

        Dim second As New Deck(1)
        second.Shuffle()
        ' Shuffling the first deck a second time must bring back the same order, as the second
        ' assert checks.
        first.Shuffle()

        ' Each card becomes its text plus its suit, so the two orders are compared item by item as
        ' strings.
        Assert.Equal(order.Select(Function(c) c.ToString() & c.Suit), second.RemainingCardsArray().Select(Function(c) c.ToString() & c.Suit))
        Assert.Equal(order.Select(Function(c) c.ToString() & c.Suit), first.RemainingCardsArray().Select(Function(c) c.ToString() & c.Suit))
        ' An unshuffled deck with nothing excluded must differ from the shuffled order, so Shuffle
        ' does move the cards even though it always repeats the same order.
        Assert.NotEqual(New Deck(New Deck.Card() {}).RemainingCardsArray().Select(Function(c) c.ToString() & c.Suit), order.Select(Function(c) c.ToString() & c.Suit))
    End Sub

    <Fact>
    Public Sub PokerRanksHands()
        Assert.Equal(Poker.Rank.HighCard, Hand("AS", "10H", "8D", "4C", "2S").Ranking)
        Assert.Equal(Poker.Rank.OnePair, Hand("9S", "9H", "KD", "4C", "2S").Ranking)
        Assert.Equal(Poker.Rank.TwoPair, Hand("9S", "9H", "4D", "4C", "2S").Ranking)
        Assert.Equal(Poker.Rank.ThreeOfaKind, Hand("9S", "9H", "9D", "4C", "2S").Ranking)
        Assert.Equal(Poker.Rank.Straight, Hand("9S", "8H", "7D", "6C", "5S").Ranking)
        ' The ace counts low here: A-2-3-4-5 is still a Straight.
        Assert.Equal(Poker.Rank.Straight, Hand("5S", "4H", "3D", "2C", "AS").Ranking)
        Assert.Equal(Poker.Rank.Flush, Hand("KH", "9H", "7H", "4H", "2H").Ranking)
        Assert.Equal(Poker.Rank.FullHouse, Hand("9S", "9H", "4D", "4C", "9C").Ranking)
        Assert.Equal(Poker.Rank.FourOfaKind, Hand("9S", "9H", "9D", "9C", "2S").Ranking)
        Assert.Equal(Poker.Rank.StraightFlush, Hand("9D", "8D", "7D", "6D", "5D").Ranking)
        ' An ace-high straight flush ranks as RoyalFlush, not StraightFlush.
        Assert.Equal(Poker.Rank.RoyalFlush, Hand("AC", "KC", "QC", "JC", "10C").Ranking)
    End Sub

    <Fact>
    Public Sub CompareHandWithOrdersRanksThenCards()
        ' A higher ranking wins whatever the cards.
        Assert.Equal(1, Hand("2S", "2H", "3D", "4C", "5H").CompareHandWith(Hand("AS", "KH", "QD", "JC", "9H")))
        ' The result is seen from the left hand, so a flush against a full house gives -1.
        Assert.Equal(-1, Hand("KH", "9H", "7H", "4H", "2H").CompareHandWith(Hand("9S", "9H", "4D", "4C", "9C")))
        ' The same ranking goes to the higher pair, then the higher kicker; the ace is high.
        Assert.Equal(1, Hand("AS", "AH", "3D", "4C", "5H").CompareHandWith(Hand("KS", "KH", "QD", "JC", "9H")))
        Assert.Equal(-1, Hand("9S", "9H", "KD", "4C", "2S").CompareHandWith(Hand("9D", "9C", "AD", "4H", "2H")))
        ' The wheel is the lowest straight.
        Assert.Equal(-1, Hand("5S", "4H", "3D", "2C", "AS").CompareHandWith(Hand("6S", "5H", "4D", "3C", "2H")))
        ' Suits never break a tie: the same faces in hearts and in spades give 0.
        Assert.Equal(0, Hand("KH", "9H", "7H", "4H", "2H").CompareHandWith(Hand("KS", "9S", "7S", "4S", "2S")))
    End Sub

    <Fact>
    Public Sub ADeckWithoutSomeCardsDealsTheRestInOrder()
        ' The king of clubs is listed twice. 52 minus the two distinct cards leaves 50, so the
        ' repeat removes nothing more.
        Dim excluded() As Deck.Card = {New Deck.Card(Suit.Spades, FaceValue.Ace), New Deck.Card(Suit.Clubs, FaceValue.King), New Deck.Card(Suit.Clubs, FaceValue.King)}
        Dim rest As New Deck(excluded)

        Assert.Equal(50, rest.RemainingCards)
        Assert.DoesNotContain(rest.RemainingCardsArray(), Function(c) c.IsSameAs(excluded(0)) OrElse c.IsSameAs(excluded(1)))
        ' Before any Shuffle the cards come in creation order, the ace of spades being left out.
        Assert.Equal(FaceValue.Two, rest.Deal().FaceValue)
    End Sub

End Class
