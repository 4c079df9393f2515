Namespace Casino.TableGame
    ''' <summary>
    ''' Base of the tables whose bets lie on areas of the cloth: the Roll, Rebet, New and Clear
    ''' bets buttons and the areas themselves. A press and release on an area puts the chosen chip
    ''' on it (the right button takes one off), each area staying within its BetMin, its BetMax
    ''' and the bank. While Roll or Rebet shows, the player is betting.
    ''' </summary>
    Public MustInherit Class TableGame
        Inherits Game

#Region " Enums and Events "
        Public Enum BetAreaState
            None
            Show
            Stand
        End Enum

        Public Event ButtonRoll_Clicked()
        Public Event ButtonNew_Clicked()
#End Region

#Region " Constants "
        Private Const CHIP_STANDING As Integer = 1
        Private Const CHIP_LOST As Integer = 3
#End Region

#Region " Member Variables "
        Private WithEvents m_btnRoll As CGButton
        Private WithEvents m_btnRebet As CGButton
        Private WithEvents m_btnNewGame As CGButton
        Private WithEvents m_btnClearBets As CGButton
        Private m_betAreas() As BetArea = New BetArea() {}
        Private m_rebet As New Hashtable
        Private m_betTotal As Double
        Private m_betLocked As Double
        Private m_betTotalMin As Integer
        Private m_betTotalMax As Integer
        Private m_winLimit As Integer
        Private m_resultInfo() As String = New String() {}
        Private m_tableChips As Bitmap
        Private m_tableChipGray As Bitmap
        Private m_clickedBetAreaIndex As Integer = -1
        Private m_pendingChip As Sprite
#End Region

#Region " Constructor "
        Public Sub New(ByVal layers As Integer)
            MyBase.New(layers)

            m_btnClearBets = New CGButton(Me, "Clear", New Rectangle(162, 222, 38, 20))
            m_btnClearBets.Visible = False
            m_btnRoll = New CGButton(Me, "Roll", New Rectangle(202, 222, 38, 20))
            m_btnRebet = New CGButton(Me, "Rebet", m_btnRoll.Bounds)
            m_btnRebet.Visible = False
            m_btnNewGame = New CGButton(Me, "New", m_btnRoll.Bounds)
            m_btnNewGame.Visible = False
        End Sub
#End Region

