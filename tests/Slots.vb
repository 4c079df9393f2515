Imports BRARETEC.Casino

''' <summary>
''' The slot machines from the main window at the $1 coin. Every spin stops the reels at 4, 2
''' and 9 while FeatureBits is unset; where a test needs other stops it sets them while the
''' reels turn.
''' </summary>
Public Class SlotTests

    Private Shared Function Credits(ByVal game As Game) As Integer
        Return CInt(Member(game, "Credits"))
    End Function

    ''' <summary>
    ''' A tap on the coin slot, over the reels.
    ''' </summary>
    Private Shared Sub InsertCoins(ByVal game As Game)
        Press(game, 120, 184)
        Settle(game)
    End Sub

    ''' <summary>
    ''' Spins (with the key given) and waits for the reels; stops, when given, are where they
    ''' come to rest.
    ''' </summary>
    Private Shared Sub SpinTo(ByVal game As Game, ByVal key As Keys, ByVal ParamArray stops() As Integer)
        game.ShortCutKey(key)
        If stops.Length > 0 Then
            stops.CopyTo(CType(Member(game, "mFinalStops"), Integer()), 0)
        End If
        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop While game.ClicksDisabled AndAlso DateTime.Now < deadline
    End Sub

    Private Shared Function Enabled(ByVal game As Game, ByVal button As Integer) As Boolean
        Return CType(Member(game, "m_imageStrips"), Object())(button).Index = 0
    End Function

    <Fact>
    Public Sub FruitSlotsTakesCoinsSpinsPaysAndCollects()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Fruit Slots", 0)
            Assert.True(CType(Member(game, "m_tmrCellFlash"), Timer).Enabled)
            Assert.False(Enabled(game, 3))

            ' The $5 chip at the coin slot buys five $1 credits.
            InsertCoins(game)
            Assert.Equal(5, Credits(game))
            Assert.Equal(9995.0, game.Bank)

            ' More bets one credit; three bells on the line pay their cell, 18, and the same
            ' stake is taken again.
            game.ShortCutKey(Keys.O)
            Assert.True(Enabled(game, 3))
            Assert.False(CType(Member(game, "m_tmrCellFlash"), Timer).Enabled)
            SpinTo(game, Keys.S, 1, 3, 4)
            Assert.Equal("18", CType(Member(game, "m_counters"), Object())(1).Text)
            Assert.Equal(4 + 18 - 1, Credits(game))

            ' Bet Max bets three and spins; Collect returns credits and bet to the bank.
            SpinTo(game, Keys.M)
            Assert.Equal(21 - 2 - 3, Credits(game))
            game.ShortCutKey(Keys.C)
            Assert.Equal(9995.0 + 16 + 3, game.Bank)
            Assert.Equal(0, Credits(game))
            Assert.False(Enabled(game, 0))
            Assert.True(CType(Member(game, "m_tmrCellFlash"), Timer).Enabled)

            ' Space is the coin slot too.
            game.ShortCutKey(Keys.Space)
            Assert.Equal(5, Credits(game))
        End Using
    End Sub

    <Fact>
    Public Sub LinesPayByTheirSymbols()
        Using window As frmMain = MainWindow()
            ' Each stop set with what one credit wins: fruit cherries three, two and one, and
            ' nothing; mixed bars, blanks, a blank among bars and sevens on Lucky Sevens; blanks
            ' and two balls with a blank on Sporting Chance.
            Dim cases As New List(Of Tuple(Of String, Integer(), Integer)) From {
                Tuple.Create("Fruit Slots", New Integer() {3, 4, 5}, 10),
                Tuple.Create("Fruit Slots", New Integer() {3, 4, 0}, 5),
                Tuple.Create("Fruit Slots", New Integer() {3, 0, 0}, 2),
                Tuple.Create("Fruit Slots", New Integer() {4, 2, 9}, 0),
                Tuple.Create("Lucky Sevens", New Integer() {1, 1, 1}, 5),
                Tuple.Create("Lucky Sevens", New Integer() {0, 0, 0}, 0),
                Tuple.Create("Lucky Sevens", New Integer() {1, 1, 0}, 0),
                Tuple.Create("Lucky Sevens", New Integer() {9, 11, 7}, 100),
                Tuple.Create("Sporting Chance", New Integer() {0, 0, 0}, 0),
                Tuple.Create("Sporting Chance", New Integer() {3, 5, 0}, 5)}
            For Each entry As Tuple(Of String, Integer(), Integer) In cases
                Dim game As Game = window.OpenGame(entry.Item1, 0)
                InsertCoins(game)
                game.ShortCutKey(Keys.O)
                SpinTo(game, Keys.S, entry.Item2)
                Assert.Equal(entry.Item1 & " " & (4 + entry.Item3 - 1), entry.Item1 & " " & Credits(game))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CreditsStopAtTwentyThousand()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Lucky Sevens", 0)
            InsertCoins(game)
            Dim field As Reflection.FieldInfo = GetType(Casino.slots.Slots).GetField("mCredits", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            field.SetValue(game, 19998)
            InsertCoins(game)
            Assert.Equal(20000, Credits(game))
            Assert.Equal(9993.0, game.Bank)
            InsertCoins(game)
            Assert.Equal(9993.0, game.Bank)

            ' A win past the cap at the $5 coin: the 20,000 credits taken off are worth $100,000.
            game = window.OpenGame("Fruit Slots", 1)
            Dim bank As Double = game.Bank
            InsertCoins(game)
            game.ShortCutKey(Keys.O)
            field.SetValue(game, 19999)
            SpinTo(game, Keys.S, 3, 4, 5)
            Assert.Equal(8, Credits(game))
            Assert.Equal(bank - 5 + 100000, game.Bank)
        End Using
    End Sub

End Class
