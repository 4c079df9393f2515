' Animates a roulette wheel and ball and picks the winning number. A wheel timer, started in the
' constructor, steps the wheel sprite through 12 frames and keeps the ball riding on the wheel
' between spins. Roll fixes the number first, then a faster ball timer circles the ball, draws it
' inward and parks it at the number's angle before raising BallStopped. QuickRoll picks and places
' the ball in one call. Ball positions are offsets from the centre that Location sets.
Imports System.Drawing.Drawing2D

Imports BRARETEC.Globals.Const.Roulette

Namespace Casino.Roulette
    Friend NotInheritable Class Roulette
        Implements IDisposable

#Region " Member Variables "
        ''' <summary>
        ''' Fires every 150 ms from construction on; during a spin each tick also lowers
        ''' m_iInitialRunTicks.
        ''' </summary>
        Private WithEvents m_tmrWheel As Timer
        ''' <summary>
        ''' Enabled only from Roll until the ball stops.
        ''' </summary>
        Private WithEvents m_tmrBall As Timer

        Private Structure TimerHolder
            Private m_oTimer As Timer
            Public Property Timer() As Timer
                Get
                    Return Me.m_oTimer
                End Get
                Set(ByVal Value As Timer)
                    Me.m_oTimer = Value
                End Set
            End Property
        End Structure

        Public Event BallStopped()

        Private Const WHEEL_RADIUS As Integer = 95
        Private Const BALL_ORBIT As Integer = 95 + 180

        Private Const MATH_PI_RADIANS As Single = 0.01745F
        ''' <summary>
        ''' Number used for the 00 pocket; Numbers puts it in the American wheel order.
        ''' </summary>
        Public Const DOUBLE_ZERO As Integer = 37

        Private Const BALL_RADIUS = 1

        Private m_oGame As Game
        Private m_pntCenter As Point
        Private m_imgDefault As Bitmap
        Private m_ball As Sprite
        Private m_wheel As Sprite
        Private m_blnSpinning As Boolean
        Private m_iDegree As Integer

        Private m_pntStopped As Point()
        Private m_oTableType As BRARETEC.Casino.TableGame.Roulette.Type
        ''' <summary>
        ''' Number-to-degree map for the table; its Count bounds the random pick.
        ''' </summary>
        Private m_hshWheelNumbers As Hashtable

        Private m_iNumber As Integer

        Private m_iBallRadius As Integer
        Private m_iX As Integer
        Private m_iY As Integer

        Private m_sndBallRolling As SoundEffect

        ''' <summary>
        ''' Angle of the picked number, kept because the spin moves m_iDegree away from it.
        ''' </summary>
        Private m_iBallStopDegree As Integer
        ''' <summary>
        ''' Reset to 0 by Roll and driven negative by the wheel timer, which moves both ball-timer
        ''' thresholds earlier.
        ''' </summary>
        Private m_iInitialRunTicks As Integer
        Private m_iBallTicks As Integer
        Private m_iBallDistance As Integer
#End Region

#Region " Constructor "
        ''' <summary>
        ''' Only the American and European types fill m_hshWheelNumbers, which both roll methods
        ''' read. Until Location is set, the wheel timer places the ball relative to (0, 0).
        ''' </summary>
        Public Sub New(ByVal oGame As Game, ByVal table As BRARETEC.Casino.TableGame.Roulette.Type)

            Me.m_oGame = oGame

            Me.m_oTableType = table
            Select Case table
                Case BRARETEC.Casino.TableGame.Roulette.Type.American
                    Me.m_hshWheelNumbers = ROULETTE_AMERICAN.Clone

                Case BRARETEC.Casino.TableGame.Roulette.Type.European
                    Me.m_hshWheelNumbers = ROULETTE_EUROPEAN.Clone

            End Select

            ' The wheel turns under the ball on its own layer; Location places both.
            Me.m_wheel = New Sprite(CType(RM.GetObject("RouletteWheel.png"), Bitmap), 12, 1, oGame)
            Me.m_ball = New Sprite(CType(RM.GetObject("RouletteBall.png"), Bitmap), 1, 2, oGame)
            Me.m_sndBallRolling = New SoundEffect("RouletteBall.wav")

            Me.m_tmrWheel = New Timer()
            Me.m_tmrWheel.Interval = 150
            Me.m_tmrWheel.Enabled = True
            Me.m_tmrBall = New Timer()
            Me.m_tmrBall.Interval = 50

        End Sub