#Region " Buttons "
        Friend ReadOnly Property BtnRoll() As CGButton
            Get
                Return m_btnRoll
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

        Private ReadOnly Property Betting() As Boolean
            Get
                Return m_btnRoll.Visible OrElse m_btnRebet.Visible
            End Get
        End Property

        ''' <summary>
        ''' Rolls once PreRollCheckPassed allows it; the game shows the result through
        ''' DisplayWinners.
        ''' </summary>
        Protected Sub BtnRoll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnRoll.Click
            If Not PreRollCheckPassed() Then
                Return
            End If

            m_btnRoll.Visible = False
            m_btnRebet.Visible = False
            m_btnClearBets.Visible = False
            ClicksDisabled = True
            Info("")
            RaiseEvent ButtonRoll_Clicked()
        End Sub

        ''' <summary>
        ''' Places the bets of the last roll again, those the bank still covers.
        ''' </summary>
        Protected Sub BtnRebet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnRebet.Click
            Dim entry As IDictionaryEnumerator = m_rebet.GetEnumerator()
            While entry.MoveNext()
                Dim area As BetArea = m_betAreas(CInt(entry.Key))
                Dim stake As Integer = CheckIfMaxLimit(CInt(entry.Value), area)
                If area.Enabled AndAlso area.Visible AndAlso stake > 0 AndAlso stake <= Bank Then
                    PlaceChips(area, stake)
                End If
            End While

            If m_betTotal > 0 Then
                SoundPlayChip()
                Info([Const].TOTAL & m_betTotal.ToString("N2"))
            End If
            m_btnRebet.Visible = False
            m_btnRoll.Visible = True
        End Sub

        ''' <summary>
        ''' The game clears the settled areas; the chips of emptied areas go and betting opens.
        ''' </summary>
        Protected Sub BtnNewGame_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnNewGame.Click
            m_btnNewGame.Visible = False
            RaiseEvent ButtonNew_Clicked()

            For Each area As BetArea In m_betAreas
                If area.Bet = 0 AndAlso area.Chip IsNot Nothing Then
                    area.Chip.Delete()
                    area.Chip = Nothing
                End If
                area.Result = New String() {}
            Next
            m_betTotal = 0
            If m_rebet.Count > 0 Then
                m_btnRebet.Visible = True
            Else
                m_btnRoll.Visible = True
            End If
            Info("Place your bets")
        End Sub

        ''' <summary>
        ''' Takes back to the bank the bets placed since the last roll; standing bets stay.
        ''' </summary>
        Friend Sub BtnClearBets_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnClearBets.Click
            SoundPlayChip()
            For Each area As BetArea In m_betAreas
                If area.Bet > 0 AndAlso area.State = BetAreaState.None Then
                    Bank += area.Bet
                    area.Bet = 0
                    area.Chip.Delete()
                    area.Chip = Nothing
                End If
            Next
            m_betTotal = 0
            m_btnClearBets.Visible = False
            If m_rebet.Count > 0 Then
                m_btnRoll.Visible = False
                m_btnRebet.Visible = True
            End If
            Info("Place your bets")
        End Sub
#End Region

#Region " Areas and Bets "
        Protected Property BetAreas() As BetArea()
            Get
                Return m_betAreas
            End Get
            Set(ByVal Value As BetArea())
                m_betAreas = Value
            End Set
        End Property

        ''' <summary>
        ''' The bets of the last roll, by area index.
        ''' </summary>
        Protected ReadOnly Property ReBet() As Hashtable
            Get
                Return m_rebet
            End Get
        End Property

        ''' <summary>
        ''' The bets placed since the last roll.
        ''' </summary>
        Protected Property BetTotal() As Double
            Get
                Return m_betTotal
            End Get
            Set(ByVal Value As Double)
                m_betTotal = Value
            End Set
        End Property

        ''' <summary>
        ''' Stakes the game holds on the table beyond this roll's bets.
        ''' </summary>
        Protected Property BetLocked() As Double
            Get
                Return m_betLocked
            End Get
            Set(ByVal Value As Double)
                m_betLocked = Value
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

        ''' <summary>
        ''' The most one area may hold.
        ''' </summary>
        Protected Property BetTotalMax() As Integer
            Get
                Return m_betTotalMax
            End Get
            Set(ByVal Value As Integer)
                m_betTotalMax = Value
            End Set
        End Property

        ''' <summary>
        ''' The most one bet may win; the games cap each area's BetMax by it.
        ''' </summary>
        Protected Property WinLimit() As Integer
            Get
                Return m_winLimit
            End Get
            Set(ByVal Value As Integer)
                m_winLimit = Value
            End Set
        End Property

        ''' <summary>
        ''' The result lines DisplayWinners shows.
        ''' </summary>
        Protected Property ResultInfo() As String()
            Get
                Return m_resultInfo
            End Get
            Set(ByVal Value As String())
                m_resultInfo = Value
            End Set
        End Property

        ''' <summary>
        ''' The strip of the chips laid on the areas: placed, standing, won and lost.
        ''' </summary>
        Protected Property TableChips() As Bitmap
            Get
                Return m_tableChips
            End Get
            Set(ByVal Value As Bitmap)
                m_tableChips = Value
            End Set
        End Property

        ''' <summary>
        ''' The chip shown on an area while it is pressed.
        ''' </summary>
        Protected Property TableChipGray() As Bitmap
            Get
                Return m_tableChipGray
            End Get
            Set(ByVal Value As Bitmap)
                m_tableChipGray = Value
            End Set
        End Property

        ''' <summary>
        ''' The layer on which the games light their areas, under the chips.
        ''' </summary>
        Protected ReadOnly Property Table() As Graphics
            Get
                Return Me(1)
            End Get
        End Property

        ''' <summary>
        ''' The area pressed last, or -1; it stays set until the release is handled.
        ''' </summary>
        Protected ReadOnly Property ClickedBetAreaIndex() As Integer
            Get
                Return m_clickedBetAreaIndex
            End Get
        End Property

        ''' <summary>
        ''' The part of bet that the area still takes below its maximum and the table's.
        ''' </summary>
        Protected Function CheckIfMaxLimit(ByVal bet As Integer, ByVal area As BetArea) As Integer
            Dim room As Integer = area.BetMax
            If m_betTotalMax > 0 AndAlso m_betTotalMax < room Then
                room = m_betTotalMax
            End If
            Return Math.Max(0, Math.Min(bet, room - area.Bet))
        End Function

        Private Sub PlaceChips(ByVal area As BetArea, ByVal amount As Integer)
            If area.Chip Is Nothing Then
                area.Chip = New Sprite(m_tableChips, 4, area.ChipLayer, Me)
                area.Chip.Location = area.ChipLocation
            End If
            area.Bet += amount
            Bank -= amount
            m_betTotal += amount
            m_btnRebet.Visible = False
            m_btnRoll.Visible = True
            m_btnClearBets.Visible = True
        End Sub

        Private Function AreaAt(ByVal x As Integer, ByVal y As Integer) As Integer
            For idx As Integer = 0 To m_betAreas.Length - 1
                If m_betAreas(idx).Visible AndAlso m_betAreas(idx).Bounds.Contains(x, y) Then
                    Return idx
                End If
            Next
            Return -1
        End Function
