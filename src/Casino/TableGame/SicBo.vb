' Runs a Sic Bo table with three dice on top of the TableGame base. LoadData builds the bet areas
' from SicBo.dat. A roll click saves the bets for rebetting and starts a timer that shows random
' faces; on the fourth throw it records the result and calls CheckForWinners. CheckForWinners
' counts faces and marks winning areas through ShowWinningSpots, which sums payouts and returned
' stakes for the bank. A new-game click clears the marked areas.
Namespace Casino.TableGame
    Public NotInheritable Class SicBo
        Inherits TableGame

#Region " Member Variables "
        Private WithEvents m_tmrRoll As Timer

        Private Const fMsgBoxTextMarginX As Integer = 1
        Private Const fMsgBoxTextMarginY As Integer = 1
        ''' <summary>
        ''' The roll settles when m_iTickCount exceeds this, so the dice show 4 throws, counting the
        ''' one drawn on the click.
        ''' </summary>
        Private Const TICKS_BEFORE_STOPPED As Integer = 3

        Private m_iTicksToWait As Integer
        Private m_Dice() As Sprite
        ''' <summary>
        ''' One generator per die, indexed like m_Dice.
        ''' </summary>
        Private m_Randoms() As Random
        Private m_oResults As ResultHistoryPanel
        Private m_oSettings As Settings
        Private m_sndRoll As SoundEffect
        ''' <summary>
        ''' Valid only during CheckForWinners, which creates and disposes it around the
        ''' ShowWinningSpots calls.
        ''' </summary>
        Private m_brshFill As SolidBrush
        ''' <summary>
        ''' m_fWins sums Bet × Odds and m_fReturned sums stakes over winning areas for one round.
        ''' </summary>
        Private m_fWins As Double
        Private m_fReturned As Double
        Private m_iTickCount As Integer
