Imports System.Reflection
Imports BRARETEC.Casino
Imports BRARETEC.Casino.Cards

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: taps on the program's controls, and the main window shown under Xvfb.
''' </summary>
Friend Module Foundation

    ''' <summary>
    ''' A tap on a button: its Click runs as the pointer would run it.
    ''' </summary>
    Public Sub Tap(ByVal button As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' A press and release at (x, y), through the messages the pointer sends.
    ''' </summary>
    Public Sub Press(ByVal game As Game, ByVal x As Integer, ByVal y As Integer, Optional ByVal right As Boolean = False)
        Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim point As New IntPtr((y << 16) Or x)
        Dim down As Integer = If(right, &H204, &H201)
        Dim button As New IntPtr(If(right, 2, 1))
        wndProc.Invoke(game, New Object() {Message.Create(game.Handle, down, button, point)})
        wndProc.Invoke(game, New Object() {Message.Create(game.Handle, down + 1, IntPtr.Zero, point)})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Lets the game's workers run to the end, answering their calls to the window's thread.
    ''' </summary>
    Public Sub Settle(ByVal game As Game)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(60)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop Until (Not game.ThreadRunning AndAlso (game.Thread Is Nothing OrElse Not game.Thread.IsAlive)) OrElse DateTime.Now > deadline
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A card by name: "AS" is the ace of spades, "10H" the ten of hearts, "JK" the joker.
    ''' </summary>
    Public Function Card(ByVal name As String) As Deck.Card
        If name = "JK" Then
            Return Deck.JokerCard
        End If
        Dim face As String = name.Substring(0, name.Length - 1)
        Dim value As FaceValue = CType(Array.IndexOf(New String() {"", "A", "2", "3", "4", "5", "6", "7", "8", "9", "10", "J", "Q", "K"}, face), FaceValue)
        Return New Deck.Card(CType("SHDC".IndexOf(name.Chars(name.Length - 1)), Suit), value)
    End Function

    ''' <summary>
    ''' Puts these cards on top of the game's shoe, in this order.
    ''' </summary>
    Public Sub Stack(ByVal game As Game, ByVal ParamArray cards() As String)
        Dim shoe As Deck = CType(Member(game, "Deck"), Deck)
        Dim order As New Queue()
        For Each name As String In cards
            order.Enqueue(Card(name))
        Next
        For Each rest As Deck.Card In shoe.RemainingCardsArray()
            order.Enqueue(rest)
        Next
        GetType(Deck).GetField("cardQueue", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(shoe, order)
    End Sub

    ''' <summary>
    ''' A field or property that the game keeps to itself or to its kind.
    ''' </summary>
    Public Function Member(ByVal owner As Object, ByVal name As String) As Object
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        Dim type As Type = owner.GetType()
        While type IsNot Nothing
            Dim field As FieldInfo = type.GetField(name, flags Or BindingFlags.DeclaredOnly)
            If field IsNot Nothing Then
                Return field.GetValue(owner)
            End If
            Dim prop As PropertyInfo = type.GetProperty(name, flags Or BindingFlags.DeclaredOnly)
            If prop IsNot Nothing Then
                Return prop.GetValue(owner, Nothing)
            End If
            type = type.BaseType
        End While
        Throw New MissingMemberException(owner.GetType().Name, name)
    End Function

    ''' <summary>
    ''' The message lines under the table, as one text.
    ''' </summary>
    Public Function Info(ByVal game As Game) As String
        Return String.Join(" / ", CType(Member(game, "m_info"), String()))
    End Function

    ''' <summary>
    ''' The area of a table game that bears this text.
    ''' </summary>
    Public Function Area(ByVal game As Game, ByVal text As String) As TableGame.TableGame.BetArea
        Return CType(Member(game, "BetAreas"), TableGame.TableGame.BetArea()).Single(Function(a) a.Text = text)
    End Function

    ''' <summary>
    ''' A tap on the middle of each named area of a table game: one chip each.
    ''' </summary>
    Public Sub Bet(ByVal game As Game, ByVal ParamArray texts() As String)
        For Each text As String In texts
            Dim bounds As Rectangle = Area(game, text).Bounds
            Press(game, bounds.X + bounds.Width \ 2, bounds.Y + bounds.Height \ 2)
        Next
    End Sub

    ''' <summary>
    ''' Waits until a table game shows its result, and for its workers.
    ''' </summary>
    Public Sub AwaitResult(ByVal game As Game)
        Dim newGame As Control = CType(Member(game, "BtnNewGame"), Control)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        While Not newGame.Visible AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Settle(game)
    End Sub

    Public Sub NewGame(ByVal game As Game)
        Tap(CType(Member(game, "BtnNewGame"), Control))
    End Sub

    ''' <summary>
    ''' A main window on screen, with no game open yet.
    ''' </summary>
    Public Function MainWindow() As frmMain
        Dim window As New frmMain()
        window.Show()
        Application.DoEvents()
        Return window
    End Function

End Module

Public Class FoundationTests

    ''' <summary>
    ''' The least game there can be, so the surface is tested without a game's rules.
    ''' </summary>
    Private NotInheritable Class Surface
        Inherits Game

        Public Sub New()
            MyBase.New(2)
            Me.Text = "Surface"
        End Sub
    End Class

    <Fact>
    Public Sub MessageBoxCoversTheGameAndOKGivesItBack()
        Using window As frmMain = MainWindow()
            Dim game As New Surface()
            window.HostGame(game)
            Dim deal As New CGButton(game, "Deal", New Rectangle(202, 222, 38, 20))

            game.MsgBox("Tie bet must include a main bet.")

            Dim box As Casino.MsgBox = game.Controls.OfType(Of Casino.MsgBox)().Single()
            Assert.True(box.Visible)
            Assert.Contains(box.Controls.OfType(Of Label)(), Function(l) l.Text = "Tie bet must include a main bet.")
            Assert.False(deal.Enabled)
            Assert.True(game.ClicksDisabled)

            Tap(box.Controls.OfType(Of CGButton)().Single())

            Assert.False(box.Visible)
            Assert.True(deal.Enabled)
            Assert.False(game.ClicksDisabled)

            ' A box taken off the game while it shows gives the game back as well.
            game.MsgBox("Again")
            box.Parent = Nothing
            Assert.True(deal.Enabled)
            Assert.False(game.ClicksDisabled)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingAGameHandsItsBankBack()
        Using window As frmMain = MainWindow()
            Dim game As New Surface()
            window.HostGame(game)
            Assert.Equal(10000.0, game.Bank)

            game.Bank -= 250
            window.CloseGame()

            Assert.True(game.IsDisposed)
            Assert.Equal(9750.0, window.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub ReplacingAGameMidRollStopsItsDice()
        Using window As frmMain = MainWindow()
            For Each table As String() In {New String() {"Craps", "Pass line"}, New String() {"Sic Bo", "Small"}}
                Dim game As Game = window.OpenGame(table(0), 0)
                Dim bank As Double = game.Bank
                Bet(game, table(1))
                game.ShortCutKey(Keys.R)
                window.OpenGame("Baccarat", 0)

                ' The roll's ticks would draw on the disposed game; its bet was in play and is lost.
                Dim deadline As DateTime = DateTime.Now.AddSeconds(2)
                While DateTime.Now < deadline
                    Application.DoEvents()
                End While
                Assert.Equal(bank - 5, window.Bank)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LeavingAGameGivesBackWhatIsNotInPlay()
        Using window As frmMain = MainWindow()
            ' Chips not dealt on Baccarat's player spot.
            Dim game As Game = window.OpenGame("Baccarat", 0)
            Press(game, 120, 187)

            ' A Casino War round won and not closed with New.
            game = window.OpenGame("Casino War", 0)
            Assert.Equal(10000.0, game.Bank)
            Press(game, 200, 181)
            Stack(game, "KS", "QH")
            game.ShortCutKey(Keys.D)
            Settle(game)

            ' Chips on Craps' pass line before a roll, then credits on a slot machine.
            game = window.OpenGame("Craps", 0)
            Assert.Equal(10005.0, game.Bank)
            Bet(game, "Pass line")
            game = window.OpenGame("Fruit Slots", 0)
            Assert.Equal(10005.0, game.Bank)
            game.ShortCutKey(Keys.Space)
            Assert.Equal(10000.0, game.Bank)
            window.OpenGame("Lucky Sevens", 0)
            Assert.Equal(10005.0, window.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub KeysAndTapsWaitForADialog()
        Using window As frmMain = MainWindow()
            Dim keyDown As MethodInfo = GetType(frmMain).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim game As Game = window.OpenGame("Casino War", 0)
            Press(game, 200, 109)
            game.ShortCutKey(Keys.D)

            ' A tie bet alone: under the message box C does not clear, a tap offers no chips.
            keyDown.Invoke(window, New Object() {New KeyEventArgs(Keys.C)})
            Press(game, 10, 10)
            Assert.Equal(9995.0, game.Bank)
            Assert.False(CType(Member(game, "m_chipMenu"), ContextMenuStrip).Visible)

            Tap(game.Controls.OfType(Of Casino.MsgBox)().Single().Controls.OfType(Of CGButton)().Single())
            keyDown.Invoke(window, New Object() {New KeyEventArgs(Keys.C)})
            Assert.Equal(10000.0, game.Bank)
        End Using
    End Sub

End Class
