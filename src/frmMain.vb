''' <summary>
''' The main window. The Games menu opens each game at the limit picked in frmLimits, hosts it
''' over the whole client area and hands it the player's bank, which comes back when the game is
''' closed or replaced. Keys go to the game's ShortCutKey.
''' </summary>
Public Class frmMain
    Inherits Form

    Private Const START_BANK As Double = 10000

    Private m_bank As Double = START_BANK
    Private m_game As Casino.Game
    Private m_mnuGames As New MenuItem("Games")
    Private m_mnuPractice As New MenuItem("Practice")
    ''' <summary>
    ''' A practice game plays with the panel's bank, so the player's bank stays as it was.
    ''' </summary>
    Private m_practice As Boolean

    Public Sub New()
        Me.Text = [Const].APP_NAME
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.KeyPreview = True
        Me.ClientSize = New Size(240, 268)
        Me.Menu = New MainMenu(New MenuItem() {m_mnuGames, m_mnuPractice, New MenuItem("Exit", AddressOf mnuExit_Click)})

        For Each name As String In New String() {"Baccarat", "Blackjack", "6:5 Blackjack", "Caribbean Poker", "Casino War", "Pai Gow Poker", "American Roulette", "European Roulette", "Sic Bo", "Craps", "Fruit Slots", "Lucky Sevens", "Sporting Chance"}
            m_mnuGames.MenuItems.Add(name, AddressOf mnuGame_Click)
        Next
        For Each name As String In New String() {"Blackjack", "Caribbean Poker", "Casino War", "Craps"}
            m_mnuPractice.MenuItems.Add(name, AddressOf mnuPractice_Click)
        Next
    End Sub

