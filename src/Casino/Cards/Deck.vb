' Holds playing cards in two collections: cardList is the full set the deck is built from, and
' cardQueue is the dealing order. The count constructor fills only cardList, so Shuffle must run
' before Deal. The exclusion constructor also queues its cards, in build order. Shuffle refills
' the queue as a random ordering of cardList and Deal takes cards from its front. AddJokers only
' affects later shuffles. Card carries a suit and face value plus a screen position and rectangle
' that are kept in step with each other.
Option Explicit On 

Namespace Casino.Cards

    Public NotInheritable Class Deck
        ''' <summary>
        ''' The joker: face value Joker, kept with the spades on the big card sheet.
        ''' </summary>
        Public Shared JokerCard As Card = New Card(Suit.Spades, FaceValue.Joker)

        'Constructors
        Public Sub New(ByVal decks As Integer)
            ' A count of zero or less returns at once and leaves cardList empty.
            If decks <= 0 Then
                Exit Sub
            End If
            Dim values As FaceValue
            Dim currentSuit As Suit
            Dim stack As Integer
            ' Adds one card for each suit from Spades to Clubs and each face value from Ace to
            ' King, repeated once per requested deck, so more than one deck gives duplicate cards.
            For stack = 0 To decks - 1
                For currentSuit = Suit.Spades To Suit.Clubs
                    For values = FaceValue.Ace To FaceValue.King
                        cardList.Add(New Deck.Card(currentSuit, values))
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Builds a single deck without the given cards; each entry in NotIncluding cancels at most
        ''' one generated card, and entries that match nothing are left over.
        ''' </summary>
        Public Sub New(ByVal NotIncluding() As Card)
            Dim newCard, searchCard As Deck.Card
            Dim excludeList As New ArrayList(NotIncluding)
            Dim isExcluded As Boolean
            Dim values As FaceValue
            Dim currentSuit As Suit
            Dim listIndex As Integer
            For currentSuit = Suit.Spades To Suit.Clubs
                For values = FaceValue.Ace To FaceValue.King
                    newCard = New Deck.Card(currentSuit, values)
                    For listIndex = 0 To excludeList.Count - 1
                        searchCard = CType(excludeList.Item(listIndex), Card)
                        If newCard.IsSameAs(searchCard) Then
                            isExcluded = True
                            ' The loop bound was fixed before this removal, so Exit For is needed;
                            ' carrying on would index past the shortened list.
                            excludeList.RemoveAt(listIndex)
                            Exit For
                        End If
                    Next
                    If isExcluded = False Then
                        cardList.Add(newCard)
                    Else
                        ' The flag is shared across iterations, so it must be cleared here or
                        ' every later card would be dropped.
                        isExcluded = False
                    End If
                Next
            Next
            'deck created fill the deck
            cardQueue = New Queue(CType(cardList.Clone, ArrayList))
        End Sub

        'interface
        Public Sub Shuffle()
            'Clear the deck
            cardQueue.Clear()
            If FeatureBits <> 268 Then
                RND = New Random(1)
            End If
            Dim pick As Integer
            ' Works on a copy so that cardList keeps every card for the next shuffle; each pass
            ' moves one randomly picked card from the copy to the back of the queue.
            Dim cardsInDeck As ArrayList = CType(cardList.Clone, ArrayList)
            Do
                pick = RND.Next(0, cardsInDeck.Count)
                cardQueue.Enqueue(cardsInDeck.Item(pick))
                cardsInDeck.RemoveAt(pick)
            Loop Until cardsInDeck.Count = 0
        End Sub

        ''' <summary>
        ''' Jokers go into cardList only, so they reach the queue at the next Shuffle; a total of
        ''' zero or less adds none.
        ''' </summary>
        Public Sub AddJokers(ByVal total As Integer)
            Dim i As Integer
            For i = 0 To total - 1
                cardList.Add(JokerCard)
            Next i
        End Sub

        ''' <summary>
        ''' Dequeue on an empty queue throws InvalidOperationException, so callers should check
        ''' RemainingCards first.
        ''' </summary>
        Public Function Deal() As Card
            Return CType(cardQueue.Dequeue, Card)
        End Function

        ''' <summary>
        ''' Copies the undealt cards in deal order; an empty queue gives a zero-length array because
        ''' the upper bound is -1.
        ''' </summary>
        Public Function RemainingCardsArray() As Card()
            Dim c(cardQueue.Count - 1) As Card
            cardQueue.CopyTo(c, 0)
            Return c
        End Function

        'private members
        Private cardQueue As New Queue
        Private cardList As New ArrayList

        'properties
        Public Structure Card
            Friend Sub New(ByVal suit As Suit, ByVal faceValue As FaceValue)
                cardSuit = suit
                cardFaceValue = faceValue
            End Sub
            Friend ReadOnly Property Suit() As Suit
                Get
                    Suit = cardSuit
                End Get
            End Property
            Friend ReadOnly Property FaceValue() As FaceValue
                Get
                    Return cardFaceValue
                End Get
            End Property
            ''' <summary>
            ''' Setting Location moves Bounds to the new corner but keeps its width and height, and
            ''' setting Bounds moves Location, so the two always agree.
            ''' </summary>
            Public Property Location() As Point
                Get
                    Return cardPoint
                End Get
                Set(ByVal Value As Point)
                    cardPoint = Value
                    cardRect = New Rectangle(cardPoint.X, cardPoint.Y, cardRect.Width, cardRect.Height)
                End Set
            End Property
            Public Property Bounds() As System.Drawing.Rectangle
                Get
                    Return cardRect
                End Get
                Set(ByVal Value As System.Drawing.Rectangle)
                    cardRect = Value
                    cardPoint = New Point(cardRect.X, cardRect.Y)
                End Set
            End Property


            ''' <summary>
            ''' Compares only suit and face value and ignores position and size, so two copies of
            ''' one card in different places count as the same.
            ''' </summary>
            Public Function IsSameAs(ByVal card As Card) As Boolean
                Return (Me.FaceValue = card.FaceValue AndAlso _
                    Me.Suit = card.Suit)
            End Function

            ''' <summary>
            ''' Gives only the face value name and leaves out the suit.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return cardFaceValue.ToString
            End Function

            Private cardSuit As Suit
            Private cardFaceValue As FaceValue
            Private cardPoint As Point
            Private cardRect As Rectangle
        End Structure

        ''' <summary>
        ''' Walks an ArrayList by index and stops once the list's count differs from the count
        ''' captured at construction.
        ''' </summary>
        Private Class CardEnumerator
            Implements IEnumerator

            Private handCards As ArrayList
            Private index As Integer = -1
            Private originalCount As Integer
            Public Sub New(ByVal cards As ArrayList)
                handCards = cards
                originalCount = cards.Count
            End Sub

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    ' Before the first MoveNext the index is -1, so reading Current at that point
                    ' throws.
                    Return handCards.Item(index)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' When the count has changed, neither branch returns, so the function yields
                ' Boolean's default False and enumeration ends.
                If originalCount = handCards.Count Then
                    index += 1
                    If index >= handCards.Count Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                index = -1
            End Sub
        End Class

        ''' <summary>
        ''' Counts the cards not yet dealt, while TotalCards counts all of cardList, including any
        ''' jokers.
        ''' </summary>
        Public ReadOnly Property RemainingCards() As Integer
            Get
                Return cardQueue.Count
            End Get
        End Property

        Public Function TotalCards() As Integer
            Return cardList.Count
        End Function

    End Class

End Namespace
