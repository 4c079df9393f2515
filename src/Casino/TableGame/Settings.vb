' Holds a table's total-bet range and win limit, seeded from a limit tier and changeable
' afterwards. Games derive their own Settings type and copy these values into the table, as SicBo
' does.
Imports BRARETEC.Casino.TableGame

Namespace Casino.TableGame
    Public MustInherit Class Settings

#Region " Member Variables "
        Private m_iBetMax As Integer
        Private m_iBetMin As Integer
        Private m_iWinLimit As Integer
#End Region

#Region " Constructor "
        ''' <summary>
        ''' Tier 0 gives 5 to 1000, tier 1 gives 25 to 5000 and tier 2 gives 100 to 10000; any other
        ''' byte leaves both at 0. The win limit is the maximum times MAX_WIN_LIMIT_MULTIPLE, so an
        ''' unknown tier gives a limit of 0.
        ''' </summary>
        Public Sub New(ByVal limit As Byte)
            Select Case limit
                Case 0
                    Me.m_iBetMax = 1000
                    Me.m_iBetMin = 5

                Case 1
                    Me.m_iBetMax = 5000
                    Me.m_iBetMin = 25

                Case 2
                    Me.m_iBetMax = 10000
                    Me.m_iBetMin = 100
            End Select

            Me.m_iWinLimit = Me.m_iBetMax * [Const].MAX_WIN_LIMIT_MULTIPLE
        End Sub
#End Region

#Region " Properties "
        ''' <summary>
        ''' Changing this later leaves WinLimit as the constructor worked it out.
        ''' </summary>
        Public Property BetTotalMax() As Integer
            Get
                Return Me.m_iBetMax
            End Get
            Set(ByVal Value As Integer)
                Me.m_iBetMax = Value
            End Set
        End Property

        Public Property BetTotalMin() As Integer
            Get
                Return Me.m_iBetMin
            End Get
            Set(ByVal Value As Integer)
                Me.m_iBetMin = Value
            End Set
        End Property

        Public Property WinLimit() As Integer
            Get
                Return Me.m_iWinLimit
            End Get
            Set(ByVal Value As Integer)
                Me.m_iWinLimit = Value
            End Set
        End Property

#End Region

    End Class

End Namespace
