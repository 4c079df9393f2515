' Sets the betting range from a limits level: 0 gives 5 to 1000, 1 gives 25 to 5000, and 2 gives
' 100 to 10000.
Option Explicit On

Namespace Casino.CardGame
    Public MustInherit Class Settings
        Sub New(ByVal limits As Integer)
            ' Any other level leaves both BetMin and BetMax at 0.
            Select Case limits
                Case 0 ' low limits
                    BetMax = 1000
                    BetMin = 5
                Case 1 'medium
                    BetMax = 5000
                    BetMin = 25
                Case 2 'high
                    BetMax = 10000
                    BetMin = 100
            End Select

        End Sub
        Public BetMax As Integer
        Public BetMin As Integer
    End Class
End Namespace