#End Region

        ''' <summary>
        ''' Lays out the 50 areas of SicBo.dat, the three dice and the results panel; the roll
        ''' button rolls and the new button clears the settled areas.
        ''' </summary>
        Public Sub New(ByVal settings As Settings)
            MyBase.New(3)

            Me.Text = "Sic Bo"
            Me.m_oSettings = settings
            Me.BetTotalMin = settings.BetTotalMin
            Me.BetTotalMax = settings.BetTotalMax
            Me.WinLimit = settings.WinLimit
            Me.TableChips = CType(RM.GetObject("ChipSmall.png"), Bitmap)
            Me.TableChipGray = CType(RM.GetObject("ChipSmallGray.png"), Bitmap)
            Me.Background = CType(RM.GetObject("SicBoTable.png"), Bitmap)

            Dim dice As Bitmap = CType(RM.GetObject("Dice.png"), Bitmap)
            ReDim Me.m_Dice(2)
            ReDim Me.m_Randoms(2)
            For i As Integer = 0 To 2
                Me.m_Dice(i) = New Sprite(dice, 6, 2, Me)
                Me.m_Dice(i).Location = New Point(96 + 20 * i, 170)
                Me.m_Randoms(i) = New Random()
            Next

            Me.m_oResults = New ResultHistoryPanel(Me, New Rectangle(4, 130, 60, 90), 1)
            Me.m_oResults.TotalLines = 8
            Me.m_oResults.TextFont = New Font("Tahoma", 8, FontStyle.Regular)

            Me.m_tmrRoll = New Timer()
            Me.m_tmrRoll.Interval = 100
            Me.m_iTicksToWait = TICKS_BEFORE_STOPPED
            Me.m_sndRoll = New SoundEffect("SicBoDice.wav")

            ' LoadData reads m_oSettings and WinLimit, so it must run after they are set above.
            Me.LoadData(CType(RM.GetObject("SicBo.dat"), String))
            AddHandler Me.ButtonRoll_Clicked, AddressOf BtnRoll_ClickEvent
            AddHandler Me.ButtonNew_Clicked, AddressOf RemoveOldBets

            Me.Draw()
            Me.Info("Place your bets")
        End Sub

        ''' <summary>
        ''' Records each staked area's index and amount before rolling, so a rebet repeats this
        ''' round. The first tick runs at once so the dice change on the click itself.
        ''' </summary>
        Private Sub BtnRoll_ClickEvent()
            Me.ReBet.Clear()
            For i As Integer = 0 To Me.BetAreas.Length - 1
                If Me.BetAreas(i).Bet > 0 Then
                    Me.ReBet.Add(i, Me.BetAreas(i).Bet)
                End If
            Next

            If (FeatureBits <> 268) Then
                For i As Integer = 0 To 2
                    Me.m_Randoms(i) = New Random(1 + i)
                Next
            End If

            Me.m_tmrRoll.Enabled = True
            Me.m_tmrRoll_Tick(Nothing, Nothing)

            Me.m_sndRoll.Play()
        End Sub

        ''' <summary>
        ''' A triple wins its triple area, a double area, any-triple and its single-face area, and
        ''' it skips Small, Big, totals and pairs. Single-face areas pay once per face shown,
        ''' whatever the count.
        ''' </summary>
        Protected Overrides Sub CheckForWinners()
            m_fWins = 0
            m_fReturned = 0

            m_brshFill = New SolidBrush(Color.White)
            Dim iHits(5) As Integer
            For r As Integer = 0 To 2
                ' Sprite index is face minus one, so iHits(0) counts ones.
                iHits(Me.m_Dice(r).Index) += 1
            Next

            'Triple 1|2|3|4|5|6
            Dim fTriplets As Boolean = False
            Dim j As Integer
            ' Triple area for each face: face 1 is area 6, face 4 is area 10.
            Dim trips() As Integer = {6, 5, 4, 10, 9, 8}
            For i = 0 To 5
                If iHits(i) = 3 Then
                    fTriplets = True
                    j = trips(i)
                    Me.BetAreas(j).State = BetAreaState.Show
                    ShowWinningSpots(j)

                    Exit For
                End If
            Next

            'Double 1|2|3|4|5|6
            Dim doubles() As Integer = {1, 2, 3, 11, 12, 13}
            ' With three dice only one face can show twice, so Exit For skips nothing.
            For i = 0 To 5
                If iHits(i) >= 2 Then
                    j = doubles(i)
                    Me.BetAreas(j).State = BetAreaState.Show
                    ShowWinningSpots(j)
                    Exit For
                End If
            Next

            If fTriplets Then
                'Any triple
                j = 7
                Me.BetAreas(j).State = BetAreaState.Show
                ShowWinningSpots(j)

            Else
                'Total 
                j = 0
                Dim total As Integer = Me.m_Dice(0).Index + 1 + Me.m_Dice(1).Index + 1 + Me.m_Dice(2).Index + 1
                If total <= 10 Then

                    'Small
                    Me.BetAreas(j).State = BetAreaState.Show
                    ShowWinningSpots(j)

                End If

                If total > 10 Then

                    'Big
                    j = 14
                    Me.BetAreas(j).State = BetAreaState.Show
                    ShowWinningSpots(j)

                End If

                'Total 4-16
                j = total + 11
                ' Total areas start at 15 for a total of 4; for example, a total of 9 wins area
                ' 20.
                Me.BetAreas(j).State = BetAreaState.Show
                ShowWinningSpots(j)

                'Two number combos
                j = 29
                ' j advances for every one of the 15 face pairs, so each pair has a fixed area:
                ' faces 1 and 2 are area 29, 1 and 3 are area 30, and 5 and 6 are area 43.
                For i As Integer = 0 To 4
                    For n As Integer = i + 1 To 5
                        If iHits(i) > 0 AndAlso iHits(n) > 0 Then
                            Me.BetAreas(j).State = BetAreaState.Show
                            ShowWinningSpots(j)
                        End If
                        j += 1
                    Next
                Next

            End If

            ' Areas 44 to 49 are faces 1 to 6.
            For i As Integer = 0 To 5
                If iHits(i) > 0 Then

                    'Check for the correct bet area
                    j = i + 44
                    Me.BetAreas(j).State = BetAreaState.Show
                    ShowWinningSpots(j)

                End If
            Next

            ' m_fReturned holds the stakes on winning areas, so BetTotal minus it is the stake lost on
            ' losing areas.
            Me.ResultInfo = New String() {"Win: $" & m_fWins.ToString("N0"), "Lose: $" & (Me.BetTotal - m_fReturned).ToString("N0")}

            m_brshFill.Dispose()

            ' For example, 10 staked on a winning area with Odds 8 adds 80 + 10 = 90.
            Me.Bank += (m_fWins + m_fReturned)
        End Sub

        ''' <summary>
        ''' Marks area i and paints it white even with no bet, so RemoveOldBets later clears every
        ''' marked area. With a bet, it adds Bet × Odds to m_fWins and the stake to m_fReturned.
        ''' </summary>
        Private Sub ShowWinningSpots(ByVal i As Integer)
            Dim j As Integer

            With Me.BetAreas(i)
                If .Bet > 0 Then
                    j = .Bet * .Odds
                    .Chip.Index = 2

                    m_fWins += j
                    m_fReturned += .Bet

                    .Result = New String() {"Bet win: $" & j.ToString("N0")}
                End If

                .State = BetAreaState.Show
                Me.Table.FillRectangle(m_brshFill, .Bounds)
                Me.Draw(.Bounds)
            End With
        End Sub

        ''' <summary>
        ''' Each tick draws new faces; the faces drawn on the settling tick are the result. Update
        ''' repaints them before the result is worked out.
        ''' </summary>
        Private Sub m_tmrRoll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tmrRoll.Tick
            'Roll
            For i As Integer = 0 To 2
                Me.m_Dice(i).Index = Me.m_Randoms(i).Next(0, 6)
            Next

            m_iTickCount += 1

            If m_iTickCount > m_iTicksToWait Then
                Me.Update()
                Me.m_tmrRoll.Enabled = False
                Me.ShowResult(Me.m_Dice(0).Index + 1, _
                Me.m_Dice(1).Index + 1, Me.m_Dice(2).Index + 1)
                Me.CheckForWinners()

                Me.DisplayWinners()
                m_iTickCount = 0
            End If
        End Sub

        ''' <summary>
        ''' Adds a line such as "256 13" for dice 2, 5 and 6, yellow for totals of 10 or less and
        ''' red otherwise.
        ''' </summary>
        Private Sub ShowResult(ByVal iDice1 As Integer, ByVal iDice2 As Integer, _
            ByVal iDice3 As Integer)

            Dim msg = iDice1.ToString + iDice2.ToString + iDice3.ToString
            Dim clr As Color
            Dim Total As Integer = iDice1 + iDice2 + iDice3
            If Total < 11 Then
                clr = Color.Yellow
            Else
                clr = Color.Red
            End If

            msg += " " + Total.ToString

            Me.m_oResults.Add(msg, clr, HorizontalAlignment.Center)
        End Sub

        ''' <summary>
        ''' Zeroes the stakes on areas marked last round, which CheckForWinners already settled,
        ''' then repaints each with MAGENTA_BRUSH and redraws it.
        ''' </summary>
        Private Sub RemoveOldBets()
            For i As Integer = 0 To Me.BetAreas.Length - 1
                If Me.BetAreas(i).State = BetAreaState.Show Then
                    If Me.BetAreas(i).Bet > 0 Then
                        Me.BetAreas(i).Bet = 0
                    End If

                    Me.BetAreas(i).State = BetAreaState.None

                    Me.Table.FillRectangle([Const].MAGENTA_BRUSH, Me.BetAreas(i).Bounds)
                    Me.Draw(Me.BetAreas(i).Bounds())
                End If
            Next
        End Sub

        ''' <summary>
        ''' Rows are split on line feeds and fields on pipes. Field 0 is passed through as given,
        ''' fields 1 to 4 give x, y, width and height (width and height plus one), fields 5 and 6
        ''' give a point, and field 7 starts the integer pair. Any row, including the last, with
        ''' fewer than eight numeric fields throws.
        ''' </summary>
        Protected Sub LoadData(ByVal data As String)
            Dim i As Integer

            Dim arrBets() As BetArea
            Dim rows() As String = data.Split(ControlChars.Lf)
            ReDim arrBets(rows.Length - 1)

            Dim vals(6) As String
            For i = 0 To rows.Length - 1
                vals = rows(i).Split("|"c)
                arrBets(i) = New BetArea(New Rectangle(Int32.Parse(vals(1)), Int32.Parse(vals(2)), Int32.Parse(vals(3)) + 1, Int32.Parse(vals(4)) + 1), _
                    New Point(Int32.Parse(vals(5)), Int32.Parse(vals(6))), vals(0), New Integer() {Int32.Parse(vals(7)), 1}, 3)
                arrBets(i).BetMin = Me.m_oSettings.BetTotalMin
                ' Keeps each area's payout within WinLimit: with WinLimit 10000 and Odds 8, the
                ' cap is 1250.
                arrBets(i).BetMax = Math.Floor(Me.WinLimit / arrBets(i).Odds)
            Next

            Me.BetAreas = arrBets
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Stopped first, so a roll under way cannot draw on the disposed layers.
            Me.m_tmrRoll.Dispose()
            Me.m_oResults.Dispose()
            For Each ctl As Control In Me.Controls
                ctl.Dispose()
                ctl = Nothing
            Next
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' R rolls when the roll button shows, or else rebets. N and C act only when their buttons
        ''' are visible, so a key does only what a click could.
        ''' </summary>
        Public Overrides Sub ShortCutKey(ByVal key As System.Windows.Forms.Keys)
            Select Case key
                Case Keys.R
                    If Me.BtnRoll.Visible Then
                        BtnRoll_Click(Nothing, Nothing)
                    ElseIf Me.BtnRebet.Visible Then
                        BtnRebet_Click(Nothing, Nothing)
                    End If
                Case Keys.N
                    If Me.BtnNewGame.Visible Then
                        BtnNewGame_Click(Nothing, Nothing)
                    End If
                Case Keys.C
                    If Me.BtnClearBets.Visible Then
                        BtnClearBets_Click(Nothing, Nothing)
                    End If
            End Select
        End Sub

        Public Enum TableType
            HighOdds
            LowOdds
        End Enum

        ''' <summary>
        ''' Gives Sic Bo its own Settings type; the tier passes straight to the base constructor.
        ''' </summary>
        Public NotInheritable Class Settings
            Inherits BRARETEC.Casino.TableGame.Settings

            Public Sub New(ByVal limit As Byte)
                MyBase.New(limit)
            End Sub

        End Class

    End Class
End Namespace
