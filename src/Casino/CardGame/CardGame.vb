Imports BRARETEC.Casino.Cards
Imports CardSize = BRARETEC.Casino.Cards.Draw.Card

Namespace Casino.CardGame
    ''' <summary>
    ''' Base of the card tables: the Deal, Rebet, New game and Clear bets buttons, the shoe, the
    ''' bets on the table and the arrow that points at the hand in play. While Deal or Rebet shows,
    ''' the player is betting.
    ''' </summary>
    Public MustInherit Class CardGame
        Inherits Game

#Region " Constants "
        Protected Const MSG_PLACE_BET As String = "Place your bets"
        Protected Const MSG_DEAL As String = "Press Deal to play"
        ''' <summary>
        ''' The glyphs of BMPDigits, in strip order, and the width of each.
        ''' </summary>
        Protected Const TOTAL_CHARS As String = "0123456789"
        Protected Shared ReadOnly TOTAL_CHARS_WIDTH() As Integer = {7, 7, 7, 7, 7, 7, 7, 7, 7, 7}
#End Region

#Region " Events "
        Public Event ButtonDeal_Clicked()
        Public Event ButtonRebet_Clicked()
        Public Event ButtonNewGame_Clicked()
        Public Event ButtonClearBets_Clicked()
#End Region

#Region " Member Variables "
        Private WithEvents m_btnDeal As CGButton
        Private WithEvents m_btnRebet As CGButton
        Private WithEvents m_btnNewGame As CGButton
        Private WithEvents m_btnClearBets As CGButton
        Private m_drawCard As Draw
        Private m_deck As Deck
        Private m_rebet As New Hashtable
        Private m_betTotal As Integer
        Private m_betTotalMin As Integer
        Private m_betTotalMax As Integer
        Private m_result() As String = New String() {}
        Private m_arrow As Sprite
        Private m_digits As Bitmap
#End Region

#Region " Constructor "
        Public Sub New(ByVal layers As Integer)
            MyBase.New(layers)

            m_btnClearBets = New CGButton(Me, "Clear", New Rectangle(162, 222, 38, 20))
            m_btnClearBets.Visible = False
            m_btnDeal = New CGButton(Me, "Deal", New Rectangle(202, 222, 38, 20))
            m_btnRebet = New CGButton(Me, "Rebet", m_btnDeal.Bounds)
            m_btnRebet.Visible = False
            m_btnNewGame = New CGButton(Me, "New", m_btnDeal.Bounds)
            m_btnNewGame.Visible = False

            m_drawCard = New Draw(Me)
            m_drawCard.LoadBigCards("CardsBig.png")

            m_arrow = New Sprite(CType(RM.GetObject("Arrow.png"), Bitmap), 1, Me.TotalLayers, Me)
            m_arrow.Visible = False
            m_digits = CType(RM.GetObject("Digits.png"), Bitmap)

            Info(MSG_PLACE_BET)
        End Sub
#End Region

