Namespace Casino
    ''' <summary>
    ''' One press on a game: the hand or area pressed, and whether the pointer is still over it.
    ''' Pressing sets WithinBounds too, and releasing clears both.
    ''' </summary>
    Friend Structure ClickState
        Private m_clicked As Boolean
        Private m_hand As Integer
        Private m_withinBounds As Boolean

        Public Property Clicked() As Boolean
            Get
                Return m_clicked
            End Get
            Set(ByVal Value As Boolean)
                m_clicked = Value
                m_withinBounds = Value
            End Set
        End Property

        Public Property Hand() As Integer
            Get
                Return m_hand
            End Get
            Set(ByVal Value As Integer)
                m_hand = Value
            End Set
        End Property

        Public Property WithinBounds() As Boolean
            Get
                Return m_withinBounds
            End Get
            Set(ByVal Value As Boolean)
                m_withinBounds = Value
            End Set
        End Property
    End Structure
End Namespace
