Namespace Casino.slots
    ''' <summary>
    ''' Base of the slot machines: credits, the bet, the pay table and the three reels. Spin turns
    ''' the reels and stops them one after another at stops drawn from RND; ReelsStopped follows.
    ''' </summary>
    Public MustInherit Class Slots
        Inherits Game

        Protected Enum State
            Bet
            GameOver
        End Enum

        ''' <summary>
        ''' Raised when the last reel has stopped.
        ''' </summary>
        Protected Event ReelsStopped()

#Region " Constants "
        Private Const REEL_LEFT As Integer = 75
        Private Const REEL_TOP As Integer = 154
        Private Const SYMBOL_WIDTH As Integer = 30
        Private Const SYMBOL_HEIGHT As Integer = 20
        Private Const LAYER_REELS As Integer = 1
        ''' <summary>
        ''' The first reel stops after this many ticks and each next one this much later again.
        ''' </summary>
        Private Const TICKS_FIRST_STOP As Integer = 10
        Private Const TICKS_BETWEEN_STOPS As Integer = 5
#End Region

#Region " Variables "
        Dim mCredits As Integer
        Dim mBetAmount As Integer
        Dim mGameState As State
        Dim mReel As ReelData
        Dim mSymbols As Bitmap
        Dim mFinalStops() As Integer
        Dim mTicks As Integer
        Dim mBroke As Boolean
        Dim WithEvents mTmrReels As Timer

        ' sounds
        Dim mSoundPlayClick As SoundEffect
        Dim mSoundPlayReels As SoundEffect
        Dim mSoundPlayWin As SoundEffect
        Dim mSoundPlayMoneyOut As SoundEffect
        Dim mSoundplayMoneyOutSingle As SoundEffect
#End Region

        Protected Sub New(ByVal layers As Integer, ByVal reel As ReelData)
            MyBase.New(layers)

            mReel = reel
            mSymbols = CType(RM.GetObject(reel.Symbols), Bitmap)
            ReDim mFinalStops(reel.ReelTotal - 1)
            mTmrReels = New Timer()
            mTmrReels.Interval = 60

            mSoundPlayClick = New SoundEffect("SlotClick.wav")
            mSoundPlayReels = New SoundEffect("SlotReels.wav")
            mSoundPlayWin = New SoundEffect("SlotWin.wav")
            mSoundPlayMoneyOut = New SoundEffect("SlotMoneyOut.wav")
            mSoundplayMoneyOutSingle = New SoundEffect("SlotMoneyOutSingle.wav")

            For i As Integer = 0 To reel.ReelTotal - 1
                DrawReel(i)
            Next
        End Sub

#Region " Properties "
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

        ''' <summary>
        ''' One credit a column of the pay table.
        ''' </summary>
        Protected ReadOnly Property MaxBet() As Integer
            Get
                Return mReel.PayTable.Length
            End Get
        End Property

        Protected ReadOnly Property PayTable() As Integer()()
            Get
                Return mReel.PayTable
            End Get
        End Property

        Protected ReadOnly Property Reel() As ReelData
            Get
                Return mReel
            End Get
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

#Region " Reels "
        ''' <summary>
        ''' Draws the reels' stops and turns the reels until each reaches its stop.
        ''' </summary>
        Protected Overridable Sub Spin()
            If mBroke Then Return

            ClicksDisabled = True
            mSoundPlayReels.Play()

            ' Unless FeatureBits equals 268, RND is reseeded with 1, so every spin stops alike.
            If FeatureBits <> 268 Then
                RND = New Random(1)
            End If
            For i As Integer = 0 To mReel.ReelTotal - 1
                mFinalStops(i) = RND.Next(0, mReel.StopTotal(i))
            Next

            mTicks = 0
            mTmrReels.Enabled = True
        End Sub

        Private Sub mTmrReels_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTmrReels.Tick
            mTicks += 1

            Dim turning As Boolean = False
            For i As Integer = 0 To mReel.ReelTotal - 1
                Dim stopTick As Integer = TICKS_FIRST_STOP + i * TICKS_BETWEEN_STOPS
                If mTicks < stopTick Then
                    mReel.Stop(i) = mReel.Stop(i) + 1
                    turning = True
                ElseIf mTicks = stopTick Then
                    mReel.Stop(i) = mFinalStops(i)
                Else
                    Continue For
                End If
                DrawReel(i)
            Next

            If Not turning AndAlso mTicks >= TICKS_FIRST_STOP + (mReel.ReelTotal - 1) * TICKS_BETWEEN_STOPS Then
                mTmrReels.Enabled = False
                RaiseEvent ReelsStopped()
            End If
        End Sub

        ''' <summary>
        ''' The three symbols of the reel that show, the middle one on the pay line.
        ''' </summary>
        Private Sub DrawReel(ByVal reel As Integer)
            Dim x As Integer = REEL_LEFT + reel * SYMBOL_WIDTH
            For Each location As ReelData.SymbolLocation In New ReelData.SymbolLocation() {ReelData.SymbolLocation.Top, ReelData.SymbolLocation.Center, ReelData.SymbolLocation.Bottom}
                Dim symbol As Integer = mReel.SymbolAt(reel, location)
                Dim cell As New Rectangle(x, REEL_TOP + CInt(location) * SYMBOL_HEIGHT, SYMBOL_WIDTH, SYMBOL_HEIGHT)
                Me(LAYER_REELS).DrawImage(mSymbols, cell, New Rectangle(symbol * SYMBOL_WIDTH, 0, SYMBOL_WIDTH, SYMBOL_HEIGHT), GraphicsUnit.Pixel)
            Next
            Draw(New Rectangle(x, REEL_TOP, SYMBOL_WIDTH, SYMBOL_HEIGHT * 3))
        End Sub

        ''' <summary>
        ''' The window of the reels.
        ''' </summary>
        Protected ReadOnly Property ReelArea() As Rectangle
            Get
                Return New Rectangle(REEL_LEFT, REEL_TOP, SYMBOL_WIDTH * mReel.ReelTotal, SYMBOL_HEIGHT * 3)
            End Get
        End Property
#End Region

#Region " Methods "
        Protected Sub SoundPlayClick()
            mSoundPlayClick.Play()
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
        ''' The bank has passed what the house can pay: the machine spins no more.
        ''' </summary>
        Protected Sub BrokeHouse()
            mBroke = True
            GameState = State.GameOver
            Info(New String() {"You broke the house!", "The machine is closed."})
        End Sub
#End Region

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                mTmrReels.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
