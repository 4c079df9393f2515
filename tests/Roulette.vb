Imports BRARETEC.Casino
Imports BRARETEC.Casino.TableGame

''' <summary>
''' The two roulette tables from the main window. Every spin lands on 9 while FeatureBits is
''' unset; where a test needs another number it sets the wheel's number while the ball runs.
''' </summary>
Public Class RouletteTests

    ''' <summary>
    ''' Spins and waits for the result; number, when given, is where the ball stops.
    ''' </summary>
    Private Shared Sub Spin(ByVal game As Game, Optional ByVal number As Integer = -1)
        game.ShortCutKey(Keys.S)
        If number >= 0 Then
            Dim wheel As Object = Member(game, "m_wheel")
            wheel.GetType().GetField("m_iNumber", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(wheel, number)
        End If
        AwaitResult(game)
    End Sub

    Private Shared Function Dialog(Of T As Control)(ByVal game As Game) As T
        Return game.Controls.OfType(Of T)().Single()
    End Function

    Private Shared Sub Tap(ByVal dialog As Control, ByVal text As String)
        Foundation.Tap(dialog.Controls.OfType(Of CGButton)().Single(Function(b) b.Text = text))
    End Sub

    <Fact>
    Public Sub AmericanRoulettePaysTheAreasOfTheNumber()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("American Roulette", 0)
            Bet(game, "9", "Red", "Black", "1st 12", "Column 3")
            Assert.Equal(9975.0, game.Bank)

            Spin(game)
            Assert.Equal("9", Member(Member(game, "m_resultBox"), "m_NumberText"))
            Assert.Equal(9975.0 + 180 + 10 + 15 + 15, game.Bank)

            ' New, Rebet and Clear bets.
            game.ShortCutKey(Keys.N)
            Assert.Equal(0, Area(game, "Black").Bet)
            game.ShortCutKey(Keys.R)
            Assert.Equal(10195.0 - 25, game.Bank)
            game.ShortCutKey(Keys.C)
            Assert.Equal(10195.0, game.Bank)
            Assert.Equal(0, Area(game, "9").Bet)
        End Using
    End Sub

    <Fact>
    Public Sub AmericanSurrenderReturnsHalfOfEvenMoneyOnZeroAndDoubleZero()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("American Roulette", 0)
            Bet(game, "Red", "Red", "Odd", "Odd")
            Spin(game, 0)
            Assert.Equal(9990.0, game.Bank)
            game.ShortCutKey(Keys.N)
            game.ShortCutKey(Keys.R)
            Spin(game, 37)
            Assert.Equal(9980.0, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub EuropeanCallBetsAndTheInsideMinimum()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("European Roulette", 0)

            ' Voisins du zero: nine $5 chips, two each on the 0-2-3 trio and the 25-29 corner.
            game.ShortCutKey(Keys.A)
            Dim announce As Control = Dialog(Of Casino.Roulette.AnnounceBetDialog)(game)
            Assert.Equal(4, announce.Controls.OfType(Of ListBox)().Single().Items.Count)
            ' Nine chips share the $1,000 maximum: $111 a chip at most.
            Assert.Equal(111D, CType(Member(announce, "BetInput"), NumericUpDown).Maximum)
            Tap(announce, "OK")
            Assert.Equal(9955.0, game.Bank)
            Assert.Equal(10, Area(game, "Trio 0, 2, 3").Bet)
            Assert.Equal(10, Area(game, "Corner 25, 26, 28, 29").Bet)
            Assert.Equal(5, Area(game, "Split 4, 7").Bet)

            ' Cancel places nothing.
            game.ShortCutKey(Keys.A)
            Tap(Dialog(Of Casino.Roulette.AnnounceBetDialog)(game), "Cancel")
            Assert.Equal(9955.0, game.Bank)

            ' A number and its neighbours on the wheel: 0 between 32 and 26.
            game.ShortCutKey(Keys.N)
            Tap(Dialog(Of Casino.Roulette.NeighbourBetDialog)(game), "OK")
            Assert.Equal(9940.0, game.Bank)
            Assert.Equal(5, Area(game, "32").Bet)
            Assert.Equal(5, Area(game, "26").Bet)

            ' $3 inside is under the $5 minimum: the message box says so and the wheel waits.
            game.ShortCutKey(Keys.C)
            game.ShortCutKey(Keys.N)
            Dim neighbours As Control = Dialog(Of Casino.Roulette.NeighbourBetDialog)(game)
            CType(Member(neighbours, "BetAmount"), NumericUpDown).Value = 1
            Assert.Equal("$3", CType(Member(neighbours, "m_tbxTotal"), TextBox).Text)
            Tap(neighbours, "OK")
            game.ShortCutKey(Keys.S)
            Assert.True(Dialog(Of Casino.MsgBox)(game).Visible)
            Assert.True(CType(Member(game, "BtnRoll"), Control).Visible)
        End Using
    End Sub

    <Fact>
    Public Sub EveryAreaKindIsPaidOnceForTheNumbersItCovers()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("American Roulette", 0)
            Dim covering() As String = {"2", "Split 2, 3", "Street 1, 2, 3", "Corner 1, 2, 4, 5", "Five 0, 00, 1, 2, 3", "Line 1-6", "1st 12", "Column 2", "1-18", "Even", "Black"}
            Dim others() As String = {"3", "Split 5, 6", "Street 4, 5, 6", "Corner 4, 5, 7, 8", "Line 7-12", "2nd 12", "Column 1", "19-36", "Odd", "Red"}
            Bet(game, covering)
            Bet(game, others)
            Dim staked As Double = 5 * (covering.Length + others.Length)

            ' On 2: each covering area pays its odds once and returns its stake.
            Spin(game, 2)
            Dim wins As Double = 5 * (35 + 17 + 11 + 8 + 6 + 5 + 2 + 2 + 1 + 1 + 1) + 5 * covering.Length
            Assert.Equal(10000 - staked + wins, game.Bank)

            ' On 0 and 00 the five-number area pays, the even-money bets surrender half, the
            ' rest lose.
            For Each zero As Integer In {0, 37}
                Dim before As Double = game.Bank
                game.ShortCutKey(Keys.N)
                game.ShortCutKey(Keys.R)
                Spin(game, zero)
                Assert.Equal(before - staked + 5 * 6 + 5 + 6 * 2.5, game.Bank)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EnPrisonHoldsEvenMoneyBetsOnZero()
        Using window As frmMain = MainWindow()
            Dim settings As New Roulette.Settings(0, Roulette.Type.European)
            settings.SpecialRule = Roulette.SpecialRule.EnPrison
            Dim game As New Roulette(settings)
            window.HostGame(game)

            ' Zero: the $10 on red goes to prison, neither won nor lost.
            Bet(game, "Red", "Red")
            Spin(game, 0)
            Assert.Equal(9990.0, game.Bank)
            NewGame(game)
            Assert.Equal(10, Area(game, "En prison Red").Bet)
            Assert.True(Area(game, "En prison Red").Visible)

            ' Red comes: the imprisoned stake comes back without winnings; the black bet loses.
            Bet(game, "Black")
            Spin(game, 9)
            Assert.Equal(9995.0, game.Bank)

            ' Imprisoned again, then black comes: the stake is lost.
            NewGame(game)
            Bet(game, "Red", "Red")
            Spin(game, 0)
            NewGame(game)
            Bet(game, "Odd")
            Spin(game, 2)
            Assert.Equal(9995.0 - 10 - 5, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub CallBetsPlaceTheirChips()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("European Roulette", 0)
            Dim bets As New Dictionary(Of Integer, String()) From {
                {1, New String() {"Split 5, 8", "Split 10, 11", "Split 13, 16", "Split 23, 24", "Split 27, 30", "Split 33, 36"}},
                {2, New String() {"1", "Split 6, 9", "Split 14, 17", "Split 17, 20", "Split 31, 34"}},
                {3, New String() {"Split 0, 3", "Split 12, 15", "26", "Split 32, 35"}}}
            For Each entry As KeyValuePair(Of Integer, String()) In bets
                game.ShortCutKey(Keys.A)
                Dim announce As Control = Dialog(Of Casino.Roulette.AnnounceBetDialog)(game)
                announce.Controls.OfType(Of ListBox)().Single().SelectedIndex = entry.Key
                Tap(announce, "OK")
                Assert.All(entry.Value, Sub(text) Assert.Equal(5, Area(game, text).Bet))
                Assert.Equal(10000.0 - 5 * entry.Value.Length, game.Bank)
                game.ShortCutKey(Keys.C)
            Next

            ' 17 with two neighbours each side: 6, 34, 17, 25 and 2.
            game.ShortCutKey(Keys.N)
            Dim neighbours As Control = Dialog(Of Casino.Roulette.NeighbourBetDialog)(game)
            CType(Member(neighbours, "m_nudNeighbours"), NumericUpDown).Value = 2
            CType(Member(neighbours, "m_tbrNumber"), TrackBar).Value = 18
            Tap(neighbours, "OK")
            Assert.All({"6", "34", "17", "25", "2"}, Sub(text) Assert.Equal(5, Area(game, text).Bet))
            Assert.Equal(9975.0, game.Bank)

            ' With $7 left, the doubled trio's $10 is skipped and one $5 chip is placed.
            game.ShortCutKey(Keys.C)
            game.Bank = 7
            game.ShortCutKey(Keys.A)
            Tap(Dialog(Of Casino.Roulette.AnnounceBetDialog)(game), "OK")
            Assert.Equal(0, Area(game, "Trio 0, 2, 3").Bet)
            Assert.Equal(2.0, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub InsideAndOutsideMinimums()
        Using window As frmMain = MainWindow()
            ' $1 inside and $5 outside at the lowest limit, the six-lines being inside bets.
            Dim american As Game = window.OpenGame("American Roulette", 0)
            Assert.Equal(1, Area(american, "Line 31-36").BetMin)
            Assert.Equal(5, Area(american, "1st 12").BetMin)
            Dim european As Game = window.OpenGame("European Roulette", 0)
            Assert.Equal(1, Area(european, "Line 31-36").BetMin)
            Assert.Equal(5, Area(european, "1st 12").BetMin)
        End Using
    End Sub

End Class
