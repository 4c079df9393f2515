' Keeps the five card slots of a video poker hand in a row on a card layer. The constructor lays
' out the slots and draws each one face down with a placeholder card. TurnOverCard deals a fresh
' card from the hand's deck into a slot's position and shows it face up, while DealCard redraws a
' slot face down. NewGame only shuffles the deck.
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Casino.VideoPoker
    Friend Class Hand
        Private m_location As Point
        Private m_spacing As Integer
        Private m_cards(4) As Cards.Deck.Card
        Private m_drawCard As Cards.Draw
        Private m_deck As Cards.Deck
        Private m_cardsHand As Cards.Poker
        Private m_cardLayer As Integer

        Sub New(ByVal location As Point, ByVal spacing As Integer, ByVal drawCard As Cards.Draw, ByVal cardLayer As Integer)
            Dim Card As Cards.Deck.Card

            ' Set arguments
            m_location = location
            m_spacing = spacing
            m_drawCard = drawCard
            m_cardLayer = cardLayer

            ' Create a deck
            m_deck = New Cards.Deck(1)

            ' Edit cards
            For Card_Index As Integer = 0 To 4
                Card = New Cards.Deck.Card(Suit.Spades, FaceValue.Ace)
                ' Slot i starts i times the sum of a big card's width and the spacing to the right
                ' of location; with a width of 70 and spacing 4, slot 2 starts 148 pixels right.
                Card.Bounds = New Rectangle(m_location.X + (Card_Index * (m_drawCard.Width(Casino.Cards.Draw.Card.Big) + m_spacing)), m_location.Y, m_drawCard.Width(Casino.Cards.Draw.Card.Big), m_drawCard.Height(Casino.Cards.Draw.Card.Big))
                m_cards(Card_Index) = Card

                ' Draw
                m_drawCard.FaceDown(Card, cardLayer, True)
            Next
        End Sub

        Default Public Property Cards(ByVal index As Integer) As Cards.Deck.Card
            Get
                Return m_cards(index)
            End Get
            Set(ByVal Value As Cards.Deck.Card)
                m_cards(index) = Value
            End Set
        End Property

        Public Sub NewGame()
            ' Shuffle the deck
            m_deck.Shuffle()
        End Sub

        Public Property CardsHand() As Cards.Poker
            Get
                Return Me.m_cardsHand
            End Get
            Set(ByVal Value As Cards.Poker)
                Me.m_cardsHand = Value
            End Set
        End Property

        Public Sub DealCard(ByVal index As Integer)
            ' Redraws the slot's current card face down without dealing a new one.
            m_drawCard.FaceDown(m_cards(index), m_cardLayer, True)
        End Sub

        Public Sub TurnOverCard(ByVal index As Integer)
            Dim c As Cards.Deck.Card = m_deck.Deal()

            ' The dealt card takes the slot's position and size so it is drawn where the old card
            ' was.
            c.Bounds = New Rectangle(m_cards(index).Location.X, m_cards(index).Location.Y, m_cards(index).Bounds.Width, m_cards(index).Bounds.Height)

            m_cards(index) = c

            m_drawCard.FaceUp(m_cards(index), m_cardLayer)
        End Sub

        Public Function ToArray() As Cards.Deck.Card()
            ' Returns the hand's own array, not a copy, so changes made through it change the
            ' hand.
            Return m_cards
        End Function

        Public Property Deck() As Cards.Deck
            Get
                Return Me.m_deck
            End Get
            Set(ByVal Value As Cards.Deck)
                Me.m_deck = Value
            End Set
        End Property
    End Class
End Namespace