#Region " Buttons "
        Friend ReadOnly Property BtnDeal() As CGButton
            Get
                Return m_btnDeal
            End Get
        End Property

        Friend ReadOnly Property BtnRebet() As CGButton
            Get
                Return m_btnRebet
            End Get
        End Property

        Friend ReadOnly Property BtnNewGame() As CGButton
            Get
                Return m_btnNewGame
            End Get
        End Property

        Friend ReadOnly Property BtnClearBets() As CGButton
            Get
                Return m_btnClearBets
            End Get
        End Property

        ''' <summary>
        ''' Deals only with a bet on the table.
        ''' </summary>
        Protected Sub BtnDeal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnDeal.Click
            If m_betTotal = 0 Then
                SoundPlayDisabled()
                Info(MSG_PLACE_BET)
                Return
            End If

            RaiseEvent ButtonDeal_Clicked()
        End Sub

        Protected Sub BtnRebet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnRebet.Click
            m_btnRebet.Visible = False
            RaiseEvent ButtonRebet_Clicked()

            If m_betTotal = 0 Then
                Info(MSG_PLACE_BET)
            Else
                Info(MSG_DEAL)
            End If
        End Sub

        ''' <summary>
        ''' The game clears its hands; the table goes back to betting, offering Rebet when a bet was
        ''' played.
        ''' </summary>
        Protected Sub BtnNewGame_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnNewGame.Click
            m_btnNewGame.Visible = False
            ArrowVisible = False
            RaiseEvent ButtonNewGame_Clicked()

            m_betTotal = 0
            m_result = New String() {}
            If m_rebet.Count > 0 Then
                m_btnRebet.Visible = True
            Else
                m_btnDeal.Visible = True
            End If
            Info(MSG_PLACE_BET)
        End Sub

        ''' <summary>
        ''' Every bet goes back to the bank; the game takes its chips off.
        ''' </summary>
        Protected Sub BtnClearBets_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnClearBets.Click
            SoundPlayChip()
            Bank += m_betTotal
            RaiseEvent ButtonClearBets_Clicked()

            m_betTotal = 0
            m_btnClearBets.Visible = False
            If m_rebet.Count > 0 Then
                m_btnDeal.Visible = False
                m_btnRebet.Visible = True
            End If
            Info(MSG_PLACE_BET)
        End Sub
#End Region

#Region " Shoe and Bets "
        ''' <summary>
        ''' Draws the cards of the big sheet onto the layers.
        ''' </summary>
        Protected ReadOnly Property DrawCard() As Draw
            Get
                Return m_drawCard
            End Get
        End Property

        Protected Property Deck() As Deck
            Get
                Return m_deck
            End Get
            Set(ByVal Value As Deck)
                m_deck = Value
            End Set
        End Property

        ''' <summary>
        ''' Shuffles the shoe once more than penetration percent of it has been dealt; 0 shuffles
        ''' after every hand.
        ''' </summary>
        Protected Sub Shuffle(ByVal penetration As Integer)
            If (m_deck.TotalCards() - m_deck.RemainingCards) * 100 > penetration * m_deck.TotalCards() Then
                m_deck.Shuffle()
            End If
        End Sub

        ''' <summary>
        ''' The bets of the last hand played, by hand index.
        ''' </summary>
        Protected ReadOnly Property Rebet() As Hashtable
            Get
                Return m_rebet
            End Get
        End Property

        Protected Property BetTotal() As Integer
            Get
                Return m_betTotal
            End Get
            Set(ByVal Value As Integer)
                m_betTotal = Value
            End Set
        End Property

        Protected Property BetTotalMin() As Integer
            Get
                Return m_betTotalMin
            End Get
            Set(ByVal Value As Integer)
                m_betTotalMin = Value
            End Set
        End Property

        Protected Property BetTotalMax() As Integer
            Get
                Return m_betTotalMax
            End Get
            Set(ByVal Value As Integer)
                m_betTotalMax = Value
            End Set
        End Property

        ''' <summary>
        ''' The result lines of the hand, shown again when the table is tapped.
        ''' </summary>
        Protected Property Result() As String()
            Get
                Return m_result
            End Get
            Set(ByVal Value As String())
                m_result = Value
            End Set
        End Property
#End Region

#Region " Arrow and Digits "
        Protected Sub ArrowMoveTo(ByVal x As Integer, ByVal y As Integer, ByVal visible As Boolean)
            m_arrow.Location = New Point(x, y)
            m_arrow.Visible = visible
        End Sub

        Protected Property ArrowVisible() As Boolean
            Get
                Return m_arrow.Visible
            End Get
            Set(ByVal Value As Boolean)
                m_arrow.Visible = Value
            End Set
        End Property

        ''' <summary>
        ''' The digit font of the hand totals; TOTAL_CHARS names its glyphs.
        ''' </summary>
        Protected ReadOnly Property BMPDigits() As Bitmap
            Get
                Return m_digits
            End Get
        End Property
#End Region

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                m_drawCard.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

