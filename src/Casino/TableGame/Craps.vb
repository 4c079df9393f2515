' Runs a craps table: bet areas built from a layout string, a timer-driven dice roll, and scoring
' of every bet against the roll and the current phase. A roll begins in DisplayRollingInfo, which
' starts tmrDiceRoll. tmrDiceRoll_Tick animates the dice, sets RollingData.DiceTotal and calls
' CheckForWinners. CheckForWinners uses BetWinCheck, BetLoseCheck and BetArea_Enable to mark each
' area won, lost or still standing, then settles the bank. NextRoll then lays out the table for
' the next phase, moves come and don't-come bets onto their numbers and clears scored areas.
' RollingData and the BetAreas array, indexed by BetSpot, are the state these share, and the
' nested Settings class supplies payouts, caps and minimums.
Namespace Casino.TableGame

    Partial Public NotInheritable Class Craps
        Inherits TableGame

        ''' <summary>
        ''' Phase of the hand. ComeOutRoll is true before a point is set, and again after a
        ''' seven-out or a made point. Point holds the number set by a come-out roll of 4, 5, 6, 8,
        ''' 9 or 10. DiceTotal is the last roll, 2 to 12, and drives every scoring decision and
        ''' Get_DiceIndexNumber.
        ''' </summary>
        Private Structure RollState
            Dim ComeOutRoll As Boolean
            Dim Point As Integer
            Dim DiceTotal As Integer
        End Structure

        ''' <summary>
        ''' Craps options layered on the base table settings. The limit goes to the base
        ''' constructor, whose BetTotalMin becomes the starting value for the odds and proposition
        ''' minimums.
        ''' </summary>
        Public NotInheritable Class Settings
            Inherits BRARETEC.Casino.TableGame.Settings

            ''' <summary>
            ''' Multiplier for a field bet when the dice total 2. With the default of 2, a $5 field
            ''' bet wins $10, and the $5 stake is returned as well.
            ''' </summary>
            Public Property FieldAreaRoll2Pay() As Integer
                Get
                    Return pFieldAreaRoll2Pay
                End Get
                Set(ByVal value As Integer)
                    pFieldAreaRoll2Pay = value
                End Set
            End Property
            ''' <summary>
            ''' Multiplier for a field bet on a 12, applied the same way as the 2 payout.
            ''' </summary>
            Public Property FieldAreaRoll12Pay() As Integer
                Get
                    Return pFieldAreaRoll12Pay
                End Get
                Set(ByVal value As Integer)
                    pFieldAreaRoll12Pay = value
                End Set
            End Property
            ''' <summary>
            ''' Cap on free-odds bets as a multiple of the line or come bet behind them. With the
            ''' default of 3, a $10 pass line bet allows up to $30 of odds.
            ''' </summary>
            Public Property BetFreeOddsMaxMultiple() As Integer
                Get
                    Return pBetFreeOddsMaxMultiple
                End Get
                Set(ByVal value As Integer)
                    pBetFreeOddsMaxMultiple = value
                End Set
            End Property
            ''' <summary>
            ''' Minimum for the come-odds and don't-come-odds boxes, applied in LoadData.
            ''' </summary>
            Public Property BetFreeOddsMin() As Integer
                Get
                    Return pBetFreeOddsMin
                End Get
                Set(ByVal value As Integer)
                    pBetFreeOddsMin = value
                End Set
            End Property
            ''' <summary>
            ''' Minimum for every area from Hardway4 through AnySevens, applied in LoadData.
            ''' </summary>
            Public Property BetPropositionMin() As Integer
                Get
                    Return pBetPropositionMin
                End Get
                Set(ByVal value As Integer)
                    pBetPropositionMin = value
                End Set
            End Property
            ''' <summary>
            ''' When true, BetAreas_SetPointRoll leaves the pass line enabled after a point is set.
            ''' </summary>
            Public Property PutBet() As Boolean
                Get
                    Return pPutBet
                End Get
                Set(ByVal value As Boolean)
                    pPutBet = value
                End Set
            End Property
            Public Sub New(ByVal limit As Byte)
                MyBase.New(limit)
                ' Both minimums start equal to the base table minimum and can be changed through
                ' their properties afterwards.
                pBetPropositionMin = BetTotalMin
                pBetFreeOddsMin = BetTotalMin
            End Sub
            Private pFieldAreaRoll2Pay As Integer = 2
            Private pBetFreeOddsMin As Integer
            Private pBetPropositionMin As Integer
            Private pFieldAreaRoll12Pay As Integer = 2
            Private pBetFreeOddsMaxMultiple As Integer = 3
            Private pPutBet As Boolean = False
        End Class

        ''' <summary>
        ''' Values are indices into BetAreas and line numbers in the layout parsed by LoadData. The
        ''' number groups are blocks of six in the order 4, 5, 6, 8, 9, 10, starting at 24, 30, 36,
        ''' 42, 48, 54, 60 and 66. CheckForWinners and DisplayComeDice add fixed offsets between
        ''' these blocks.
        ''' </summary>
        Private Enum BetSpot
            PassLine = 1
            PassLineOdds = 2
            DontPass = 5
            DontPassOdds = 3
            Come = 6
            DontCome = 7
            Field = 9
            ''' <summary>
            ''' Members without a value count on from the previous one. Big6 is 10, Big8 is 11,
            ''' Hardway4 to Hardway10 are 12 to 15, Horn2 and Horn3 are 16 and 17, Horn12 is 20 and
            ''' AnySevens is 23. Indexes 0, 4, 8, 18 and 21 have no member.
            ''' </summary>
            Big6
            Big8
            Hardway4
            Hardway6
            Hardway8
            Hardway10
            Horn2
            Horn3
            Horn11 = 19
            Horn12
            AnyCraps = 22
            AnySevens
            DontCome4 = 24
            DontCome5
            DontCome6
            DontCome8
            DontCome9
            DontCome10
            DontComeOdds4 = 30
            DontComeOdds5
            DontComeOdds6
            DontComeOdds8
            DontComeOdds9
            DontComeOdds10
            LayBet4 = 36
            LayBet5
            LayBet6
            LayBet8
            LayBet9
            LayBet10
            PlaceLose4 = 42
            PlaceLose5
            PlaceLose6
            PlaceLose8
            PlaceLose9
            PlaceLose10
            Come4 = 48
            Come5
            Come6
            Come8
            Come9
            Come10
            ComeOdds4 = 54
            ComeOdds5
            ComeOdds6
            ComeOdds8
            ComeOdds9
            ComeOdds10
            BuyBet4 = 60
            BuyBet5
            BuyBet6
            BuyBet8
            BuyBet9
            BuyBet10
            PlaceWin4 = 66
            PlaceWin5
            PlaceWin6
            PlaceWin8
            PlaceWin9
            PlaceWin10
        End Enum

        ''' <summary>
        ''' Drives the roll animation. Each tick advances the rolling dice one step, and the tick
        ''' after the last step settles the dice and scores the roll.
        ''' </summary>
        Private WithEvents tmrDiceRoll As System.Windows.Forms.Timer
        ''' <summary>
        ''' The frames of the chip strip that mark standing, won and lost bets.
        ''' </summary>
        Private Const ChipIndexStand As Integer = 1
        Private Const ChipIndexWin As Integer = 2
        Private Const ChipIndexLose As Integer = 3
        ''' <summary>
        ''' Number of animation steps per roll. The waypoint arrays are read from index 0 up to this
        ''' value, so each needs at least nine points.
        ''' </summary>
        Private Const DiceRollTmrTimeMax As Integer = 8
        ''' <summary>
        ''' Slots in tdDices. The code here uses the settled left and right dice, the point marker
        ''' and the two rolling dice.
        ''' </summary>
        Private Const DiceIndexTable As Integer = 0
        Private Const DiceIndexLeft As Integer = 1
        Private Const DiceIndexRight As Integer = 2
        Private Const DiceIndexPoint As Integer = 3
        Private Const DiceIndexBook As Integer = 4
        Private Const DiceIndexRollBook As Integer = 5
        Private Const DiceIndexRollLeft As Integer = 6
        Private Const DiceIndexRollRight As Integer = 7
        ''' <summary>
        ''' Two generators for the settled roll. Element 0 draws the left face and both landing
        ''' positions; element 1 draws the right face.
        ''' </summary>
        Private RandomDiceMotion() As Random
        ''' <summary>
        ''' Alternate chip strips. OnMouseUp swaps in element 4 for lay areas and element 5 for buy
        ''' areas while the base class handles the click.
        ''' </summary>
        Private imgTmpChips() As Bitmap
        Private tdDices() As Sprite
        Private MySettings As Craps.Settings
        ''' <summary>
        ''' Waypoints for the rolling dice, visited in order from index 0 by DisplayRollingInfo and
        ''' tmrDiceRoll_Tick.
        ''' </summary>
        Private DiceRollLeftPoints() As Point
        Private DiceRollRightPoints() As Point
        Private RollingData As Craps.RollState
        Private RollSound As SoundEffect
        ''' <summary>
        ''' Animation steps taken in the current roll, from 0 to DiceRollTmrTimeMax. It is reset to
        ''' 0 when the roll settles, so the next roll starts from the first waypoint.
        ''' </summary>
        Private tmrRollDiceCount As Integer

        ''' <summary>
        ''' Builds default craps settings from the table limit and passes them to the settings-based
        ''' constructor.
        ''' </summary>
        Public Sub New(ByVal limit As Byte)
            Me.New(New Craps.Settings(limit))
        End Sub

        ''' <summary>
        ''' Scores every bet area against RollingData.DiceTotal and the current phase. Each touched
        ''' area ends either Show (won or lost, cleared later by NextRoll) or Stand (still working).
        ''' Three running totals are kept: winnings from BetWinCheck, stakes handed back, and stakes
        ''' lost. Phase-specific bets are handled first, then the bets that act in both phases, then
        ''' the bank and locked totals are settled.
        ''' </summary>
        Protected Overrides Sub CheckForWinners()
            ' A Double local starts at zero; BetLoseCheck adds each lost stake to it.
            Dim LoseDice As Double
            Dim ReturnedTotal As Double = 0D
            Dim WinBetTotal As Double = 0D
            Dim i1 As Integer
            Dim WinBetValue As Double
            If RollingData.ComeOutRoll Then 'Come out roll
                ' Marks every unresolved number-box bet as standing, keeping its Enabled value.
                ' The come-out branch below never scores lay, buy or place bets, so on a come-out
                ' roll they keep this standing state.
                For i1 = BetSpot.DontCome4 To BetSpot.PlaceWin10
                    If BetAreas(i1).Bet > 0 AndAlso BetAreas(i1).State = BetAreaState.None Then
                        BetArea_Enable(i1, BetAreas(i1).Enabled)
                    End If
                Next
                Select Case RollingData.DiceTotal
                    ' A natural wins the pass line and loses don't pass and its odds. Only a 7
                    ' also settles come and don't-come bets already sitting on numbers.
                    Case 7, 11
                        BetWinCheck(BetSpot.PassLine, WinBetTotal, ReturnedTotal)
                        BetLoseCheck(BetSpot.DontPass, LoseDice)
                        BetLoseCheck(BetSpot.DontPassOdds, LoseDice)
                        If RollingData.DiceTotal = 7 Then
                            For i1 = BetSpot.DontCome4 To BetSpot.DontCome10
                                BetWinCheck(i1, WinBetTotal, ReturnedTotal)
                            Next
                            For i1 = BetSpot.Come4 To BetSpot.Come10
                                BetLoseCheck(i1, LoseDice)
                            Next
                            ' On a come-out 7, don't-come odds are handed back rather than won.
                            For i1 = BetSpot.DontComeOdds4 To BetSpot.DontComeOdds10
                                If BetAreas(i1).Bet > 0 Then
                                    ReturnedTotal += BetAreas(i1).Bet
                                    BetAreas(i1).State = BetAreaState.Show
                                End If
                            Next
                            ' Come odds are handed back the same way, while the come bets
                            ' themselves lose.
                            For i1 = BetSpot.ComeOdds4 To BetSpot.ComeOdds10
                                If BetAreas(i1).Bet > 0 Then
                                    ReturnedTotal += BetAreas(i1).Bet
                                    BetAreas(i1).State = BetAreaState.Show
                                End If
                            Next
                        End If
                    ' Craps 2 or 3 on the come-out wins don't pass and loses the pass line.
                    Case 2, 3
                        BetWinCheck(BetSpot.DontPass, WinBetTotal, ReturnedTotal)
                        BetLoseCheck(BetSpot.PassLine, LoseDice)
                        BetLoseCheck(BetSpot.DontPassOdds, LoseDice)
                    ' A 12 on the come-out loses the pass line but leaves don't pass standing,
                    ' neither won nor lost.
                    Case 12
                        BetLoseCheck(BetSpot.PassLine, LoseDice)
                        BetArea_Enable(BetSpot.DontPass, True)
                    ' A point number. A come bet already on that number wins and its odds are
                    ' handed back; a don't-come bet on it loses and its odds are handed back too.
                    ' The point is then recorded and line odds are opened. Example: a come-out 9
                    ' gives index 4, so Come9 (52) wins and ComeOdds9 (58) is returned.
                    Case Else
                        BetWinCheck(BetSpot.Come4 + Get_DiceIndexNumber(), WinBetTotal, ReturnedTotal)
                        ReturnedTotal += BetAreas(BetSpot.ComeOdds4 + Get_DiceIndexNumber()).Bet
                        BetAreas(BetSpot.ComeOdds4 + Get_DiceIndexNumber()).State = BetAreaState.Show
                        BetLoseCheck(BetSpot.DontCome4 + Get_DiceIndexNumber(), LoseDice)
                        ReturnedTotal += BetAreas(BetSpot.DontComeOdds4 + Get_DiceIndexNumber()).Bet
                        BetAreas(BetSpot.DontComeOdds4 + Get_DiceIndexNumber()).State = BetAreaState.Show
                        If BetAreas(BetSpot.PassLine).Bet > 0 Then
                            BetArea_Enable(BetSpot.PassLine, False)
                            BetAreas_EnablePassLineOdds()
                        End If
                        If BetAreas(BetSpot.DontPass).Bet > 0 Then
                            BetArea_Enable(BetSpot.DontPass, False)
                            With BetAreas(BetSpot.DontPassOdds)
                                .Enabled = True
                                ' Don't-pass odds are capped at the don't pass bet times
                                ' BetFreeOddsMaxMultiple. These pairs are the inverse of the
                                ' pass-line pairs in BetAreas_EnablePassLineOdds: 1 to 2 here
                                ' against 2 to 1 there on a 4 or 10.
                                .BetMax = Convert.ToInt32(BetAreas(BetSpot.DontPass).Bet * MySettings.BetFreeOddsMaxMultiple)
                                Select Case RollingData.DiceTotal
                                    Case 4, 10
                                        .SetOdds(New Integer() {1, 2})
                                    Case 5, 9
                                        .SetOdds(New Integer() {2, 3})
                                    Case 6, 8
                                        .SetOdds(New Integer() {5, 6})
                                End Select
                                .Visible = True
                            End With
                        End If
                        ' Once a point is set, the don't pass area is disabled even when it holds
                        ' no bet.
                        BetAreas(BetSpot.DontPass).Enabled = False
                        ' The phase switch follows the scoring above and precedes
                        ' DisplayPointDice, which reads ComeOutRoll to place the marker.
                        RollingData.ComeOutRoll = False
                        RollingData.Point = RollingData.DiceTotal
                        DisplayPointDice()
                End Select
            Else
                ' On a point roll the Come and DontCome areas act like a come-out of their own. A
                ' 7 or 11 wins Come, 2 or 3 wins DontCome, and 12 leaves DontCome standing. Any
                ' number leaves both standing, so DisplayComeDice can move them onto that number
                ' in NextRoll.
                Select Case RollingData.DiceTotal
                    Case 7, 11
                        BetWinCheck(BetSpot.Come, WinBetTotal, ReturnedTotal)
                        BetLoseCheck(BetSpot.DontCome, LoseDice)
                    Case 2, 3
                        BetWinCheck(BetSpot.DontCome, WinBetTotal, ReturnedTotal)
                        BetLoseCheck(BetSpot.Come, LoseDice)
                    Case 12
                        BetArea_Enable(BetSpot.DontCome, True)
                        BetLoseCheck(BetSpot.Come, LoseDice)
                    Case Else
                        If BetAreas(BetSpot.Come).Bet > 0 Then
                            BetArea_Enable(BetSpot.Come, True)
                        End If
                        If BetAreas(BetSpot.DontCome).Bet > 0 Then
                            BetArea_Enable(BetSpot.DontCome, True)
                        End If
                End Select
                ' The line bets. A 7 loses the pass side and wins the don't side. Any other total
                ' keeps pass line odds open and disables the pass line area itself.
                Select Case RollingData.DiceTotal
                    Case 7
                        BetLoseCheck(BetSpot.PassLine, LoseDice)
                        BetLoseCheck(BetSpot.PassLineOdds, LoseDice)
                        BetWinCheck(BetSpot.DontPass, WinBetTotal, ReturnedTotal)
                        BetWinCheck(BetSpot.DontPassOdds, WinBetTotal, ReturnedTotal)
                    Case Else
                        If BetAreas(BetSpot.PassLine).Bet > 0 Then
                            BetAreas(BetSpot.PassLineOdds).Enabled = True
                            BetAreas_EnablePassLineOdds()
                            BetAreas(BetSpot.PassLine).Enabled = False
                        End If
                End Select
                ' Marks unresolved line and number bets as standing before the number scoring
                ' below. Areas won or lost there are then set to Show, which overrides this mark,
                ' so this step must come first.
                If RollingData.DiceTotal <> 7 Then
                    For i1 = BetSpot.PassLine To BetSpot.DontPassOdds
                        If BetAreas(i1).Bet > 0 AndAlso BetAreas(i1).State = BetAreaState.None Then
                            BetArea_Enable(i1, BetAreas(i1).Enabled)
                        End If
                    Next
                    For i1 = BetSpot.DontCome4 To BetSpot.PlaceWin10
                        If BetAreas(i1).Bet > 0 AndAlso BetAreas(i1).State = BetAreaState.None Then
                            BetArea_Enable(i1, BetAreas(i1).Enabled)
                        End If
                    Next
                End If
                ' Don't-come box for the rolled number; every other number block is a fixed offset
                ' from it. Get_DiceIndexNumber gives 0 for a 7, but i2 is used only in the number
                ' case.
                Dim i2 As Integer = BetSpot.DontCome4 + Get_DiceIndexNumber()
                Select Case RollingData.DiceTotal
                    ' Seven-out. Every don't-side number bet wins: don't come and its odds, lay,
                    ' and place-lose. Every do-side bet loses: come and its odds, buy, and
                    ' place-win. The next roll is a come-out.
                    Case 7
                        For i1 = BetSpot.DontCome4 To BetSpot.DontComeOdds10
                            BetWinCheck(i1, WinBetTotal, ReturnedTotal)
                        Next
                        For i1 = BetSpot.Come4 To BetSpot.ComeOdds10
                            BetLoseCheck(i1, LoseDice)
                        Next
                        For i1 = BetSpot.LayBet4 To BetSpot.LayBet10
                            BetWinCheck(i1, WinBetTotal, ReturnedTotal)
                        Next
                        For i1 = BetSpot.BuyBet4 To BetSpot.BuyBet10
                            BetLoseCheck(i1, LoseDice)
                        Next
                        For i1 = BetSpot.PlaceLose4 To BetSpot.PlaceLose10
                            BetWinCheck(i1, WinBetTotal, ReturnedTotal)
                        Next
                        For i1 = BetSpot.PlaceWin4 To BetSpot.PlaceWin10
                            BetLoseCheck(i1, LoseDice)
                        Next
                        RollingData.ComeOutRoll = True
                    Case 4, 5, 6, 8, 9, 10
                        ' Point made: the line bets settle and the next roll is a come-out.
                        If RollingData.Point = RollingData.DiceTotal Then
                            RollingData.ComeOutRoll = True
                            BetWinCheck(BetSpot.PassLine, WinBetTotal, ReturnedTotal)
                            BetWinCheck(BetSpot.PassLineOdds, WinBetTotal, ReturnedTotal)
                            BetLoseCheck(BetSpot.DontPass, LoseDice)
                            BetLoseCheck(BetSpot.DontPassOdds, LoseDice)
                        End If
                        ' Offsets from the don't-come box: +24 come, +30 come odds, +6 don't-come
                        ' odds, +36 buy, +12 lay, +42 place-win, +18 place-lose. Example: a 9
                        ' gives i2 = 28 (DontCome9), so the other areas are 52, 58, 34, 64, 40, 70
                        ' and 46.
                        BetWinCheck(i2 + 24, WinBetTotal, ReturnedTotal)
                        BetWinCheck(i2 + 30, WinBetTotal, ReturnedTotal)
                        BetLoseCheck(i2, LoseDice)
                        BetLoseCheck(i2 + 6, LoseDice)
                        BetWinCheck(i2 + 36, WinBetTotal, ReturnedTotal)
                        BetLoseCheck(i2 + 12, LoseDice)
                        BetWinCheck(i2 + 42, WinBetTotal, ReturnedTotal)
                        BetLoseCheck(i2 + 18, LoseDice)
                End Select
            End If
            ' The field is a one-roll bet scored in both phases. It wins on 2, 3, 4, 9, 10, 11 and
            ' 12 and loses on 5, 6, 7 and 8. A 2 or 12 pays the stake times its setting, other
            ' winning totals pay even money, and the stake is returned on every win.
            If BetAreas(BetSpot.Field).Bet > 0 Then
                Select Case RollingData.DiceTotal
                    Case 2, 3, 4, 9, 10, 11, 12
                        With BetAreas(BetSpot.Field)
                            If RollingData.DiceTotal = 2 Then
                                WinBetValue = .Bet * MySettings.FieldAreaRoll2Pay
                            ElseIf RollingData.DiceTotal = 12 Then
                                WinBetValue = .Bet * MySettings.FieldAreaRoll12Pay
                            Else
                                WinBetValue = .Bet
                            End If
                            .State = BetAreaState.Show
                            .Chip.Index = ChipIndexWin
                            .Result = New String() {"Bet Win: $ " & WinBetValue.ToString("N2")}
                            WinBetTotal += WinBetValue
                            ReturnedTotal += .Bet
                        End With
                    Case Else
                        BetLoseCheck(BetSpot.Field, LoseDice)
                End Select
            End If
            ' Big 6 and Big 8 keep working until their number or a 7 appears. Any other total
            ' leaves the bet standing.
            If RollingData.DiceTotal = 6 Then
                BetWinCheck(BetSpot.Big6, WinBetTotal, ReturnedTotal)
            ElseIf RollingData.DiceTotal = 7 Then
                BetLoseCheck(BetSpot.Big6, LoseDice)
            ElseIf BetAreas(BetSpot.Big6).Bet > 0 Then
                BetArea_Enable(BetSpot.Big6, True)
            End If
            If RollingData.DiceTotal = 8 Then
                BetWinCheck(BetSpot.Big8, WinBetTotal, ReturnedTotal)
            ElseIf RollingData.DiceTotal = 7 Then
                BetLoseCheck(BetSpot.Big8, LoseDice)
            ElseIf BetAreas(BetSpot.Big8).Bet > 0 Then
                BetArea_Enable(BetSpot.Big8, True)
            End If
            ' Hardways lose on a 7 or on their number rolled with unequal faces, win on matching
            ' faces, and stand otherwise. An area's total is 4 plus twice its offset from
            ' Hardway4, so Hardway8 (14) gives 4 + 2 × 2 = 8.
            For i1 = BetSpot.Hardway4 To BetSpot.Hardway10
                If BetAreas(i1).Bet > 0 Then
                    If RollingData.DiceTotal = 7 Then
                        BetLoseCheck(i1, LoseDice)
                    ElseIf RollingData.DiceTotal = 4 + (i1 - BetSpot.Hardway4) * 2 Then
                        If tdDices(DiceIndexLeft).Index = tdDices(DiceIndexRight).Index Then
                            BetWinCheck(i1, WinBetTotal, ReturnedTotal)
                        Else
                            BetLoseCheck(i1, LoseDice)
                        End If
                    Else
                        BetArea_Enable(i1, True)
                    End If
                End If
            Next
            ' Horn, any-craps and any-seven bets are one-roll bets: each wins only on its totals
            ' and otherwise loses. BetLoseCheck does nothing when the area holds no bet.
            If RollingData.DiceTotal = 2 Then
                BetWinCheck(BetSpot.Horn2, WinBetTotal, ReturnedTotal)
            Else
                BetLoseCheck(BetSpot.Horn2, LoseDice)
            End If
            If RollingData.DiceTotal = 3 Then
                BetWinCheck(BetSpot.Horn3, WinBetTotal, ReturnedTotal)
            Else
                BetLoseCheck(BetSpot.Horn3, LoseDice)
            End If
            If RollingData.DiceTotal = 11 Then
                BetWinCheck(BetSpot.Horn11, WinBetTotal, ReturnedTotal)
            Else
                BetLoseCheck(BetSpot.Horn11, LoseDice)
            End If
            If RollingData.DiceTotal = 12 Then
                BetWinCheck(BetSpot.Horn12, WinBetTotal, ReturnedTotal)
            Else
                BetLoseCheck(BetSpot.Horn12, LoseDice)
            End If
            Select Case RollingData.DiceTotal
                Case 2, 3, 12
                    BetWinCheck(BetSpot.AnyCraps, WinBetTotal, ReturnedTotal)
                Case Else
                    BetLoseCheck(BetSpot.AnyCraps, LoseDice)
            End Select
            If RollingData.DiceTotal = 7 Then
                BetWinCheck(BetSpot.AnySevens, WinBetTotal, ReturnedTotal)
            Else
                BetLoseCheck(BetSpot.AnySevens, LoseDice)
            End If
            ' Stakes neither returned nor lost stay on the table: they are added to BetLocked,
            ' which also becomes the new BetTotal. Example: BetLocked 0 and BetTotal 30, with 10
            ' returned and 5 lost, leave both at 15.
            BetLocked += (BetTotal - ReturnedTotal - LoseDice)
            BetTotal = BetLocked
            ResultInfo = New String() {"Win: $" & WinBetTotal.ToString("N2"), "Lose: $" & LoseDice.ToString("N2")}
            ' The bank gets the winnings plus the returned stakes; lost stakes are not touched
            ' here.
            Bank += WinBetTotal + ReturnedTotal
        End Sub
        ''' <summary>
        ''' Scores one area as won when it holds a bet, adding its winnings and its stake to the two
        ''' totals. Areas with no bet are left as they are. For buy and lay bets the payout is cut
        ''' by 5% and a further 5% of the stake is taken off: $20 at Odds 2 gives 20 × 0.95 × 2 − 1
        ''' = 37.
        ''' </summary>
        Private Sub BetWinCheck(ByVal BetAreaIndex As Integer, ByRef WinBetTotal As Double, ByRef ReturnedTotal As Double)
            Dim WinBetValue As Double
            With BetAreas(BetAreaIndex)
                If .Bet > 0 Then
                    If (BetAreaIndex >= BetSpot.BuyBet4 AndAlso BetAreaIndex <= BetSpot.BuyBet10) OrElse _
                    (BetAreaIndex >= BetSpot.LayBet4 AndAlso BetAreaIndex <= BetSpot.LayBet10) Then
                        ' Buy and lay bets: the player pays commission
                        WinBetValue = .Bet * 0.95 * .Odds - .Bet * 0.05
                    Else
                        WinBetValue = .Bet * .Odds
                    End If
                    ' A winning stake is handed back to the bank along with the win.
                    ReturnedTotal += .Bet
                    .State = BetAreaState.Show
                    .Chip.Index = ChipIndexWin
                    WinBetTotal += WinBetValue
                    .Result = New String() {"Bet win: $ " & WinBetValue.ToString("N2")}
                End If
            End With
        End Sub
        ''' <summary>
        ''' Scores one area as lost when it holds a bet, adding the stake to the loss total. The
        ''' stake itself is not cleared here; NextRoll zeroes it because the state is Show.
        ''' </summary>
        Private Sub BetLoseCheck(ByVal BetAreaIndex As Integer, ByRef DiceLoseTotal As Double)
            With BetAreas(BetAreaIndex)
                If .Bet > 0 Then
                    .State = BetAreaState.Show
                    .Result = New String() {"Lose: $" & .Bet}
                    DiceLoseTotal += .Bet
                    .Chip.Index = ChipIndexLose
                End If
            End With
        End Sub
        ''' <summary>
        ''' Marks an area as still working: state Stand, Enabled as given, and a result line showing
        ''' the area text and its stake. Unlike the two check methods it acts whether or not a bet
        ''' is present, so callers test Bet first where that matters.
        ''' </summary>
        Private Sub BetArea_Enable(ByVal BetAreaIndex As Integer, ByVal value As Boolean)
            With BetAreas(BetAreaIndex)
                .State = BetAreaState.Stand
                .Enabled = value
                .Result = New String() {BetAreas(BetAreaIndex).Text & " ($" & .Bet & ")"}
            End With
        End Sub
        ''' <summary>
        ''' Opens pass line odds, capped at the pass line bet times BetFreeOddsMaxMultiple. The odds
        ''' pair follows RollingData.DiceTotal; totals outside 4, 5, 6, 8, 9 and 10 leave the pair
        ''' unchanged.
        ''' </summary>
        Private Sub BetAreas_EnablePassLineOdds()
            With BetAreas(BetSpot.PassLineOdds)
                .Enabled = True
                .BetMax = Convert.ToInt32(BetAreas(BetSpot.PassLine).Bet * MySettings.BetFreeOddsMaxMultiple)
                Select Case RollingData.DiceTotal
                    Case 4, 10
                        .SetOdds(New Integer() {2, 1})
                    Case 5, 9
                        .SetOdds(New Integer() {3, 2})
                    Case 6, 8
                        .SetOdds(New Integer() {6, 5})
                End Select
            End With
        End Sub
        ''' <summary>
        ''' Starts a roll. It shows the phase message, hides the settled dice and puts the rolling
        ''' dice on frames 0 and 1 at their first waypoints. It then plays the sound and enables the
        ''' timer, which carries the roll on in tmrDiceRoll_Tick.
        ''' </summary>
        Private Sub DisplayRollingInfo()
            If RollingData.ComeOutRoll Then
                Info("They Are Coming Out")
                VoicePlay("vTheyAreComingOut", True)
            Else
                Info("Rolling for the " & RollingData.Point)
            End If

            tdDices(DiceIndexLeft).Visible = False
            tdDices(DiceIndexRight).Visible = False

            tdDices(DiceIndexRollLeft).Index = 0
            tdDices(DiceIndexRollLeft).Location = DiceRollLeftPoints(0)
            tdDices(DiceIndexRollLeft).Visible = True

            tdDices(DiceIndexRollRight).Index = 1
            tdDices(DiceIndexRollRight).Location = DiceRollRightPoints(0)
            tdDices(DiceIndexRollRight).Visible = True

            RollSound.Play()
            tmrDiceRoll.Enabled = True
        End Sub
        ''' <summary>
        ''' Prepares the table after a roll has been scored. The phase layout runs first.
        ''' DisplayComeDice then moves a come or don't-come bet onto the rolled number and enables
        ''' its odds box, which the come-out layout would otherwise leave disabled. Last, every Show
        ''' area has its stake zeroed and its state reset.
        ''' </summary>
        Private Sub NextRoll()
            If RollingData.ComeOutRoll Then
                BetAreas_SetComeOutRoll()
                DisplayPointDice()
            Else
                BetAreas_SetPointRoll()
            End If
            DisplayComeDice()
            ' Only Show areas are cleared, so Stand bets stay on the table into the next roll.
            For i As Integer = 0 To BetAreas.Length - 1
                If BetAreas(i).State = BetAreaState.Show Then
                    If BetAreas(i).Bet > 0 Then
                        BetAreas(i).Bet = 0
                    End If
                    BetAreas(i).State = BetAreaState.None
                End If
            Next
        End Sub
        ''' <summary>
        ''' Come-out layout. The line bets are opened; line odds and the come areas are closed, and
        ''' don't-pass odds are hidden. The come and don't-come number boxes are disabled and hidden
        ''' only when empty, so bets already on numbers stay visible.
        ''' </summary>
        Private Sub BetAreas_SetComeOutRoll()
            RollingData.ComeOutRoll = True
            BetAreas(BetSpot.PassLine).Enabled = True
            BetAreas(BetSpot.DontPass).Enabled = True
            BetAreas(BetSpot.PassLineOdds).Enabled = False
            BetAreas(BetSpot.DontPassOdds).Enabled = False
            BetAreas(BetSpot.DontPassOdds).Visible = False
            BetAreas(BetSpot.Come).Enabled = False
            BetAreas(BetSpot.DontCome).Enabled = False
            For i As Integer = BetSpot.DontCome4 To BetSpot.DontComeOdds10
                BetAreas(i).Enabled = False
                If BetAreas(i).Bet = 0 Then
                    BetAreas(i).Visible = False
                End If
            Next
            For i2 As Integer = BetSpot.Come4 To BetSpot.ComeOdds10
                BetAreas(i2).Enabled = False
                If BetAreas(i2).Bet = 0 Then
                    BetAreas(i2).Visible = False
                End If
            Next
        End Sub
        ''' <summary>
        ''' Point-roll layout: come and don't-come are opened, and the pass line is closed unless
        ''' PutBet is set.
        ''' </summary>
        Private Sub BetAreas_SetPointRoll()
            BetAreas(BetSpot.Come).Enabled = True
            BetAreas(BetSpot.DontCome).Enabled = True
            If Not MySettings.PutBet Then
                BetAreas(BetSpot.PassLine).Enabled = False
            End If
        End Sub
        ''' <summary>
        ''' Places the point marker: frame 0 at the off position during the come-out, otherwise
        ''' frame 1 over the rolled number. Example: a 9 puts it at x = 4 × 26 + 29 = 133.
        ''' </summary>
        Private Sub DisplayPointDice()
            If RollingData.ComeOutRoll Then
                tdDices(DiceIndexPoint).Index = 0
                tdDices(DiceIndexPoint).Location = New Point(203, 6)
            Else
                tdDices(DiceIndexPoint).Index = 1
                tdDices(DiceIndexPoint).Location = New Point(Get_DiceIndexNumber() * 26 + 29, 6)
            End If
        End Sub
        ''' <summary>
        ''' Moves a Come or DontCome stake left standing on a number roll into that number's box.
        ''' For a Come bet, i is Come4 plus the number index; for a DontCome bet, i drops by 24 to
        ''' the matching don't-come box. In both cases the odds box is i + 6. Example: a 5 uses
        ''' Come5 (49) with odds 55, and DontCome5 (25) with odds 31.
        ''' </summary>
        Private Sub DisplayComeDice()
            Dim i As Integer
            Select Case RollingData.DiceTotal
                ' Totals that settle Come and DontCome outright move nothing.
                Case 2, 3, 7, 11, 12
                Case Else
                    i = BetSpot.Come4 + Get_DiceIndexNumber()
                    If BetAreas(BetSpot.Come).Bet > 0 Then
                        With BetAreas(i)
                            .Bet = BetAreas(BetSpot.Come).Bet
                            .State = BetAreaState.Stand
                            .Result = BetAreas(BetSpot.Come).Result
                            .Visible = True
                            ' The box gets its own new chip sprite at its own layer and location
                            ' instead of sharing the come area's chip.
                            .Chip = New Sprite(TableChips, 4, .ChipLayer, Me)
                            .Chip.Location = .ChipLocation
                            BetAreas(i + 6).BetMax = Convert.ToInt32(.Bet * MySettings.BetFreeOddsMaxMultiple)
                            BetAreas(i + 6).Enabled = True
                            BetAreas(i + 6).Visible = True
                        End With
                        BetAreas(BetSpot.Come).Bet = 0
                        BetAreas(BetSpot.Come).State = BetAreaState.None
                        BetAreas(i + 6).Enabled = True
                        BetAreas(i + 6).Visible = True
                    End If
                    If BetAreas(BetSpot.DontCome).Bet > 0 Then
                        ' i is set from the rolled number before either branch, so this works
                        ' whether or not the Come branch ran.
                        i -= 24
                        With BetAreas(i)
                            .Bet = BetAreas(BetSpot.DontCome).Bet
                            .State = BetAreaState.Stand
                            .Result = BetAreas(BetSpot.DontCome).Result
                            .Visible = True
                            .Chip = New Sprite(TableChips, 4, .ChipLayer, Me)
                            .Chip.Location = .ChipLocation
                        End With
                        BetAreas(i + 6).BetMax = Convert.ToInt32(BetAreas(i).Bet * MySettings.BetFreeOddsMaxMultiple)
                        BetAreas(i + 6).Enabled = True
                        BetAreas(i + 6).Visible = True
                        BetAreas(BetSpot.DontCome).Bet = 0
                        BetAreas(BetSpot.DontCome).State = BetAreaState.None
                        BetAreas(i + 6).Enabled = True
                        BetAreas(i + 6).Visible = True
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' Builds BetAreas from layout text, one area per line-feed-separated line, so a line's
        ''' position is its BetSpot index. Fields are split on '|'. A five-field line gives an area
        ''' with only a click rectangle; any other line needs at least ten fields. Width and height
        ''' get 1 added, so a stored 9 becomes 10 pixels. The text must not end with a line feed, or
        ''' the empty last line's field lookups throw.
        ''' </summary>
        Private Sub LoadData(ByVal data As String)
            Dim AreaLine() As String
            Dim TmpBetArea As BetArea
            ReDim BetAreas(data.Split(ControlChars.Lf).Length - 1)
            For i As Integer = 0 To data.Split(ControlChars.Lf).Length - 1
                AreaLine = data.Split(ControlChars.Lf)(i).Split("|"c)

                If AreaLine.Length = 5 Then
                    Dim clickArea As New Rectangle(Integer.Parse(AreaLine(1)), Integer.Parse(AreaLine(2)), Integer.Parse(AreaLine(3)) + 1, Integer.Parse(AreaLine(4)) + 1)
                    TmpBetArea = New TableGame.BetArea(clickArea)
                Else

                    Dim clickArea As New Rectangle(Integer.Parse(AreaLine(1)), Integer.Parse(AreaLine(2)), Integer.Parse(AreaLine(3)) + 1, Integer.Parse(AreaLine(4)) + 1)
                    Dim location As New Point(Integer.Parse(AreaLine(5)), Integer.Parse(AreaLine(6)))
                    TmpBetArea = New TableGame.BetArea(clickArea, location, _
                                                         AreaLine(0), _
                                                         New Integer() {Integer.Parse(AreaLine(7)), Integer.Parse(AreaLine(8))}, _
                                                         Integer.Parse(AreaLine(9)))

                    If TmpBetArea(0) <> 0 Then
                        TmpBetArea.BetMin = 1
                        ' The cap is WinLimit divided by the area's odds, rounded down: WinLimit
                        ' 1000 and Odds 30 give 33.
                        TmpBetArea.BetMax = CInt(Math.Floor(WinLimit / TmpBetArea.Odds))
                    End If
                    ' Minimums by index: both free-odds blocks use BetFreeOddsMin, Hardway4
                    ' through AnySevens (12 to 23) use BetPropositionMin, and other full lines use
                    ' BetTotalMin. Every branch sets BetMin, so this chain decides the final
                    ' minimum.
                    If i >= BetSpot.DontComeOdds4 AndAlso i <= BetSpot.DontComeOdds10 Then
                        TmpBetArea.BetMin = MySettings.BetFreeOddsMin
                    ElseIf i >= BetSpot.ComeOdds4 AndAlso i <= BetSpot.ComeOdds10 Then
                        TmpBetArea.BetMin = MySettings.BetFreeOddsMin
                    ElseIf i >= BetSpot.Hardway4 AndAlso i <= BetSpot.AnySevens Then
                        TmpBetArea.BetMin = MySettings.BetPropositionMin
                    Else
                        TmpBetArea.BetMin = MySettings.BetTotalMin
                    End If
                End If
                BetAreas(i) = TmpBetArea
            Next
        End Sub

        ''' <summary>
        ''' Clicks on buy or lay areas are handled by the base class with a different chip strip,
        ''' and the previous strip is put back afterwards. For any other area oldTableChips stays
        ''' Nothing, so no swap happens.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
            Dim oldTableChips As Bitmap
            If ClickedBetAreaIndex >= BetSpot.BuyBet4 AndAlso ClickedBetAreaIndex <= BetSpot.BuyBet10 Then
                oldTableChips = TableChips
                TableChips = imgTmpChips(5)
            ElseIf ClickedBetAreaIndex >= BetSpot.LayBet4 AndAlso ClickedBetAreaIndex <= BetSpot.LayBet10 Then
                oldTableChips = TableChips
                TableChips = imgTmpChips(4)
            End If
            MyBase.OnMouseUp(e)
            If oldTableChips IsNot Nothing Then
                TableChips = oldTableChips
            End If
        End Sub
        ''' <summary>
        ''' Maps a number to its place within each six-area block: 4→0, 5→1, 6→2, 8→3, 9→4, 10→5.
        ''' Other totals assign nothing, so the Integer default 0 comes back. Callers use the result
        ''' only for these numbers or where it goes unused.
        ''' </summary>
        Private Function Get_DiceIndexNumber() As Integer
            Select Case RollingData.DiceTotal
                Case 4
                    Get_DiceIndexNumber = 0
                Case 5
                    Get_DiceIndexNumber = 1
                Case 6
                    Get_DiceIndexNumber = 2
                Case 8
                    Get_DiceIndexNumber = 3
                Case 9
                    Get_DiceIndexNumber = 4
                Case 10
                    Get_DiceIndexNumber = 5
            End Select
        End Function


        ''' <summary>
        ''' Until the count reaches DiceRollTmrTimeMax, each tick advances both rolling dice one
        ''' frame and one waypoint. The tick after the last step stops the timer, hides the rolling
        ''' dice, settles the real dice and scores the roll.
        ''' </summary>
        Private Sub tmrDiceRoll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrDiceRoll.Tick
            If tmrRollDiceCount = DiceRollTmrTimeMax Then
                tmrDiceRoll.Enabled = False
                tmrRollDiceCount = 0
                tdDices(DiceIndexRollLeft).Visible = False
                tdDices(DiceIndexRollRight).Visible = False
                If Global.BRARETEC.Settings.FeatureBits <> 268 Then
                    RandomDiceMotion(0) = New Random(1)
                    RandomDiceMotion(1) = New Random(1)
                End If

                ' Faces are Index values 0 to 5. The left die lands 110 to 120 pixels across and
                ' 204 to 209 down; the right die lands 156 to 166 across.
                tdDices(DiceIndexLeft).Index = RandomDiceMotion(0).Next(0, 6)
                tdDices(DiceIndexLeft).Location = New Point(110 + RandomDiceMotion(0).Next(0, 11), 204 + RandomDiceMotion(0).Next(0, 6))
                tdDices(DiceIndexLeft).Visible = True
                tdDices(DiceIndexRight).Index = RandomDiceMotion(1).Next(0, 6)
                tdDices(DiceIndexRight).Location = New Point(156 + RandomDiceMotion(0).Next(0, 11), 204 + RandomDiceMotion(0).Next(0, 6))
                tdDices(DiceIndexRight).Visible = True

                ' Adding 2 turns the two 0-based faces into a total of 2 to 12: Index 2 and 4 (a 3
                ' and a 5) give 8.
                RollingData.DiceTotal = tdDices(DiceIndexLeft).Index + tdDices(DiceIndexRight).Index + 2
                VoicePlay("v" & RollingData.DiceTotal, False)
                ' Scoring must follow setting DiceTotal and must precede DisplayWinners, which
                ' shows its results.
                CheckForWinners()
                DisplayWinners()
            Else
                ' Frames and waypoints advance together. The count is at most DiceRollTmrTimeMax
                ' here, which is the last waypoint read.
                tmrRollDiceCount += 1
                tdDices(DiceIndexRollLeft).Index += 1
                tdDices(DiceIndexRollLeft).Location = DiceRollLeftPoints(tmrRollDiceCount)
                tdDices(DiceIndexRollRight).Index += 1
                tdDices(DiceIndexRollRight).Location = DiceRollRightPoints(tmrRollDiceCount)
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Stopped first, so a roll under way cannot draw on the disposed layers.
            tmrDiceRoll.Dispose()
            Dim ChipImage As Bitmap
            For Each ChipImage In imgTmpChips
                ChipImage = Nothing
            Next
            Dim FormControl As Control
            For Each FormControl In Controls
                FormControl.Dispose()
                FormControl = Nothing
            Next
            MyBase.Dispose(disposing)
        End Sub
        ''' <summary>
        ''' A craps roll has no extra precondition, so the base class always gets true.
        ''' </summary>
        Protected Overrides Function PreRollCheckPassed() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' R rolls and N starts a new game, each only while its button is visible, so a shortcut
        ''' cannot fire an action the screen does not offer.
        ''' </summary>
        Public Overrides Sub ShortCutKey(ByVal key As Keys)
            Select Case key
                Case Keys.R
                    If BtnRoll.Visible Then
                        BtnRoll_Click(Nothing, Nothing)
                    End If
                Case Keys.N
                    If BtnNewGame.Visible Then
                        BtnNewGame_Click(Nothing, Nothing)
                    End If
            End Select
        End Sub
    End Class
End Namespace