#End Region

#Region " Events "
        ''' <summary>
        ''' With no spin running, the ball is re-placed at radius 52 so it turns with the wheel.
        ''' During a spin, this timer fires about once per three ball ticks, so the ball's 24- and
        ''' 36-tick limits are reached after roughly 18 and 27 ball ticks.
        ''' </summary>
        Private Sub m_tmrWheel_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tmrWheel.Tick
            m_wheel.Index = (m_wheel.Index + 1) Mod 12

            If Not Me.m_blnSpinning Then
                Me.PositionBall(52)
            Else
                Me.m_iInitialRunTicks -= 1
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.m_tmrWheel.Dispose()
            Me.m_tmrBall.Dispose()
        End Sub
#End Region

#Region " Properties "
        Public ReadOnly Property Number() As Integer
            Get
                Return Me.m_iNumber
            End Get
        End Property

        ''' <summary>
        ''' The ball circles a centre 66 pixels right of and 65 pixels below the wheel's location.
        ''' </summary>
        Public WriteOnly Property Location() As Point
            Set(ByVal Value As Point)
                Me.m_pntCenter = Value
                Me.m_wheel.Location = Value
                Me.m_iX = Me.m_wheel.Location.X - 3 + 69
                Me.m_iY = Me.m_wheel.Location.Y + 68 - 3
            End Set
        End Property

        Public Property Wheel() As Sprite
            Get
                Return Me.m_wheel
            End Get
            Set(ByVal Value As Sprite)
                Me.m_wheel = Value
            End Set
        End Property
#End Region

#Region " Methods - Public "
        ''' <summary>
        ''' Places the ball on its number at once, with no sound, timers or BallStopped. The pick
        ''' runs from 0 to Count - 1.
        ''' </summary>
        Public Function QuickRoll() As Integer

            Me.m_iNumber = RND.Next(0, Me.m_hshWheelNumbers.Count)
            Me.m_iDegree = Me.GetStopDegree(Me.m_iNumber)

            'Position ball
            Me.PositionBall(52)

            Return Me.m_iNumber
        End Function

        ''' <summary>
        ''' Number is final as soon as this returns, but the ball reaches it only when BallStopped
        ''' is raised. The ball starts from the stop angle and returns to it.
        ''' </summary>
        Public Sub Roll()
            Me.m_sndBallRolling.Play()

            If (FeatureBits <> 268) Then RND = New Random(1)

            Me.m_iNumber = RND.Next(0, Me.m_hshWheelNumbers.Count)
            Me.m_iDegree = Me.GetStopDegree(Me.m_iNumber)
            Me.m_iBallStopDegree = m_iDegree
            Me.m_iInitialRunTicks = 0
            Me.m_iBallTicks = 0
            ' m_iBallDistance is passed as the ball's distance from the centre, so lowering it
            ' spirals the ball inward.
            Me.m_iBallDistance = 71  'Initial

            Me.m_blnSpinning = True
            Me.m_tmrBall.Enabled = True
        End Sub
#End Region