#Region " Hand "
        ''' <summary>
        ''' One seat of the table: its cards, fanned from Location by CardLocationsBig, its chips,
        ''' its bet region and its bet.
        ''' </summary>
        Public Class Hand
            Private Const TOTAL_CHIPS As Integer = 4
            Private Const CHIP_SPACING As Integer = 16

            Private m_parent As CardGame
            Private m_location As Point
            Private m_chipLocation As Point
            Private m_cardLayer As Integer = 1
            Private m_cardLocationsBig() As Point = New Point() {}
            Private m_cards As New ArrayList
            Private m_faceDown As New ArrayList
            Private m_chips(TOTAL_CHIPS - 1) As Sprite
            Private m_betRegion As Rectangle
            Private m_text() As String = New String() {}
            Private m_result() As String = New String() {}
            Private m_bet As Integer
            Private m_redCards As Boolean

            Public Sub New(ByVal parent As CardGame, ByVal location As Point, ByVal chipLocation As Point)
                m_parent = parent
                m_location = location
                m_chipLocation = chipLocation
            End Sub

            ''' <summary>
            ''' The layer of the cards. The chips and the labels carry their own layers.
            ''' </summary>
            Public Sub Layers(ByVal cardLayer As Integer, ByVal chipLayer As Integer, ByVal textLayer As Integer)
                m_cardLayer = cardLayer
            End Sub

            Public ReadOnly Property Location() As Point
                Get
                    Return m_location
                End Get
            End Property

            ''' <summary>
            ''' Where each card goes, from Location.
            ''' </summary>
            Public Property CardLocationsBig() As Point()
                Get
                    Return m_cardLocationsBig
                End Get
                Set(ByVal Value As Point())
                    m_cardLocationsBig = Value
                End Set
            End Property

            Public Property BetRegion() As Rectangle
                Get
                    Return m_betRegion
                End Get
                Set(ByVal Value As Rectangle)
                    m_betRegion = Value
                End Set
            End Property

            ''' <summary>
            ''' What the bet region says of itself when tapped.
            ''' </summary>
            Public Property Text() As String()
                Get
                    Return m_text
                End Get
                Set(ByVal Value As String())
                    m_text = Value
                End Set
            End Property

            Public Property Result() As String()
                Get
                    Return m_result
                End Get
                Set(ByVal Value As String())
                    m_result = Value
                End Set
            End Property

            ''' <summary>
            ''' A bet of 0 takes the chips off the table.
            ''' </summary>
            Public Property Bet() As Integer
                Get
                    Return m_bet
                End Get
                Set(ByVal Value As Integer)
                    m_bet = Value
                    If m_bet = 0 Then
                        For i As Integer = 0 To TOTAL_CHIPS - 1
                            If m_chips(i) IsNot Nothing Then
                                m_chips(i).Delete()
                                m_chips(i) = Nothing
                            End If
                        Next
                    End If
                End Set
            End Property

            Friend Property Chips(ByVal index As Integer) As Sprite
                Get
                    Return m_chips(index)
                End Get
                Set(ByVal Value As Sprite)
                    m_chips(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' The chips stand side by side from the chip location.
            ''' </summary>
            Public ReadOnly Property ChipsLocation(ByVal index As Integer) As Point
                Get
                    Return New Point(m_chipLocation.X + index * CHIP_SPACING, m_chipLocation.Y)
                End Get
            End Property

            ''' <summary>
            ''' Face-down cards show the red back when set, the blue one otherwise.
            ''' </summary>
            Public Property RedCards() As Boolean
                Get
                    Return m_redCards
                End Get
                Set(ByVal Value As Boolean)
                    m_redCards = Value
                End Set
            End Property

            Public ReadOnly Property TotalCards() As Integer
                Get
                    Return m_cards.Count
                End Get
            End Property

            ''' <summary>
            ''' Setting a card replaces it without drawing; TurnOverCard or RedrawCard shows it.
            ''' </summary>
            Public Property Cards(ByVal index As Integer) As Deck.Card
                Get
                    Return CType(m_cards(index), Deck.Card)
                End Get
                Set(ByVal Value As Deck.Card)
                    m_cards(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Lays the card at the next place of the fan and draws it.
            ''' </summary>
            Public WriteOnly Property AddCard(ByVal faceDown As Boolean) As Deck.Card
                Set(ByVal Value As Deck.Card)
                    Dim place As Point = m_cardLocationsBig(m_cards.Count)
                    Value.Bounds = New Rectangle(m_location.X + place.X, m_location.Y + place.Y, m_parent.DrawCard.Width(CardSize.Big), m_parent.DrawCard.Height(CardSize.Big))
                    m_cards.Add(Value)
                    m_faceDown.Add(faceDown)
                    RedrawCard(m_cards.Count - 1)
                End Set
            End Property

            ''' <summary>
            ''' Gives every card the big size at its place of the fan.
            ''' </summary>
            Public Sub CardsToBig()
                For i As Integer = 0 To m_cards.Count - 1
                    Dim card As Deck.Card = Cards(i)
                    card.Bounds = New Rectangle(m_location.X + m_cardLocationsBig(i).X, m_location.Y + m_cardLocationsBig(i).Y, m_parent.DrawCard.Width(CardSize.Big), m_parent.DrawCard.Height(CardSize.Big))
                    Cards(i) = card
                    RedrawCard(i)
                Next
            End Sub

            Public Function ToArray() As Deck.Card()
                Dim hand(m_cards.Count - 1) As Deck.Card
                m_cards.CopyTo(hand)
                Return hand
            End Function

            ''' <summary>
            ''' Takes the card off the table. Cards under it lose what it covered, so the caller
            ''' redraws them.
            ''' </summary>
            Public Sub RemoveCard(ByVal index As Integer)
                m_parent.DrawCard.Clear(Cards(index), m_cardLayer)
                m_cards.RemoveAt(index)
                m_faceDown.RemoveAt(index)
            End Sub

            Public Sub RedrawCard(ByVal index As Integer)
                If CBool(m_faceDown(index)) Then
                    m_parent.DrawCard.FaceDown(Cards(index), m_cardLayer, m_redCards)
                Else
                    m_parent.DrawCard.FaceUp(Cards(index), m_cardLayer)
                End If
            End Sub

            Public Sub TurnOverCard(ByVal index As Integer)
                m_faceDown(index) = False
                RedrawCard(index)
            End Sub

            ''' <summary>
            ''' Moves the card to point, face up, and redraws the hand over the place it left.
            ''' </summary>
            Public Sub CardMove(ByVal index As Integer, ByVal point As Point)
                Dim card As Deck.Card = Cards(index)
                m_parent.DrawCard.Clear(card, m_cardLayer)
                card.Location = point
                Cards(index) = card
                m_faceDown(index) = False
                For i As Integer = 0 To m_cards.Count - 1
                    RedrawCard(i)
                Next
            End Sub

            ''' <summary>
            ''' True when (x, y) is on one of the hand's cards or chips.
            ''' </summary>
            Public Function Contains(ByVal x As Integer, ByVal y As Integer) As Boolean
                For Each card As Deck.Card In m_cards
                    If card.Bounds.Contains(x, y) Then
                        Return True
                    End If
                Next
                For Each chip As Sprite In m_chips
                    If chip IsNot Nothing AndAlso chip.Rect.Contains(x, y) Then
                        Return True
                    End If
                Next
                Return False
            End Function

            ''' <summary>
            ''' Clears the cards and the chips for the next hand.
            ''' </summary>
            Public Overridable Sub Reset()
                For i As Integer = m_cards.Count - 1 To 0 Step -1
                    RemoveCard(i)
                Next
                Me.Bet = 0
                m_result = New String() {}
            End Sub

            Public Overridable Sub Dispose()
                m_cards.Clear()
                m_faceDown.Clear()
            End Sub
        End Class
#End Region

    End Class
End Namespace
