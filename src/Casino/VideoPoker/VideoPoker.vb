' Ranks a five-card hand for several video poker variants and maps the result to a row number, 0
' for the best hand and -1 when no row matches; it also holds the credits, bet amount, round state
' and sound effects that derived games share. Plain hands are ranked by constructing Poker on the
' cards. Hands with a joker or deuces first try every card from a Deck in the wild slot through
' FindRankingForArrayWithAJoker and keep the best result. That helper reports, through its ByRef
' index, where the substitute landed in the sorted cards, and the caller then puts the real wild
' card back at that position. SortResults supports the deuce paths with two or three deuces.
Imports BRARETEC.Casino.Cards
Imports BRARETEC.Casino.Cards.Deck

Namespace Casino.VideoPoker
  Public MustInherit Class VideoPoker
    Inherits Game

    ''' <summary>
    ''' Round phases. GameState stores the current one, and nothing in this class moves it forward,
    ''' so derived games drive the transitions.
    ''' </summary>
    Protected Enum State
      Bet
      Hold
      GameOver
    End Enum

#Region " Variables "
    ' generic variable declarations for anyone who wants ready made commanly used declarations ;)
    Dim mDrawCard As Draw
    Dim mCredits As Integer
    Dim mBetAmount As Integer
    Dim mGameState As State

    ' sounds
    Dim mSoundPlayClick As SoundEffect
    Dim mSoundPlayDealCard As SoundEffect
    Dim mSoundPlayWin As SoundEffect
    Dim mSoundPlayMoneyOut As SoundEffect
    Dim mSoundplayMoneyOutSingle As SoundEffect

#End Region

