' Animates a roulette wheel and its ball as two sprites. A wheel timer steps the wheel through 12
' frames, 30 degrees apart, and while no roll is under way it keeps the ball at its pocket's angle
' as the wheel turns. Roll fixes the winning number first. The ball timer then circles the ball at
' a wide radius, spirals it inward, snaps it to the number's angle and raises BallStopped.
' QuickRoll places the ball at once, and WheelSprite must be set before Location, which moves that
' sprite and derives the wheel centre from it.
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Casino.Roulette
    Friend NotInheritable Class Wheel
        Implements IDisposable

        Private Structure Ball
            Private m_timer As Timer

            Public Property BallTimer() As Timer
                Get
                    Return m_timer
                End Get
                Set(ByVal Value As Timer)
                    m_timer = Value
                End Set
            End Property
        End Structure

        Private Const EURO_ZERO_ANGLE_OFFSET As Integer = 95
        Private Const USA_ZERO_ANGLE_OFFSET As Integer = 275
        ''' <summary>
        ''' Approximates pi / 180, the factor from degrees to radians.
        ''' </summary>
        Private Const DEG_TO_RAD As Single = 0.01745!
        Private Const LAYER_WHEEL As Integer = 1
        ''' <summary>
        ''' Stands for the double zero pocket.
        ''' </summary>
        Public Const DOUBLE_ZERO As Integer = 37

        Private m_parent As Game
        Private m_location As Point
        Private bmpWheel As Bitmap

        Private m_ball As Sprite
        Private m_wheel As Sprite

        Private m_ballRolling As Boolean
        Private m_ballAngle As Integer
        Private ballLoc() As Point
        Private m_tableType As TableGame.Roulette.Type
        Private m_numberAngles As Hashtable
        Private m_number As Integer

        Private m_rollOffset As Integer
        Private m_ballTargetAngle As Integer

        Private m_wheelCenterX As Integer
        Private m_wheelCenterY As Integer

        Private WithEvents m_tmrWheel As Timer
        Private WithEvents m_tmrBall As Timer

        Private m_sndBallRoll As SoundEffect

        Private m_ballRolls As Integer

        Private m_wheelOffSet As Integer

        Private m_radius As Integer

        Public Event BallStopped()

        Public WriteOnly Property Location() As Point
            Set(ByVal Value As Point)
                m_location = Value
                m_wheel.Location = Value
                ' The centre lies 66 pixels right of and 65 below the wheel sprite's corner.
                m_wheelCenterX = m_wheel.Location.X - 3 + 69
                m_wheelCenterY = m_wheel.Location.Y + 68 - 3
            End Set
        End Property

        Public Property WheelSprite() As Sprite
            Get
                Return Me.m_wheel
            End Get
            Set(ByVal Value As Sprite)
                Me.m_wheel = Value
            End Set
        End Property

        Private Sub m_tmrWheel_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_tmrWheel.Tick
            ' Twelve frames of 30 degrees each make one full turn, so the index wraps from 11 back
            ' to 0.
            m_wheel.Index = (m_wheel.Index + 1) Mod 12

            If Not m_ballRolling Then
                UpdateBallLocation()
            Else
                ' While the ball rolls, each wheel tick lowers the offset by one, which moves both
                ' ball timer thresholds earlier. The more the wheel turns, the sooner the ball
                ' settles.
                m_rollOffset = m_rollOffset - 1
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.m_tmrWheel.Dispose()
            Me.m_tmrBall.Dispose()
        End Sub

        Public ReadOnly Property Number() As Integer
            Get
                Return m_number
            End Get
        End Property

        Public Function QuickRoll() As Integer
            ' Draws a number from 0 to one less than the table's entry count and places the ball
            ' on its angle without animation.
            m_number = RND.Next(0, m_numberAngles.Count)
            m_ballAngle = GetNumberAngle(m_number)

            UpdateBallLocation()

            Return m_number
        End Function

        Public Sub Roll()
            m_sndBallRoll.Play()

            If FeatureBits <> 268 Then
                RND = New Random(1)
            End If

            ' The result is fixed here, before any animation; the roll only decides how the ball
            ' gets there.
            m_number = RND.Next(0, m_numberAngles.Count)
            m_ballAngle = GetNumberAngle(m_number)

            m_ballTargetAngle = m_ballAngle

            m_rollOffset = 0

            m_ballRolls = 0
            ' The ball circles at radius 71 before it spirals in.
            m_radius = 71

            m_ballRolling = True

            m_tmrBall.Enabled = True
        End Sub

        Private Function GetNumberAngle(ByVal number As Integer) As Integer
            ' Scans the table for the number's key; if no key matches, the function returns 0, the
            ' default for Integer.
            Dim hashEntry As IDictionaryEnumerator = m_numberAngles.GetEnumerator()
            While hashEntry.MoveNext()
                If CInt(hashEntry.Key) = number Then
                    Return CInt(hashEntry.Value)
                End If
            End While
        End Function

        Private Sub UpdateBallLocation(Optional ByVal radius As Integer = 52)
            ' Adding 360 minus the wheel's turn keeps the ball on its pocket as the wheel rotates:
            ' angle 95 at frame 2 gives 95 + 300 = 395 degrees, the same direction as 35.
            Dim angle As Integer = m_ballAngle + (360 - (m_wheel.Index * 30))
            m_ball.Location = New Point(CInt(radius * Cos((angle * DEG_TO_RAD))) + Me.m_wheelCenterX, CInt(radius * Sin((angle * DEG_TO_RAD))) + Me.m_wheelCenterY)
        End Sub

        Public Shared Function IsBlack(ByVal tabletype As TableGame.Roulette.Type, ByVal number As Integer) As Boolean
            Dim blacknumbers As String

            If tabletype = TableGame.Roulette.Type.American Then
                blacknumbers = "|2|4|6|8|10|11|13|15|17|20|22|24|26|28|29|31|33|35|"
            Else
                blacknumbers = "|2|4|6|8|10|11|13|15|17|20|22|24|26|28|29|31|33|35|"
            End If

            ' The pipes around the number prevent partial matches: 1 searches for |1| and so does
            ' not match inside |11|.
            If blacknumbers.IndexOf("|" + number.ToString + "|") > -1 Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function Numbers(ByVal tabletype As TableGame.Roulette.Type) As Integer()
            If tabletype = TableGame.Roulette.Type.American Then
                ' Lists the numbers in wheel order. The American list has 38 entries, with
                ' DOUBLE_ZERO for the double zero, and the European list has 37.
                Return New Integer() {0, 28, 9, 26, 30, 11, 7, 20, 32, 17, 5, 22, 34, 15, 3, 24, 36, 13, 1, DOUBLE_ZERO, 27, 10, 25, 29, 12, 8, 19, 31, 18, 6, 21, 33, 16, 4, 23, 35, 14, 2}
            Else
                Return New Integer() {0, 26, 3, 35, 12, 28, 7, 29, 18, 22, 9, 31, 14, 20, 1, 33, 16, 24, 5, 10, 23, 8, 30, 11, 36, 13, 27, 6, 34, 17, 25, 2, 21, 4, 19, 15, 32}
            End If
        End Function

        Private Sub m_tmrBall_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_tmrBall.Tick
            m_ballRolls = m_ballRolls + 1

            ' With offset 0, ticks 1 to 24 move the ball 30 degrees each at radius 71. Ticks 25 to
            ' 36 also shrink the radius by 2 each, down to 47. Tick 37 stops the timer and drops
            ' the ball on the target angle.
            If m_ballRolls > (24 + m_rollOffset) Then

                If m_ballRolls > (36 + m_rollOffset) Then
                    m_radius = 51
                    m_tmrBall.Enabled = False
                    m_ballRolling = False
                    ' Replacing the animated angle with the target angle puts the ball on the
                    ' drawn number wherever the animation left it.
                    m_ballAngle = m_ballTargetAngle
                    Me.UpdateBallLocation()

                    RaiseEvent BallStopped()
                Else
                    m_radius = m_radius - 2
                    m_ballAngle = (m_ballAngle + 30) Mod 360
                    UpdateBallLocation(m_radius)
                End If
            Else
                m_ballAngle = (m_ballAngle + 30) Mod 360
                UpdateBallLocation(m_radius)
            End If

        End Sub

    End Class

End Namespace
