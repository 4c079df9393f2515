Imports System.Reflection
Imports BRARETEC.Casino
Imports BRARETEC.Casino.TableGame

''' <summary>
''' Sic Bo and Craps from the main window. With FeatureBits unset Sic Bo always rolls 5, 6, 2
''' and Craps a hard 4; where a test needs other dice, Sic Bo's dice are loaded after the roll
''' begins and Craps' dice are set where they land.
''' </summary>
Public Class DiceTests

    ''' <summary>
    ''' A die that always shows face.
    ''' </summary>
    Private NotInheritable Class LoadedDie
        Inherits Random

        Private ReadOnly m_face As Integer

        Public Sub New(ByVal face As Integer)
            m_face = face
        End Sub

        Public Overrides Function [Next](ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
            Return m_face - 1
        End Function
    End Class

    ''' <summary>
    ''' Rolls Sic Bo; faces, when given, are where the three dice stop.
    ''' </summary>
    Private Shared Sub RollSicBo(ByVal game As Game, ByVal ParamArray faces() As Integer)
        game.ShortCutKey(Keys.R)
        If faces.Length = 3 Then
            Dim dice() As Random = CType(Member(game, "m_Randoms"), Random())
            For i As Integer = 0 To 2
                dice(i) = New LoadedDie(faces(i))
            Next
        End If
        AwaitResult(game)
    End Sub

    ''' <summary>
    ''' Throws the craps dice and lands them on a and b, as the last tick of the roll does.
    ''' </summary>
    Private Shared Sub Land(ByVal game As Game, ByVal a As Integer, ByVal b As Integer)
        game.ShortCutKey(Keys.R)
        CType(Member(game, "tmrDiceRoll"), Timer).Enabled = False
        Dim dice() As Object = CType(Member(game, "tdDices"), Object())
        dice(1).Index = a - 1
        dice(2).Index = b - 1
        Dim field As FieldInfo = GetType(Craps).GetField("RollingData", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' A ValueType variable keeps the one boxed copy; an Object one would be copied again.
        Dim state As ValueType = CType(field.GetValue(game), ValueType)
        state.GetType().GetField("DiceTotal").SetValue(state, a + b)
        field.SetValue(game, state)
        GetType(Craps).GetMethod("CheckForWinners", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(game, Nothing)
        GetType(TableGame).GetMethod("DisplayWinners", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(game, Nothing)
        NewGame(game)
    End Sub

#Region " Sic Bo "
    <Fact>
    Public Sub SicBoRollsThreeDiceAndPaysTheirAreas()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Sic Bo", 0)
            Bet(game, "Small", "Big", "Total 13", "Double 5", "Triple 2", "Any triple", "5 and 6", "Single 2")
            Assert.Equal(9960.0, game.Bank)

            ' 5, 6 and 2 make a big 13.
            RollSicBo(game)
            Dim dice() As Object = CType(Member(game, "m_Dice"), Object())
            Assert.Equal({4, 5, 1}, dice.Select(Function(d) CInt(d.Index)))
            Assert.Equal(9960.0 + 10 + 45 + 30 + 10, game.Bank)

            ' New, Rebet and Clear bets.
            NewGame(game)
            game.ShortCutKey(Keys.R)
            Assert.Equal(10055.0 - 40, game.Bank)
            game.ShortCutKey(Keys.C)
            Assert.Equal(10055.0, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub SicBoTriplesAndTotals()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Sic Bo", 0)

            ' Three 3s: small, big, the total and the pairs lose; the triple, any triple, the
            ' double and the single pay.
            Bet(game, "Small", "Big", "Total 9", "1 and 3", "Triple 3", "Any triple", "Double 3", "Single 3")
            RollSicBo(game, 3, 3, 3)
            Assert.Equal(10000.0 - 40 + 755 + 125 + 45 + 10, game.Bank)

            ' 4, 4 and 2 make 10, the highest small.
            NewGame(game)
            Dim bank As Double = game.Bank
            Bet(game, "Small", "Big", "Total 10", "Double 4", "2 and 4")
            RollSicBo(game, 4, 4, 2)
            Assert.Equal(bank - 25 + 10 + 35 + 45 + 30, game.Bank)
        End Using
    End Sub
#End Region

#Region " Craps "
    <Fact>
    Public Sub CrapsPlaysAPointRound()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Craps", 0)
            Bet(game, "Pass line", "Field", "Hard 4", "Any craps")
            Assert.Equal(9980.0, game.Bank)

            ' Come out: a hard 4 sets the point and pays the field and the hard 4.
            game.ShortCutKey(Keys.R)
            AwaitResult(game)
            Assert.Equal(10030.0, game.Bank)
            Assert.Equal(1, CType(Member(game, "tdDices"), Object())(3).Index)
            NewGame(game)

            ' $10 of odds behind the pass line and $5 on come; the 4 again makes the point: the
            ' pass line pays 1:1, the odds 2:1, and the come bet moves to the 4.
            Bet(game, "Pass odds", "Pass odds", "Come")
            game.ShortCutKey(Keys.R)
            AwaitResult(game)
            Assert.Equal(10030.0 - 15 + 10 + 30, game.Bank)
            NewGame(game)
            Assert.Equal(5, Area(game, "Come 4").Bet)
            Assert.Equal(0, Area(game, "Come").Bet)
        End Using
    End Sub

    <Fact>
    Public Sub CrapsComeOutRolls()
        Using window As frmMain = MainWindow()
            Dim game As Game = window.OpenGame("Craps", 0)
            Dim bank As Double = 10000

            ' Pass wins on 7 and 11 and loses on 2, 3 and 12; don't pass the other way, but
            ' 12 leaves it standing.
            For Each roll As Integer() In {New Integer() {3, 4, 5}, New Integer() {5, 6, 5}, New Integer() {1, 1, -5}, New Integer() {1, 2, -5}, New Integer() {6, 6, -5}}
                Bet(game, "Pass line")
                Land(game, roll(0), roll(1))
                bank += roll(2)
                Assert.Equal(bank, game.Bank)
            Next
            For Each roll As Integer() In {New Integer() {1, 1, 5}, New Integer() {1, 2, 5}, New Integer() {3, 4, -5}, New Integer() {6, 6, -5}}
                Bet(game, "Don't pass")
                Land(game, roll(0), roll(1))
                bank += roll(2)
                Assert.Equal(bank, game.Bank)
            Next
            Assert.Equal(5, Area(game, "Don't pass").Bet)

            ' A don't-come bet moved to the 4 with $10 of odds: after the point, a come-out 7
            ' pays the bet once and hands the odds back.
            Land(game, 2, 4)
            Bet(game, "Don't come")
            Land(game, 2, 2)
            Bet(game, "Don't come odds 4", "Don't come odds 4")
            Land(game, 3, 3)
            Land(game, 3, 4)
            Assert.Equal(bank - 15 + 5 + 5 + 10, game.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub CrapsOddsFieldCommissionAndHardways()
        Using window As frmMain = MainWindow()
            Dim settings As New Craps.Settings(0)
            settings.FieldAreaRoll12Pay = 3
            Dim game As New Craps(settings)
            window.HostGame(game)

            ' The field pays 2 on a 2 and the set 3 on a 12.
            Bet(game, "Field")
            Land(game, 1, 1)
            Bet(game, "Field")
            Land(game, 6, 6)
            Assert.Equal(10000.0 + 10 + 15, game.Bank)

            ' Point 6: the odds take up to three times the flat bet, at 6:5.
            Bet(game, "Pass line", "Don't pass")
            Land(game, 2, 4)
            Bet(game, "Pass odds", "Pass odds", "Pass odds", "Pass odds", "Don't pass odds", "Don't pass odds")
            Assert.Equal(15, Area(game, "Pass odds").Bet)
            Assert.True(Area(game, "Don't pass odds").Visible)

            ' Buy 4 and lay 10 pay true odds less 5%: 20 bought wins 37 on the 4; the hard 4
            ' wins 7:1, the easy 8 loses the hard 8.
            Dim bank As Double = game.Bank
            Bet(game, "Buy 4", "Buy 4", "Buy 4", "Buy 4", "Lay 10", "Lay 10", "Lay 10", "Lay 10", "Hard 4", "Hard 8")
            Land(game, 2, 2)
            Assert.Equal(bank - 50 + 20 + 37 + 5 + 35, game.Bank)
            bank = game.Bank
            Land(game, 5, 3)
            Assert.Equal(bank, game.Bank)

            ' A 7 ends the round: the lay wins 8.50, don't pass and its odds (5:6) win, pass and
            ' its odds lose.
            Land(game, 3, 4)
            Assert.Equal(bank + 20 + 8.5 + 5 + 5 + 10 + 10 * 5 / 6, game.Bank, 2)
        End Using
    End Sub
#End Region

End Class