#Region " Properties "

  Protected ReadOnly Property DrawCard() As Draw
    Get
      Return mDrawCard
    End Get
  End Property

  Protected Property Credits() As Integer
    Get
      Return mCredits
    End Get
    Set(ByVal Value As Integer)
      mCredits = Value
    End Set
  End Property

  Protected Property BetAmount() As Integer
    Get
      Return mBetAmount
    End Get
    Set(ByVal Value As Integer)
      mBetAmount = Value
    End Set
  End Property

  Protected Property GameState() As State
    Get
      Return mGameState
    End Get
    Set(ByVal Value As State)
      mGameState = Value
    End Set
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' These wrappers let derived games play the shared sounds; the SoundEffect fields are private to
  ''' this class.
  ''' </summary>
  Protected Sub SoundPlayClick()
    mSoundPlayClick.Play()
  End Sub

  Protected Sub SoundPlayDealCard()
    mSoundPlayDealCard.Play()
  End Sub

  Protected Sub SoundPlayMoneyOut()
    mSoundPlayMoneyOut.Play()
  End Sub

  Protected Sub SoundPlayMoneyOutSingle()
    mSoundplayMoneyOutSingle.Play()
  End Sub

  Protected Sub SoundPlayWin()
    mSoundPlayWin.Play()
  End Sub

  ''' <summary>
  ''' Evaluates the hand with Poker and returns its sorted cards and ranking through the ByRef
  ''' arguments. rowNo is 0 for a royal flush and rises by one per lower hand down to 8 for a pair;
  ''' it stays -1 for any ranking without a case, such as high card.
  ''' </summary>
  Protected Sub CheckWinners10OrBetter(ByVal cards() As Card, ByRef sortedCards() As Card, ByRef ranking As Poker.Rank, ByRef rowNo As Integer)
    Dim evaluation As New Poker(cards, False)
    sortedCards = evaluation.Cards
    ranking = evaluation.Ranking
    rowNo = -1
    Select Case evaluation.Ranking
      Case Poker.Rank.OnePair
        ' Only the first card of the evaluated order is tested, so the pair is taken to lead that
        ' order. Ace is tested separately from the >= comparison.
        If evaluation.Cards(0).FaceValue = FaceValue.Ace OrElse evaluation.Cards(0).FaceValue >= FaceValue.Ten Then
          rowNo = 8
        End If
      Case Poker.Rank.TwoPair
        rowNo = 7
      Case Poker.Rank.ThreeOfaKind
        rowNo = 6
      Case Poker.Rank.Straight
        rowNo = 5
      Case Poker.Rank.Flush
        rowNo = 4
      Case Poker.Rank.FullHouse
        rowNo = 3
      Case Poker.Rank.FourOfaKind
        rowNo = 2
      Case Poker.Rank.StraightFlush
        rowNo = 1
      Case Poker.Rank.RoyalFlush
        rowNo = 0
    End Select
  End Sub

  ''' <summary>
  ''' Same mapping as CheckWinners10OrBetter; only the lowest paying pair moves from Ten to Jack.
  ''' </summary>
  Protected Sub CheckWinnersJacksOrBetter(ByVal cards() As Card, ByRef sortedCards() As Card, ByRef ranking As Poker.Rank, ByRef rowNo As Integer)
    Dim evaluation As New Poker(cards, False)
    sortedCards = evaluation.Cards
    ranking = evaluation.Ranking
    rowNo = -1
    Select Case evaluation.Ranking
      Case Poker.Rank.OnePair
        If evaluation.Cards(0).FaceValue = FaceValue.Ace OrElse evaluation.Cards(0).FaceValue >= FaceValue.Jack Then
          rowNo = 8
        End If
      Case Poker.Rank.TwoPair
        rowNo = 7
      Case Poker.Rank.ThreeOfaKind
        rowNo = 6
      Case Poker.Rank.Straight
        rowNo = 5
      Case Poker.Rank.Flush
        rowNo = 4
      Case Poker.Rank.FullHouse
        rowNo = 3
      Case Poker.Rank.FourOfaKind
        rowNo = 2
      Case Poker.Rank.StraightFlush
        rowNo = 1
      Case Poker.Rank.RoyalFlush
        rowNo = 0
    End Select
  End Sub

  Protected Sub CheckWinnersWithJoker(ByVal cards() As Card, ByRef sortedCards() As Card, ByRef ranking As Poker.Rank, ByRef rowNo As Integer)
    ' If more than one joker is present, the last one found is the one tracked.
    Dim jokerIndex As Integer = -1
    For X As Integer = 0 To 4
      If cards(X).FaceValue = FaceValue.Joker Then
        jokerIndex = X
      End If
    Next
    If jokerIndex > -1 Then

      Dim fiveOfAKind As Boolean
      Dim unknownCards(4) As Card
      Array.Copy(cards, unknownCards, 5)
      ' The joker goes last, so the four other cards must all match to pass the check below.
      unknownCards(jokerIndex) = cards(4)
      unknownCards(4) = cards(jokerIndex)

      ' The check allows a single change of face value along the array. With the joker last, four
      ' equal faces give exactly one change, at the joker.
      fiveOfAKind = True
      Dim hasJoker As Boolean = False
      For y As Integer = 0 To 3
        If unknownCards(y).FaceValue <> unknownCards(y + 1).FaceValue Then
          If Not hasJoker Then
            hasJoker = True
          Else
            fiveOfAKind = False 'since there are two Jokers, and yes I know I could have just checked if joker = joker or not
            Exit For
          End If
        End If
      Next
      If fiveOfAKind Then
        ranking = Poker.Rank.FiveOfaKind
      Else
        If jokerIndex > -1 Then
          ' jokerIndex is passed ByRef and comes back as the position of the joker's substitute in
          ' sortedCards, which the restore step below relies on.
          FindRankingForArrayWithAJoker(cards, jokerIndex, sortedCards, ranking)
        End If
      End If
    Else
      ' No wild card is present, so Poker ranks the hand directly.
      Dim ranker As New Poker(cards, False)
      With ranker
        sortedCards = .Cards
        ranking = .Ranking
      End With
    End If
    rowNo = -1
    ' This table has more rows than the non-wild games: a pair pays only for kings or aces (row
    ' 10), and five of a kind takes row 1.
    Select Case ranking
      Case Poker.Rank.OnePair
        If sortedCards(0).FaceValue = FaceValue.Ace OrElse sortedCards(0).FaceValue = FaceValue.King Then
          rowNo = 10
        End If
      Case Poker.Rank.TwoPair
        rowNo = 9
      Case Poker.Rank.ThreeOfaKind
        rowNo = 8
      Case Poker.Rank.Straight
        rowNo = 7
      Case Poker.Rank.Flush
        rowNo = 6
      Case Poker.Rank.FullHouse
        rowNo = 5
      Case Poker.Rank.FourOfaKind
        rowNo = 4
      Case Poker.Rank.StraightFlush
        rowNo = 3
      Case Poker.Rank.FiveOfaKind
        rowNo = 1
      Case Poker.Rank.RoyalFlush
        ' A royal flush made with the joker pays row 2. Only a natural royal reaches row 0.
        If jokerIndex > -1 Then
          rowNo = 2
        Else
          rowNo = 0
        End If
    End Select
    ' Overwrites the substitute card chosen by the search with the joker itself, so the displayed
    ' hand shows the wild card where it was used.
    If jokerIndex > -1 AndAlso ranking <> Poker.Rank.FiveOfaKind Then
      sortedCards(jokerIndex) = JokerCard
    End If
  End Sub

  ''' <summary>
  ''' Deuces are wild here. One deuce goes through the same substitution search as the joker, and
  ''' two to four deuces are ranked directly from the remaining cards. Row 0 is a natural royal, row
  ''' 1 is four deuces, and hands below three of a kind get -1.
  ''' </summary>
  Protected Sub CheckWinnersWithDeuces(ByVal cards() As Card, ByRef sortedCards() As Card, ByRef ranking As Poker.Rank, ByRef rowNo As Integer)

    'this function assumes that there can be more than 1 deuce
    Dim deuceCount As Integer = 0
    For x As Integer = 0 To 4
      If cards(x).FaceValue = FaceValue.Two Then
        deuceCount += 1
      End If
    Next
    If deuceCount > 0 Then
      Select Case deuceCount
        Case 1
          Dim deuceIndex As Integer
          For x As Integer = 0 To 4
            If cards(x).FaceValue = FaceValue.Two Then
              deuceIndex = x
              Exit For
            End If
          Next
          ' The ByRef call below rewrites deuceIndex to the substitute's position, so the original
          ' position is kept here to fetch the real deuce afterwards.
          Dim currentIndex As Integer = deuceIndex
          FindRankingForArrayWithAJoker(cards, deuceIndex, sortedCards, ranking)
          sortedCards(deuceIndex) = cards(currentIndex)
        Case 2
          Dim twoArray As Card()
          ' Collects the two deuces so they can lead sortedCards in whatever order is built below.
          ReDim twoArray(deuceCount - 1)
          Dim twoArrayIndex As Integer = 0
          For x As Integer = 0 To 4
            If cards(x).FaceValue = FaceValue.Two Then
              twoArray(twoArrayIndex) = cards(x)
              twoArrayIndex += 1
              If twoArrayIndex = twoArray.Length Then
                Exit For
              End If
            End If
          Next
          ranking = Poker.Rank.HighCard
          ' The three non-deuce cards come back in descending order, so equal faces sit next to
          ' each other.
          Dim sorted As Card() = SortResults(cards)
          Dim samecount As Integer = 0
          ' Counts the equal neighbours: K,K,K gives 2 (five of a kind with the deuces), K,K,7
          ' gives 1 (four of a kind), and K,9,7 gives 0.
          For work As Integer = 0 To sorted.Length - 2
            If sorted(work).FaceValue = sorted(work + 1).FaceValue Then
              samecount += 1
            End If
          Next
          If samecount = sorted.Length - 1 Then
            ranking = Poker.Rank.FiveOfaKind
            ' This writes into the caller's sortedCards array, which must already have five slots:
            ' the three matching cards go to slots 2 to 4 and the deuces to slots 0 and 1.
            Array.Copy(sorted, 0, sortedCards, sorted.Length - 1, sorted.Length)
            Array.Copy(twoArray, 0, sortedCards, 0, twoArray.Length)
          ElseIf samecount = 1 Then
            ranking = Poker.Rank.FourOfaKind
            Array.Copy(twoArray, 0, sortedCards, 0, 2)
            ' The pair sits either at sorted(0..1) or at sorted(1..2), and the copies are arranged
            ' to match each case.
            If sorted(0).FaceValue = sorted(1).FaceValue Then
              Array.Copy(sorted, 0, sortedCards, 2, 3)
            Else
              Array.Copy(sorted, 2, sortedCards, 4, 1)
              Array.Copy(sorted, 0, sortedCards, 2, 2)
            End If
          Else
            ' With three distinct faces and two wild cards, three of a kind is always reachable.
            ' The checks below can only raise it to a straight, flush, straight flush or royal.
            ranking = Poker.Rank.ThreeOfaKind
            Array.Copy(twoArray, 0, sortedCards, 0, 2)
            Array.Copy(sorted, 0, sortedCards, 2, 3)
            Dim sameSuit As Boolean = True
            For z As Integer = 1 To sorted.Length - 1
              If sorted(0).Suit <> sorted(z).Suit Then
                sameSuit = False
                Exit For
              End If
            Next
            Dim straightLowHigh As Boolean = False
            ' With an ace on top there are two ways to a straight: A,K,10 passes because the
            ' lowest card is at least Ten, and A,4,3 passes because the second card is at most
            ' Five.
            If sorted(0).FaceValue = FaceValue.Ace Then
              straightLowHigh = sorted(sorted.Length - 1).FaceValue >= FaceValue.Ten
              If Not straightLowHigh Then
                straightLowHigh = sorted(1).FaceValue <= FaceValue.Five
              End If
            Else
              ' Example: 9, 7, 6 gives diff 3, a straight; five ranks span a diff of 4 at most.
              Dim diff As Integer = sorted(0).FaceValue - sorted(sorted.Length - 1).FaceValue
              straightLowHigh = (diff <= 4 AndAlso diff >= 1)
            End If
            ' Neither a straight nor a flush is possible, so the three of a kind stands.
            If Not straightLowHigh AndAlso Not sameSuit Then
              Exit Select
            Else
              ' A straight flush whose lowest real card is Ten or higher counts as a royal; for
              ' example, Q,J,10 of one suit with two deuces.
              If sameSuit And straightLowHigh Then
                If sorted(sorted.Length - 1).FaceValue >= FaceValue.Ten Then
                  ranking = Poker.Rank.RoyalFlush
                Else
                  ranking = Poker.Rank.StraightFlush
                End If
              ElseIf ranking < Poker.Rank.Flush Then
                If sameSuit Then
                  ranking = Poker.Rank.Flush
                Else
                  ranking = Poker.Rank.Straight
                End If
              End If
            End If
          End If
        Case 3
          Dim threeArray As Card()
          ReDim threeArray(deuceCount - 1)
          Dim threeArrayIndex As Integer = 0
          For x As Integer = 0 To 4
            If cards(x).FaceValue = FaceValue.Two Then
              threeArray(threeArrayIndex) = cards(x)
              threeArrayIndex += 1
              If threeArrayIndex = threeArray.Length Then
                Exit For
              End If
            End If
          Next
          ' Three deuces plus any card already give four of a kind, so the two other cards can
          ' only raise it.
          ranking = Poker.Rank.FourOfaKind
          Dim sorted As Card() = SortResults(cards)
          ' A matching pair plus three wild cards makes five of a kind.
          If sorted(0).FaceValue = sorted(1).FaceValue Then
            ranking = Poker.Rank.FiveOfaKind
          Else
            Dim sameSuit As Boolean = True
            For z As Integer = 1 To sorted.Length - 1
              If sorted(0).Suit <> sorted(z).Suit Then
                sameSuit = False
                Exit For
              End If
            Next
            Dim straightLowHigh As Boolean = False
            If sorted(0).FaceValue = FaceValue.Ace Then
              straightLowHigh = sorted(sorted.Length - 1).FaceValue >= FaceValue.Ten
              If Not straightLowHigh Then
                straightLowHigh = sorted(1).FaceValue <= FaceValue.Five
              End If
            Else
              Dim diff As Integer = sorted(0).FaceValue - sorted(sorted.Length - 1).FaceValue
              straightLowHigh = (diff <= 4 AndAlso diff >= 1)
            End If
            ' Example: K,Q of hearts gives diff 1, a straight, and the same suit; the lower card Q
            ' is at least Ten, so the hand is a royal flush.
            If sameSuit And straightLowHigh Then
              If sorted(sorted.Length - 1).FaceValue >= FaceValue.Ten Then
                ranking = Poker.Rank.RoyalFlush
              Else
                ranking = Poker.Rank.StraightFlush
              End If
            Else
              ' Orders the cards as high card, the three deuces, then the low card.
              Array.Copy(sorted, 0, sortedCards, 0, 1)
              Array.Copy(threeArray, 0, sortedCards, 1, 3)
              Array.Copy(sorted, 1, sortedCards, 4, 1)
            End If
          End If
        Case 4
          ' Four deuces rank as four of a kind, which pays their own row below.
          ranking = Poker.Rank.FourOfaKind
      End Select
    Else
      Dim ranker As New Poker(cards, False)
      With ranker
        sortedCards = .Cards
        ranking = .Ranking
      End With
    End If
    rowNo = -1
    ' OnePair, TwoPair and HighCard have no case here, so they leave rowNo at -1.
    Select Case ranking
      Case Poker.Rank.ThreeOfaKind
        rowNo = 9
      Case Poker.Rank.Straight
        rowNo = 8
      Case Poker.Rank.Flush
        rowNo = 7
      Case Poker.Rank.FullHouse
        rowNo = 6
      Case Poker.Rank.FourOfaKind
        If deuceCount = 4 Then
          rowNo = 1
        Else
          rowNo = 5
        End If
      Case Poker.Rank.StraightFlush
        rowNo = 4
      Case Poker.Rank.FiveOfaKind
        rowNo = 3
      Case Poker.Rank.RoyalFlush
        ' naturalRoyal becomes True only when no deuce is present, so every royal that uses a
        ' deuce lands on row 2.
        Dim naturalRoyal As Boolean = False
        If deuceCount = 0 Then
          naturalRoyal = True
        ElseIf deuceCount = 1 Then
          For b As Integer = 0 To 3
            If sortedCards(b).FaceValue <> sortedCards(b + 1).FaceValue + 1 Then
              naturalRoyal = False
              Exit For
            End If
          Next
        End If
        If naturalRoyal Then
          rowNo = 0
        Else
          rowNo = 2
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Returns the non-deuce cards in descending CompareCard order. Each swap restarts the scan at 0,
  ''' and the loop ends once every neighbouring pair is in order. It compares sorted(0) with
  ''' sorted(1) before any check, so it needs at least two non-deuce cards; callers use it only with
  ''' two or three deuces.
  ''' </summary>
  Private Function SortResults(ByVal cards() As Card) As Card()
    Dim twoList As New ArrayList
    For x As Integer = 0 To 4
      If cards(x).FaceValue <> FaceValue.Two Then
        twoList.Add(cards(x))
      End If
    Next
    Dim sorted(twoList.Count - 1) As Card
    twoList.CopyTo(sorted)
    Dim z As Integer = 0
    Do
      If Poker.CompareCard(sorted(z), sorted(z + 1)) = -1 Then
        Dim temp As Card = sorted(z)
        sorted(z) = sorted(z + 1)
        sorted(z + 1) = temp
        z = 0
      Else
        z += 1
      End If
    Loop Until z = sorted.Length - 1
    Return sorted
  End Function

  ''' <summary>
  ''' Tries every card dealt from a Deck built from the four non-wild cards in the wild slot and
  ''' keeps the highest Poker ranking. ranking, sortedCards and jokerIndex are all overwritten for
  ''' the caller.
  ''' </summary>
  Private Sub FindRankingForArrayWithAJoker(ByVal cards() As Card, ByRef jokerIndex As Integer, ByRef sortedCards() As Card, ByRef ranking As Poker.Rank)

    Dim unknownCards(4) As Card
    Array.Copy(cards, unknownCards, 5)

    'replace the joker with something else (not a joke reader)
    Dim myDistinctCards(3) As Card
    Dim myDistinctCardsIndex As Integer = 0
    ' Gathers the four cards other than the wild one; jokerIndex is skipped by position, not by
    ' face.
    For x As Integer = 0 To 4
      If x <> jokerIndex Then
        myDistinctCards(myDistinctCardsIndex) = unknownCards(x)
        myDistinctCardsIndex += 1
      End If
    Next
    Dim unknownDeck As New Deck(myDistinctCards)

    Dim cardLastLooked As Card
    ranking = Poker.Rank.HighCard
    ' Do...Loop While deals at least once before RemainingCards is checked.
    Do
      unknownCards(jokerIndex) = unknownDeck.Deal
      Dim testRanking As New Poker(unknownCards, False)
      With testRanking
        If .Ranking > ranking Then
          ranking = .Ranking
          sortedCards = .Cards
          cardLastLooked = unknownCards(jokerIndex)
        ElseIf .Ranking = ranking Then
          ' On a tie in ranking, the candidate whose first sorted card compares higher wins. High
          ' card ties never replace the result, and equal first cards keep the earlier deal.
          If ranking > Poker.Rank.HighCard AndAlso Poker.CompareCard(.Cards(0), sortedCards(0)) > 0 Then
            sortedCards = .Cards
            cardLastLooked = unknownCards(jokerIndex)
          End If
        End If
      End With
    Loop While unknownDeck.RemainingCards <> 0
    ' Four cards of one face leave no fifth in the deck; the wild card makes five of a kind.
    If myDistinctCards(0).FaceValue = myDistinctCards(1).FaceValue AndAlso myDistinctCards(1).FaceValue = myDistinctCards(2).FaceValue AndAlso myDistinctCards(2).FaceValue = myDistinctCards(3).FaceValue Then ranking = Poker.Rank.FiveOfaKind

    'phew, finyl. Now set us back to where we wanted to be, with the joker and so forth
    For x As Integer = 0 To 4
      ' Points jokerIndex at the substitute's slot in sortedCards, so callers can write the real
      ' wild card back over it.
      If cardLastLooked.IsSameAs(sortedCards(x)) Then 'suit names are inconsistent :*( can't do IS
        jokerIndex = x
        Exit For
      End If
    Next
  End Sub

#End Region

End Class
End Namespace