#Region " Games "
    ''' <summary>
    ''' The game on the table, or Nothing.
    ''' </summary>
    Friend ReadOnly Property Game() As Casino.Game
        Get
            Return m_game
        End Get
    End Property

    ''' <summary>
    ''' The player's bank: the open game's, or what the last one handed back.
    ''' </summary>
    Public ReadOnly Property Bank() As Double
        Get
            If m_game IsNot Nothing Then
                Return m_game.Bank
            End If
            Return m_bank
        End Get
    End Property

    Private Sub mnuGame_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim name As String = CType(sender, MenuItem).Text

        Dim type As frmLimits.LimitsType = frmLimits.LimitsType.Table
        If SlotType(name) >= 0 Then
            type = frmLimits.LimitsType.Slots
        End If

        Using limits As New frmLimits(type)
            If limits.ShowDialog(Me) = DialogResult.OK Then
                OpenGame(name, limits.Limit)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Opens the game the menu names at the limit picked.
    ''' </summary>
    Friend Function OpenGame(ByVal name As String, ByVal limit As Integer) As Casino.Game
        Dim game As Casino.Game = Nothing

        Select Case name
            Case "Baccarat"
                game = New Casino.CardGame.Baccarat(limit)
            Case "Blackjack"
                game = New Casino.CardGame.Blackjack(limit)
            Case "6:5 Blackjack"
                game = New Casino.CardGame._65Blackjack(limit)
            Case "Caribbean Poker"
                game = New Casino.CardGame.CaribbeanPoker(limit)
            Case "Casino War"
                game = New Casino.CardGame.CasinoWar(limit)
            Case "Pai Gow Poker"
                game = New Casino.CardGame.PaiGowPoker(limit)
            Case "American Roulette"
                game = New Casino.TableGame.Roulette(CByte(limit), Casino.TableGame.Roulette.Type.American)
            Case "European Roulette"
                game = New Casino.TableGame.Roulette(CByte(limit), Casino.TableGame.Roulette.Type.European)
            Case "Sic Bo"
                game = New Casino.TableGame.SicBo(New Casino.TableGame.SicBo.Settings(CByte(limit)))
            Case "Craps"
                game = New Casino.TableGame.Craps(CByte(limit))
            Case "Fruit Slots", "Lucky Sevens", "Sporting Chance"
                ' A slot machine: limit is the coin value.
                Dim slot As New Casino.slots.SinglePayLine.Settings(CType(SlotType(name), Casino.slots.SinglePayLine.Settings.SlotType), limit)
                game = New Casino.slots.SinglePayLine(slot)
        End Select

        HostGame(game)
        Return game
    End Function

    Private Sub mnuPractice_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim panel As Practice.Practice = PracticePanel(CType(sender, MenuItem).Text)

        Using practice As New frmLimits(panel)
            If practice.ShowDialog(Me) = DialogResult.OK Then
                StartPractice(panel)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The settings panel of the game the Practice menu names, at the low limit and the bank.
    ''' </summary>
    Friend Function PracticePanel(ByVal name As String) As Practice.Practice
        Dim bank As Integer = CInt(Math.Min(Me.Bank, Integer.MaxValue))
        Select Case name
            Case "Blackjack"
                Return New Practice.Blackjack(0, bank)
            Case "Caribbean Poker"
                Return New Practice.CarribbeanPoker(0, bank)
            Case "Casino War"
                Return New Practice.CasinoWar(0, bank)
            Case Else
                Return New Practice.Craps(0, bank)
        End Select
    End Function

    ''' <summary>
    ''' Opens the game of the panel with its settings and its bank.
    ''' </summary>
    Friend Function StartPractice(ByVal panel As Practice.Practice) As Casino.Game
        Dim settings As Object = panel.Settings()
        Dim game As Casino.Game

        If TypeOf settings Is Casino.CardGame.Blackjack.Settings Then
            game = New Casino.CardGame.Blackjack(CType(settings, Casino.CardGame.Blackjack.Settings))
        ElseIf TypeOf settings Is Casino.CardGame.CaribbeanPoker.Settings Then
            game = New Casino.CardGame.CaribbeanPoker(CType(settings, Casino.CardGame.CaribbeanPoker.Settings))
        ElseIf TypeOf settings Is Casino.CardGame.CasinoWar.Settings Then
            game = New Casino.CardGame.CasinoWar(CType(settings, Casino.CardGame.CasinoWar.Settings))
        Else
            game = New Casino.TableGame.Craps(CType(settings, Casino.TableGame.Craps.Settings))
        End If

        HostGame(game)
        m_practice = True
        game.Bank = CDbl(panel.nudBank.Value)
        Return game
    End Function

    ''' <summary>
    ''' The slot type the menu names, or -1 for a table.
    ''' </summary>
    Private Shared Function SlotType(ByVal name As String) As Integer
        Return Array.IndexOf(New String() {"Fruit Slots", "Lucky Sevens", "Sporting Chance"}, name)
    End Function

    ''' <summary>
    ''' Replaces the open game with this one and hands it the bank.
    ''' </summary>
    Friend Sub HostGame(ByVal game As Casino.Game)
        CloseGame()

        m_game = game
        game.Bank = m_bank
        game.Location = Point.Empty
        game.Parent = Me
        Me.Text = game.Text
        game.Focus()
    End Sub

    ''' <summary>
    ''' Asks the game's worker to stop, waits for it, has the game give back what is the player's
    ''' and not in play, takes the bank back and disposes the game.
    ''' </summary>
    Friend Sub CloseGame()
        If m_game Is Nothing Then
            Return
        End If

        m_game.ThreadCloseRequested = True
        While m_game.ThreadRunning OrElse (m_game.Thread IsNot Nothing AndAlso m_game.Thread.IsAlive)
            ' The worker may be waiting for this thread through ControlInvoker.
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While

        ' C clears the chips not yet played, or collects a slot machine's credits and bet; Casino
        ' War pays a settled round on New; Craps has no C, so its Clear button is pressed.
        m_game.ShortCutKey(Keys.C)
        If TypeOf m_game Is Casino.CardGame.CasinoWar Then
            m_game.ShortCutKey(Keys.N)
        ElseIf TypeOf m_game Is Casino.TableGame.Craps AndAlso CType(m_game, Casino.TableGame.Craps).BtnClearBets.Visible Then
            CType(m_game, Casino.TableGame.Craps).BtnClearBets_Click(Nothing, Nothing)
        End If

        If Not m_practice Then
            m_bank = m_game.Bank
        End If
        m_practice = False
        m_game.Dispose()
        m_game = Nothing
        Me.Text = [Const].APP_NAME
    End Sub
#End Region

    ''' <summary>
    ''' No key reaches the game while a dialog (the message box, a call-bet dialog) shows on it.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If m_game IsNot Nothing AndAlso Not DialogShowing() Then
            m_game.ShortCutKey(e.KeyCode)
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Private Function DialogShowing() As Boolean
        For Each c As Control In m_game.Controls
            If TypeOf c Is CGDialog AndAlso c.Visible Then
                Return True
            End If
        Next
        Return False
    End Function

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        CloseGame()
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' A window disposed without closing still lets its game's worker finish first.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            CloseGame()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub
End Class
