Namespace Casino.slots
    ''' <summary>
    ''' The three reels of a slot type, where each stands, and the pay table. A symbol's value is
    ''' its pay-table row for three of a kind; symbol 1 is the cherry (or what pays like it) and 0
    ''' the blank, on the types that have blanks.
    ''' </summary>
    Public NotInheritable Class ReelData

        Public Enum SymbolLocation
            Top
            Center
            Bottom
        End Enum

        Private Const BLANK As Integer = 0

        Private m_reels()() As Integer
        Private m_stops() As Integer
        Private m_blanks As Boolean
        Private m_payTable()() As Integer
        Private m_symbols As String

        Public Sub New(ByVal type As SinglePayLine.Settings.SlotType)
            Select Case type
                Case SinglePayLine.Settings.SlotType.FruitSlots
                    ' Cherry, lemon, orange, plum, bell, bar, seven; no blanks. Rows 8 and 9 pay two
                    ' cherries and one.
                    m_reels = New Integer()() { _
                        New Integer() {2, 5, 3, 1, 4, 6, 2, 3, 7, 4, 2, 5, 1, 3, 6, 4, 2, 3, 5, 4}, _
                        New Integer() {3, 2, 4, 5, 1, 3, 6, 2, 4, 3, 7, 5, 2, 4, 1, 3, 5, 2, 6, 4}, _
                        New Integer() {4, 3, 2, 6, 5, 1, 4, 2, 3, 5, 4, 7, 3, 2, 6, 1, 4, 5, 3, 2}}
                    m_payTable = New Integer()() { _
                        New Integer() {1, 10, 10, 10, 14, 18, 50, 100, 5, 2}, _
                        New Integer() {2, 20, 20, 20, 28, 36, 100, 200, 10, 4}, _
                        New Integer() {3, 30, 30, 30, 42, 54, 150, 500, 15, 6}}
                    m_symbols = "FruitSlotsSymbols.png"
                Case SinglePayLine.Settings.SlotType.LuckySevens
                    ' Blank, one bar, two bars, three bars, seven. Row 5 pays any line of bars and
                    ' sevens mixed.
                    m_blanks = True
                    m_reels = New Integer()() { _
                        New Integer() {0, 1, 0, 2, 0, 3, 0, 1, 0, 4, 0, 2, 0, 1, 0, 3, 0, 2, 0, 1}, _
                        New Integer() {0, 2, 0, 1, 0, 3, 0, 2, 0, 1, 0, 4, 0, 1, 0, 2, 0, 3, 0, 1}, _
                        New Integer() {0, 3, 0, 1, 0, 2, 0, 4, 0, 1, 0, 2, 0, 3, 0, 1, 0, 2, 0, 1}}
                    m_payTable = New Integer()() { _
                        New Integer() {1, 10, 20, 40, 100, 5}, _
                        New Integer() {2, 20, 40, 80, 200, 10}, _
                        New Integer() {3, 30, 60, 120, 500, 15}}
                    m_symbols = "LuckySevensSymbols.png"
                Case Else
                    ' Blank, ball, whistle, boot, trophy, cup. Rows 6 and 7 pay two balls and one.
                    m_blanks = True
                    m_reels = New Integer()() { _
                        New Integer() {0, 2, 0, 1, 0, 3, 0, 4, 0, 2, 0, 5, 0, 1, 0, 3, 0, 2, 0, 4}, _
                        New Integer() {0, 3, 0, 2, 0, 1, 0, 5, 0, 4, 0, 2, 0, 3, 0, 1, 0, 4, 0, 2}, _
                        New Integer() {0, 1, 0, 4, 0, 2, 0, 3, 0, 5, 0, 2, 0, 4, 0, 3, 0, 1, 0, 2}}
                    m_payTable = New Integer()() { _
                        New Integer() {1, 10, 15, 20, 50, 100, 5, 2}, _
                        New Integer() {2, 20, 30, 40, 100, 200, 10, 4}, _
                        New Integer() {3, 30, 45, 60, 150, 500, 15, 6}}
                    m_symbols = "SportingChanceSymbols.png"
            End Select
            ReDim m_stops(m_reels.Length - 1)
        End Sub

        ''' <summary>
        ''' The symbol showing on a reel: on the pay line (Center), or above or below it.
        ''' </summary>
        Public Function SymbolAt(ByVal reel As Integer, ByVal location As SymbolLocation) As Integer
            Dim strip() As Integer = m_reels(reel)
            Return strip((m_stops(reel) + CInt(location) - 1 + strip.Length) Mod strip.Length)
        End Function

        Public ReadOnly Property Blanks() As Boolean
            Get
                Return m_blanks
            End Get
        End Property

        Public Function IsBlank(ByVal symbol As Integer) As Boolean
            Return symbol = BLANK
        End Function

        Public ReadOnly Property ReelTotal() As Integer
            Get
                Return m_reels.Length
            End Get
        End Property

        ''' <summary>
        ''' The position of the reel's strip on the pay line.
        ''' </summary>
        Friend Property [Stop](ByVal reel As Integer) As Integer
            Get
                Return m_stops(reel)
            End Get
            Set(ByVal Value As Integer)
                m_stops(reel) = Value Mod m_reels(reel).Length
            End Set
        End Property

        Friend ReadOnly Property StopTotal(ByVal reel As Integer) As Integer
            Get
                Return m_reels(reel).Length
            End Get
        End Property

        ''' <summary>
        ''' PayTable(bet - 1)(row), row 0 being the heading.
        ''' </summary>
        Friend ReadOnly Property PayTable() As Integer()()
            Get
                Return m_payTable
            End Get
        End Property

        ''' <summary>
        ''' The strip of the symbols' pictures, one frame a symbol value.
        ''' </summary>
        Friend ReadOnly Property Symbols() As String
            Get
                Return m_symbols
            End Get
        End Property

    End Class
End Namespace
