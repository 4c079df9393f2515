' Ranks a five-card poker hand once, at construction, and rearranges its cards so that two hands
' of the same rank can be compared position by position. The constructor copies the cards and
' calls CheckFlushStraight, which sorts them and looks for flushes and straights. Only when it
' finds neither does CheckNOfAKind group the pairs, trips and quads. Both passes write m_ranking
' and reorder m_cards in place. CompareHandWith relies on that order, grouped cards first and
' kickers after, highest first, and CompareCard supplies the ace-high ordering used throughout.
Namespace Casino.Cards

    ''' <summary>Represents a 5-card Poker Hand.</summary>
    Public Structure Poker

#Region " Construction "

        ''' <summary>Constructs a Hand which cannot be modified; sorted from high to low.</summary>
        ''' <param name="cards">Must be an array of five 'Deck.Card'</param>
        Public Sub New(ByVal cards() As Deck.Card, ByVal _5432AIs2ndHighestStraight As Boolean)

            ' The copy keeps the sorting and regrouping below from reordering the caller's array.
            ' Everything that follows assumes exactly five cards, as the fixed 0 To 4 loops and
            ' the writes to slot 4 show.
            m_cards = CType(cards.Clone, Deck.Card())
            m_5432AIs2ndHighestStraight = _5432AIs2ndHighestStraight

            ' Order matters: CheckFlushStraight also sorts m_cards. Every hand that is neither a
            ' flush nor a straight reaches CheckNOfAKind in that sorted order, and a high-card
            ' hand keeps it as its final order.
            If CheckFlushStraight() Then Exit Sub

            CheckNOfAKind()

        End Sub

#End Region

#Region " Enumerations "

        ''' <summary>
        ''' Declared from weakest to strongest, so CompareHandWith can compare two rankings with the
        ''' ordinary integer operators.
        ''' </summary>
        Public Enum Rank

            HighCard
            OnePair
            TwoPair
            ThreeOfaKind
            Straight
            Flush
            FullHouse
            FourOfaKind
            StraightFlush
            RoyalFlush
            FiveOfaKind
        End Enum

#End Region

#Region " Members "

        Private m_cards() As Deck.Card
        Private m_ranking As Rank
        ''' <summary>
        ''' When set, the straight 5-4-3-2-A beats every straight except the ace-high one instead of
        ''' ranking lowest; see CompareArraysContainingAce.
        ''' </summary>
        Private m_5432AIs2ndHighestStraight As Boolean

#End Region

#Region " Functions "

        ''' <summary>
        ''' True only for a default-initialised structure, since the constructor always assigns
        ''' m_cards.
        ''' </summary>
        Public Function IsEmpty() As Boolean

            Return (m_cards Is Nothing)

        End Function

        ''' <summary>
        ''' Buckets the cards into one queue per face value and derives the rank from the bucket
        ''' sizes. It then dequeues the buckets back into m_cards so the matched cards come first
        ''' and the kickers follow.
        ''' </summary>
        Private Sub CheckNOfAKind()

            ' Sized 0 to 13 so a face value can index its own bucket. The loops below read buckets
            ' 1 to 13 and treat bucket 1 as the aces.
            Dim values(13) As Queue

            For i As FaceValue = FaceValue.Ace To FaceValue.King

                values(CInt(i)) = New Queue()

            Next i

            m_ranking = Rank.HighCard

            For i As Integer = 0 To m_cards.Length - 1

                values(CInt(m_cards(i).FaceValue)).Enqueue(m_cards(i))

            Next i

            ' Buckets are visited from low to high, so a full house is found in either order: a
            ' pair then three (OnePair to FullHouse), or three then a pair (ThreeOfaKind to
            ' FullHouse). Example: 8-8-K-K-K gives OnePair at the eights, then FullHouse at the
            ' kings.
            For f As FaceValue = FaceValue.Ace To FaceValue.King

                Select Case values(CInt(f)).Count
                    Case 2
                        Select Case m_ranking
                            Case Rank.ThreeOfaKind
                                m_ranking = Rank.FullHouse
                            Case Rank.OnePair
                                m_ranking = Rank.TwoPair
                            Case Rank.HighCard
                                m_ranking = Rank.OnePair
                        End Select
                    Case 3
                        If m_ranking = Rank.OnePair Then
                            m_ranking = Rank.FullHouse
                        ElseIf m_ranking = Rank.HighCard Then
                            m_ranking = Rank.ThreeOfaKind
                        End If

                    Case 4 : m_ranking = Rank.FourOfaKind

                End Select

            Next f

            ' Each case overwrites m_cards slot by slot from the buckets. A hand ranked HighCard
            ' matches no case and keeps the order CheckFlushStraight left.
            Select Case m_ranking
                Case Rank.FourOfaKind

                    ' The four matching cards fill slots 0 to 3 and the lone kicker fills slot 4,
                    ' whatever their face values.
                    For i As Integer = 1 To 13

                        If values(i).Count > 0 Then

                            If values(i).Count = 1 Then

                                m_cards(4) = CType(values(i).Dequeue, Deck.Card)
                            Else

                                For c As Integer = 0 To 3

                                    m_cards(c) = CType(values(i).Dequeue, Deck.Card)

                                Next c
                            End If
                        End If
                    Next i

                Case Rank.FullHouse

                    For i As Integer = 1 To 13 ' Dont start on zero because that will overlap high card 

                        If values(i).Count > 0 Then
                            ' The pair goes to slots 3 and 4 and the three to slots 0 to 2, so the
                            ' trips are compared first.
                            If values(i).Count = 2 Then
                                For o As Integer = 3 To 4
                                    m_cards(o) = CType(values(i).Dequeue, Deck.Card)
                                Next o
                            Else

                                ' 3 of previous loop

                                For o As Integer = 0 To 2

                                    m_cards(o) = CType(values(i).Dequeue, Deck.Card)

                                Next o
                            End If
                        End If

                    Next i

                Case Rank.ThreeOfaKind
                    Dim count As Integer = 3

                    ' Walking down from King puts the higher kicker in slot 3 and the lower in
                    ' slot 4. The ace bucket is visited last, so an ace kicker always lands in
                    ' slot 4. Example: 7-7-7-K-A places K in slot 3 and A in slot 4 before the
                    ' swap below.
                    For i As Integer = 13 To 1 Step -1

                        If values(i).Count > 0 Then
                            If values(i).Count = 1 Then
                                m_cards(count) = CType(values(i).Dequeue, Deck.Card)

                                count += 1
                            Else
                                For o As Integer = 0 To 2

                                    m_cards(o) = CType(values(i).Dequeue, Deck.Card)

                                Next o
                            End If
                        End If

                    Next i

                    If m_cards.Length = 5 AndAlso m_cards(4).FaceValue = FaceValue.Ace Then

                        ' The second high-card in a 3-of-a-kind is an ace; it was placed last,
                        ' so swap it into the 4th position in the array

                        Swap(m_cards(3), m_cards(4))

                    End If

                Case Rank.TwoPair
                    Dim o As Integer

                    ' Aces, the highest pair, are placed first by hand because the downward walk
                    ' visits them last; o then points at slot 2 for the other pair.
                    If values(1).Count = 2 Then

                        For o = 0 To 1

                            m_cards(o) = CType(values(1).Dequeue, Deck.Card)

                        Next o

                        o = 2
                    End If

                    ' Pairs fill slots from o in descending order, and the single kicker always
                    ' goes to the last slot. Example: Q-Q-5-5-A gives Q,Q,5,5,A, and A-A-K-K-3
                    ' gives A,A,K,K,3.
                    For i As Integer = 13 To 1 Step -1

                        If values(i).Count > 0 Then
                            If values(i).Count = 1 Then

                                m_cards(m_cards.Length - 1) = CType(values(i).Dequeue, Deck.Card)
                            Else

                                For j As Integer = 0 To 1
                                    m_cards(o) = CType(values(i).Dequeue, Deck.Card)
                                    o += 1
                                Next j

                            End If
                        End If

                    Next i

                Case Rank.OnePair

                    Dim c As Integer = 2

                    ' An ace kicker is the highest, so it takes slot 2 and the other kickers start
                    ' at slot 3.
                    If values(1).Count = 1 Then

                        m_cards(2) = CType(values(1).Dequeue, Deck.Card)
                        c = 3

                    End If

                    ' Ascending walk: the pair takes slots 0 and 1 and the remaining kickers fill
                    ' upward from c in low-to-high order, which the sort below reverses.
                    For i As Integer = 2 To 13

                        If values(i).Count > 0 Then
                            If values(i).Count = 1 Then

                                m_cards(c) = CType(values(i).Dequeue, Deck.Card)
                                c += 1
                            Else
                                For o As Integer = 0 To 1

                                    m_cards(o) = CType(values(i).Dequeue, Deck.Card)

                                Next o
                            End If
                        End If

                    Next i

                    ' Now sort cards from the second index
                    c = 2
                    ' A bubble sort over slots 2 to 4 that restarts at slot 2 after every swap. It
                    ' orders the kickers high to low with CompareCard, so an ace stays in front.
                    ' Example: 9-9 with A, 3, J holds A,3,J in slots 2 to 4; the 3 and J swap,
                    ' giving A,J,3.
                    Do While c <= m_cards.Length - 2
                        If CompareCard(m_cards(c), m_cards(c + 1)) = -1 Then

                            Swap(m_cards(c), m_cards(c + 1))

                            c = 2

                        Else

                            c += 1

                        End If
                    Loop


            End Select

        End Sub

        ''' <summary>
        ''' Counts the cards of the given face value; an empty array gives zero.
        ''' </summary>
        Friend Shared Function CountFaceValue(ByVal hand() As Deck.Card, ByVal value As FaceValue) As Integer
            Dim i As Integer

            For Each card As Deck.Card In hand
                If card.FaceValue = value Then i += 1
            Next

            Return i

        End Function

        ''' <summary>Must only be called internally & automatically by the construction procedure.</summary>
        Private Function CheckFlushStraight() As Boolean

            ' The array must first be sorted from a high to low card (a bubble sort) where 1-> King
            ' This is not achieved by simply comparing FaceValue (as code returns 1 for an Ace)

            Dim iEval As Integer = 0
            Dim blnStraight, blnFlush As Boolean

            'sort
            Do
                ' First sort, descending by raw FaceValue, where the ace is lowest. The index
                ' restarts at 0 after every swap, and the loop ends only after a full pass finds
                ' every adjacent pair in order.
                If m_cards(iEval + 1).FaceValue > m_cards(iEval).FaceValue Then

                    Swap(m_cards(iEval + 1), m_cards(iEval))

                    iEval = 0
                Else

                    iEval += 1

                End If

            Loop Until iEval = m_cards.Length - 1

            blnStraight = True

            For i As Integer = 0 To m_cards.Length - 2
                ' Each card must be exactly one above the next. With the ace low, 5-4-3-2-A passes
                ' here and keeps its ace in the last slot, which CompareArraysContainingAce uses
                ' to recognise it.
                If (m_cards(i).FaceValue <> m_cards(i + 1).FaceValue + 1) Then

                    blnStraight = False

                    Exit For

                End If
            Next i

            If Not blnStraight Then

                ' If one ace in the hand (so check if the straight was missed because of
                ' the ace card) then repeat the sort & the straight evaluation

                If CountFaceValue(m_cards, FaceValue.Ace) > 0 Then

                    iEval = 0

                    'sort
                    Do
                        ' Second sort, ace high through CompareCard, so an ace moves to slot 0. A
                        ' hand that still turns out not to be a straight keeps this order.
                        If CompareCard(m_cards(iEval), m_cards(iEval + 1)) = -1 Then

                            Swap(m_cards(iEval), m_cards(iEval + 1))

                            iEval = 0
                        Else

                            iEval += 1

                        End If

                    Loop Until iEval = m_cards.Length - 1

                    ' With the ace in slot 0, only K-Q-J-10 in slots 1 to 4 can complete a
                    ' straight.
                    If m_cards(1).FaceValue = FaceValue.King Then ' If its not king then it may be anything from a 2-10

                        For i As Integer = 1 To m_cards.Length - 2
                            blnStraight = True

                            If m_cards(i).FaceValue <> m_cards(i + 1).FaceValue + 1 Then
                                blnStraight = False

                                Exit For
                            End If
                        Next i

                    Else

                        blnStraight = False

                    End If
                End If

            End If

            blnFlush = True

            ' A flush needs every suit to match the first card's suit.
            Dim testSuit As Suit = m_cards(0).Suit

            For i As Integer = 1 To m_cards.Length - 1

                If m_cards(i).Suit <> testSuit Then

                    blnFlush = False

                End If
            Next i

            If blnFlush Then

                If blnStraight Then

                    ' Only the ace-high straight has an ace in slot 0 here. The 5-4-3-2-A straight
                    ' keeps its ace last and ranks StraightFlush.
                    If m_cards(0).FaceValue = FaceValue.Ace Then

                        m_ranking = Rank.RoyalFlush

                    Else

                        m_ranking = Rank.StraightFlush

                    End If

                Else

                    m_ranking = Rank.Flush

                End If
                Return True
            ElseIf blnStraight Then

                m_ranking = Rank.Straight
                Return True
            Else

                ' False sends the constructor on to CheckNOfAKind, which starts by resetting
                ' m_ranking.
                Return False

            End If

        End Function

        ''' <summary>Returns -1 if array1 &lt; array2 or 1 if array1 &gt; array2.</summary>
        Private Function CompareArraysContainingAce(ByVal Array1() As Deck.Card, ByVal Array2() As Deck.Card) As Integer
            ' An ace in the last slot marks the straight 5-4-3-2-A. That straight loses only to a
            ' hand led by an ace, the ace-high straight, and beats every other straight. Two such
            ' straights draw; otherwise the leading cards decide. Example: 5-4-3-2-A against
            ' 9-8-7-6-5 returns 1.
            Dim aceLast(1) As Boolean

            aceLast(0) = (Array1(Array1.Length - 1).FaceValue = FaceValue.Ace)
            aceLast(1) = (Array2(Array2.Length - 1).FaceValue = FaceValue.Ace)

            If aceLast(0) AndAlso aceLast(1) Then
                Return 0
            ElseIf aceLast(0) Then
                If Array2(0).FaceValue = FaceValue.Ace Then
                    Return -1
                Else
                    Return 1
                End If
            ElseIf aceLast(1) Then
                If Array1(0).FaceValue = FaceValue.Ace Then
                    Return 1
                Else
                    Return -1
                End If
            Else
                Return CompareCard(Array1(0), Array2(0))
            End If

        End Function

        ''' <summary>Returns 1 if the current hand is greater than the hand specified; 0 if they are equal; otherwise -1.</summary>
        Public Function CompareHandWith(ByVal hand As Poker) As Integer
            ' Rank decides first because Rank is declared from weakest to strongest.
            If m_ranking > hand.Ranking Then
                Return 1
            ElseIf m_ranking < hand.Ranking Then
                Return -1
            End If

            If m_5432AIs2ndHighestStraight AndAlso (m_ranking = Rank.StraightFlush OrElse m_ranking = Rank.Straight OrElse m_ranking = Rank.RoyalFlush) Then

                Return CompareArraysContainingAce(m_cards, hand.Cards)

            End If

            ' Same rank: the cards are compared slot by slot in the order the constructor
            ' arranged, group cards before kickers, and the first difference decides. Suits never
            ' count, so equal face values in every slot draw.
            For i As Integer = 0 To 4

                Select Case CompareCard(m_cards(i), hand.Cards(i))

                    Case 1 : Return 1

                    Case -1 : Return -1

                End Select

            Next i

            Return 0 ' Recognised as a draw

        End Function

        ''' <summary>Returns 1 if Card1 is greater than Card2; 0 if they are equal; otherwise -1.</summary>
        Public Shared Function CompareCard(ByVal Card1 As Deck.Card, ByVal Card2 As Deck.Card) As Integer

            ' An ace counts above every other face value; all other values compare by their
            ' numeric FaceValue.
            If Card1.FaceValue = Card2.FaceValue Then

                Return 0

            ElseIf Card1.FaceValue = FaceValue.Ace Then

                Return 1

            ElseIf Card2.FaceValue = FaceValue.Ace Then

                Return -1

            ElseIf Card1.FaceValue > Card2.FaceValue Then

                Return 1
            Else

                Return -1

            End If
        End Function

        ''' <summary>
        ''' ByRef on array elements lets this exchange two slots of m_cards in place.
        ''' </summary>
        Private Shared Sub Swap(ByRef card1 As Deck.Card, ByRef card2 As Deck.Card)

            Dim temp As Deck.Card = card1
            card1 = card2
            card2 = temp

        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property Ranking() As Rank
            Get
                Return m_ranking
            End Get
        End Property

        Public ReadOnly Property Cards() As Deck.Card()
            Get
                Return m_cards
            End Get
        End Property

#End Region

    End Structure
End Namespace