#Region " Methods - Private "
        ''' <summary>
        ''' Scans the entries for key i; if no key matches, the result stays 0.
        ''' </summary>
        Private Function GetStopDegree(ByVal i As Integer) As Integer
            Dim iDegree As Integer
            Dim n As IDictionaryEnumerator = Me.m_hshWheelNumbers.GetEnumerator

            Do While n.MoveNext
                If CType(n.Key, Integer) = i Then
                    iDegree = CType(n.Value, Integer)
                    Exit Do
                End If
            Loop

            Return iDegree
        End Function

        ''' <summary>
        ''' The angle adds m_iDegree to the wheel's 30 degrees per frame, counted backwards, so the
        ''' ball stays put on the turning wheel. For example, m_iDegree 90 on frame 3 gives 90 + 360
        ''' - 90 = 360, which is straight right of the centre. Angles above 360 work because Cos and
        ''' Sin repeat.
        ''' </summary>
        Private Sub PositionBall(Optional ByVal iBallRadius As Integer = 52)
            Dim iPosition As Integer = Me.m_iDegree + (360 - Me.m_wheel.Index * 30)

            Me.m_ball.Location = New Point((iBallRadius * Math.Cos(iPosition * MATH_PI_RADIANS)) + Me.m_iX, _
                (iBallRadius * Math.Sin(iPosition * MATH_PI_RADIANS)) + Me.m_iY)
        End Sub

        ''' <summary>
        ''' Pipes on both sides keep 1 from matching inside 11: 11 finds "|11|", while 1 finds
        ''' nothing. 0 and DOUBLE_ZERO are not listed, so they return False.
        ''' </summary>
        Public Shared Function IsBlack(ByVal tabletype As TableGame.Roulette.Type, ByVal number As Integer) As Boolean
            Dim black As String

            If tabletype = TableGame.Roulette.Type.American Then
                black = "|2|4|6|8|10|11|13|15|17|20|22|24|26|28|29|31|33|35|"

            Else
                black = "|2|4|6|8|10|11|13|15|17|20|22|24|26|28|29|31|33|35|"

            End If

            If black.IndexOf("|" & number.ToString & "|") > -1 Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Pockets in wheel order from 0: 38 for American, with DOUBLE_ZERO as 00, and 37 for other
        ''' types.
        ''' </summary>
        Public Shared Function Numbers(ByVal tabletype As TableGame.Roulette.Type) As Integer()
            If tabletype = TableGame.Roulette.Type.American Then
                Return New Integer() {0, 28, 9, 26, 30, 11, 7, 20, 32, 17, 5, 22, 34, 15, 3, 24, 36, 13, 1, _
                    DOUBLE_ZERO, 27, 10, 25, 29, 12, 8, 19, 31, 18, 6, 21, 33, 16, 4, 23, 35, 14, 2}

            Else
                Return New Integer() {0, 26, 3, 35, 12, 28, 7, 29, 18, 22, 9, 31, 14, 20, 1, 33, 16, 24, 5, _
                    10, 23, 8, 30, 11, 36, 13, 27, 6, 34, 17, 25, 2, 21, 4, 19, 15, 32}

            End If
        End Function

        ''' <summary>
        ''' Every tick moves the ball 30 degrees. The ball stays at distance 71 up to 24 +
        ''' m_iInitialRunTicks ticks, then moves 2 pixels inward per tick up to 36 +
        ''' m_iInitialRunTicks. After that, the ball rests on the stop angle and BallStopped is
        ''' raised.
        ''' </summary>
        Private Sub m_tmrBall_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tmrBall.Tick
            Me.m_iBallTicks += 1

            If Me.m_iBallTicks > (24 + Me.m_iInitialRunTicks) Then
                If Me.m_iBallTicks > (36 + Me.m_iInitialRunTicks) Then
                    Me.m_iBallDistance = 51
                    Me.m_tmrBall.Enabled = False
                    Me.m_blnSpinning = False

                    Me.m_iDegree = Me.m_iBallStopDegree
                    ' The default radius of 52 matches the wheel tick, so the ball does not jump
                    ' when the wheel timer takes over placing it.
                    Me.PositionBall()

                    RaiseEvent BallStopped()

                Else
                    'Start slowing the ball
                    Me.m_iBallDistance -= 2
                    Me.m_iDegree = (m_iDegree + 30) Mod 360
                    Me.PositionBall(Me.m_iBallDistance)
                End If

            Else  'Ball running at constant high speed via runticks
                Me.m_iDegree = (m_iDegree + 30) Mod 360
                Me.PositionBall(Me.m_iBallDistance)

            End If
        End Sub

#End Region

    End Class

End Namespace