#End Region

#Region " Rolls "
        ''' <summary>
        ''' Pays the areas the roll won, marking them Show, and sets ResultInfo.
        ''' </summary>
        Protected MustOverride Sub CheckForWinners()

        ''' <summary>
        ''' A roll needs a bet.
        ''' </summary>
        Protected Overridable Function PreRollCheckPassed() As Boolean
            If m_betTotal = 0 Then
                SoundPlayDisabled()
                Info("Place your bets")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' After CheckForWinners: the bets it left unsettled are lost, and the result shows.
        ''' </summary>
        Protected Sub DisplayWinners()
            For Each area As BetArea In m_betAreas
                If area.Bet > 0 AndAlso area.State = BetAreaState.None Then
                    area.Result = New String() {"Lose: $" & area.Bet.ToString("N2")}
                    area.Chip.Index = CHIP_LOST
                    area.Bet = 0
                    area.State = BetAreaState.Show
                End If
            Next

            Info(m_resultInfo)
            ClicksDisabled = False
            m_btnNewGame.Visible = True
        End Sub
#End Region

#Region " Mouse "
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            If ClicksDisabled Then Return

            m_clickedBetAreaIndex = AreaAt(e.X, e.Y)
            If m_clickedBetAreaIndex < 0 Then Return

            Dim area As BetArea = m_betAreas(m_clickedBetAreaIndex)
            If Betting AndAlso area.Enabled AndAlso m_tableChipGray IsNot Nothing Then
                m_pendingChip = New Sprite(m_tableChipGray, 4, Me.TotalLayers, Me)
                m_pendingChip.Location = area.ChipLocation
            End If
            Info(New String() {area.Text, "Bet: $" & area.Bet.ToString("N0")})
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            If m_pendingChip IsNot Nothing Then
                m_pendingChip.Delete()
                m_pendingChip = Nothing
            End If
            If ClicksDisabled Then Return

            Dim pressed As Integer = m_clickedBetAreaIndex
            m_clickedBetAreaIndex = -1

            If pressed < 0 Then
                If Betting Then
                    Info("Min: $" & m_betTotalMin & ", Max: $" & m_betTotalMax.ToString("N0"))
                    MyBase.OnClick(e)
                End If
                Return
            End If
            ' A press released off its area does nothing.
            If AreaAt(e.X, e.Y) <> pressed Then Return

            Dim area As BetArea = m_betAreas(pressed)
            If Not Betting Then
                Info(area.Result)
                Return
            End If
            If Not area.Enabled Then
                Info(New String() {area.Text, "Bet: $" & area.Bet.ToString("N0")})
                Return
            End If

            If RemoveChip Then
                If area.Bet > 0 AndAlso area.State = BetAreaState.None Then
                    SoundPlayChip()
                    Dim amount As Integer = area.Bet
                    If Not RemoveAllChips AndAlso area.Bet - Bet >= area.BetMin Then
                        amount = Bet
                    End If
                    area.Bet -= amount
                    Bank += amount
                    m_betTotal -= amount
                    If area.Bet = 0 Then
                        area.Chip.Delete()
                        area.Chip = Nothing
                    End If
                    If m_betTotal = 0 Then
                        m_btnClearBets.Visible = False
                    End If
                End If
            Else
                Dim amount As Integer = Bet
                If area.Bet = 0 AndAlso amount < area.BetMin Then
                    amount = area.BetMin
                End If
                amount = CheckIfMaxLimit(amount, area)
                If amount = 0 OrElse amount > Bank Then
                    SoundPlayDisabled()
                Else
                    SoundPlayChip()
                    PlaceChips(area, amount)
                End If
            End If
            Info(New String() {area.Text & ": $" & area.Bet.ToString("N0"), [Const].TOTAL & m_betTotal.ToString("N2")})
        End Sub
#End Region

#Region " BetArea "
        ''' <summary>
        ''' One area of the cloth: where it is pressed, where its chip lies, its name, its odds as
        ''' odds(0):odds(1), and its bet.
        ''' </summary>
        Public Class BetArea
            Private m_bounds As Rectangle
            Private m_chipLocation As Point
            Private m_text As String = ""
            Private m_odds() As Integer = {0, 1}
            Private m_chipLayer As Integer
            Private m_bet As Integer
            Private m_betMin As Integer
            Private m_betMax As Integer
            Private m_result() As String = New String() {}
            Private m_state As BetAreaState
            Private m_visible As Boolean = True
            Private m_enabled As Boolean = True
            Private m_chip As Sprite

            ''' <summary>
            ''' An area that only answers presses and takes no chips.
            ''' </summary>
            Public Sub New(ByVal bounds As Rectangle)
                m_bounds = bounds
                m_enabled = False
            End Sub

            Public Sub New(ByVal bounds As Rectangle, ByVal chipLocation As Point, ByVal text As String, ByVal odds() As Integer, ByVal chipLayer As Integer)
                m_bounds = bounds
                m_chipLocation = chipLocation
                m_text = text
                m_odds = odds
                m_chipLayer = chipLayer
            End Sub

            Public ReadOnly Property Bounds() As Rectangle
                Get
                    Return m_bounds
                End Get
            End Property

            Public ReadOnly Property ChipLocation() As Point
                Get
                    Return m_chipLocation
                End Get
            End Property

            Public ReadOnly Property ChipLayer() As Integer
                Get
                    Return m_chipLayer
                End Get
            End Property

            Public ReadOnly Property Text() As String
                Get
                    Return m_text
                End Get
            End Property

            ''' <summary>
            ''' odds(index): the win, then the stake it is paid for.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal index As Integer) As Integer
                Get
                    Return m_odds(index)
                End Get
            End Property

            ''' <summary>
            ''' What one unit of stake wins: 35 for 35:1, 1.2 for 6:5.
            ''' </summary>
            Public ReadOnly Property Odds() As Double
                Get
                    Return m_odds(0) / m_odds(1)
                End Get
            End Property

            Public Sub SetOdds(ByVal odds() As Integer)
                m_odds = odds
            End Sub

            Public Property Bet() As Integer
                Get
                    Return m_bet
                End Get
                Set(ByVal Value As Integer)
                    m_bet = Value
                End Set
            End Property

            Public Property BetMin() As Integer
                Get
                    Return m_betMin
                End Get
                Set(ByVal Value As Integer)
                    m_betMin = Value
                End Set
            End Property

            Public Property BetMax() As Integer
                Get
                    Return m_betMax
                End Get
                Set(ByVal Value As Integer)
                    m_betMax = Value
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
            ''' A standing bet shows the standing chip.
            ''' </summary>
            Public Property State() As BetAreaState
                Get
                    Return m_state
                End Get
                Set(ByVal Value As BetAreaState)
                    m_state = Value
                    If m_state = BetAreaState.Stand AndAlso m_chip IsNot Nothing Then
                        m_chip.Index = CHIP_STANDING
                    End If
                End Set
            End Property

            ''' <summary>
            ''' A hidden area takes no presses and hides its chip.
            ''' </summary>
            Public Property Visible() As Boolean
                Get
                    Return m_visible
                End Get
                Set(ByVal Value As Boolean)
                    m_visible = Value
                    If m_chip IsNot Nothing Then
                        m_chip.Visible = Value
                    End If
                End Set
            End Property

            ''' <summary>
            ''' A disabled area takes no chips.
            ''' </summary>
            Public Property Enabled() As Boolean
                Get
                    Return m_enabled
                End Get
                Set(ByVal Value As Boolean)
                    m_enabled = Value
                End Set
            End Property

            Friend Property Chip() As Sprite
                Get
                    Return m_chip
                End Get
                Set(ByVal Value As Sprite)
                    m_chip = Value
                End Set
            End Property
        End Class
#End Region

    End Class
End Namespace
