' Runs a single pay-line slot machine on top of the Slots base class. The constructor picks the
' title, the images and the line evaluator from a Settings object, then starts an idle marquee
' that sweeps the pay table. Mouse handlers track a press through HoldState. A release inside the
' same button calls Collect, MoreInc, BetMax, Spin or MoreMax, which move money between Bank,
' Credits and BetAmount. Spin stops whichever marquee runs and disables the buttons. When the base
' raises ReelsStopped, EvaluateWin pays through the chosen evaluator, takes the next bet from
' Credits and re-enables the buttons.
Namespace Casino.slots
''' <summary>Represents a single pay-line slot machine game.</summary>
Public NotInheritable Class SinglePayLine
    Inherits Slots

#Region " Constants "

    ''' <summary>
    ''' MoreMax clamps insertions to this cap. When a win pushes Credits above it, EvaluateWin takes
    ''' 20000 off Credits and adds their worth, 20000 coins, to Bank.
    ''' </summary>
    Private Const MAX_CREDITS As Integer = 20000

    ''' <summary>Displayed when the collect button has been pressed. Left when no betting has been done.</summary>
    Private Const DEFAULT_INFO As String = "Tap coin slot to insert coins"

    ''' <summary>Displayed when the player has started betting and has yet to press SPIN.</summary>
    Private Const SPIN_INFO As String = "Tap Spin to play"

#Region " Pay-Table "

    Private Const PAYTABLE_ARROW_LEFT As Integer = 131
    ''' <summary>
    ''' Tick interval of the winning-cell flash, in milliseconds; its 14 ticks make the flash last
    ''' about 3.5 seconds.
    ''' </summary>
    Private Const PAYTABLE_TIMER_INTERVAL As Integer = 250

    Private Const PAYTABLE_TIMER_ENDCOUNT As Integer = 300

#End Region

#Region " Slot-Types "

#Region " Reel Consts (set 1) "

    Private Const REEL_CONSTS_FRUIT1_R1S1 As Integer = 0
    Private Const REEL_CONSTS_FRUIT1_R1S2 As Integer = 1
    Private Const REEL_CONSTS_FRUIT1_R1S3 As Integer = 2
    Private Const REEL_CONSTS_FRUIT1_R1S4 As Integer = 3
    Private Const REEL_CONSTS_FRUIT1_R1S5 As Integer = 4
    Private Const REEL_CONSTS_FRUIT1_R1S6 As Integer = 5
    Private Const REEL_CONSTS_FRUIT1_R1S7 As Integer = 6

#End Region

#Region " Reel Consts (set 2) "

    Private Const REEL_CONSTS_FRUIT2_R1S1 As Integer = 0
    Private Const REEL_CONSTS_FRUIT2_R1S2 As Integer = 1
    Private Const REEL_CONSTS_FRUIT2_R1S3 As Integer = 2

#End Region

#End Region

    ''' <summary>
    ''' One pay-table column is 30 pixels wide, matching the 30-pixel spacing of m_reelPoint.
    ''' </summary>
    Private Const REEL_WIDTH As Integer = 30
    ''' <summary>
    ''' Row 0 of the pay table is 18 pixels tall and every other row is 14, so row r (r of 1 or
    ''' more) starts 18 + (r - 1) * 14 below the table top; row 3 starts at 46.
    ''' </summary>
    Private Const REEL_HEIGHT_TOP As Integer = 18
    Private Const REEL_HEIGHT_CENTER As Integer = 14
    ''' <summary>
    ''' Tick interval of the idle marquee, in milliseconds.
    ''' </summary>
    Private Const REEL_FLASH_INTERVAL As Integer = 100

#End Region

#Region " Members "

    ''' <summary>
    ''' Glyph order of the digit strip the counters draw from; each glyph is 7 pixels wide.
    ''' </summary>
    Private Const NUMBERS As String = "0123456789"

    Private ReadOnly m_reelIndices() As Integer

    ' GRAPHICS

    Private m_reelPoint As Point()
    Private m_images() As Bitmap

    ' IMAGELISTS

    Private m_imageStrips() As Sprite
    ''' <summary>
    ''' The press in progress: Index 0 to 3 is a button and 4 the coin slot. The default value has
    ''' Clicked False, meaning nothing is held.
    ''' </summary>
    Private m_holdImageStrip As HoldState

    Private m_counters() As ClickableLabel

    ' RECTANGLES

    Private m_reelClickableArea As Rectangle

    Private m_settings As Settings
    Private m_sound As SoundEffect

    ''' <summary>
    ''' Drives the idle marquee in CellFlash; it is enabled whenever no bet is placed and stopped by
    ''' betting or spinning.
    ''' </summary>
    Private WithEvents m_tmrCellFlash As Timer
    ''' <summary>
    ''' Drives the winning-cell flash. It is Nothing when no flash is running, which Spin and
    ''' Dispose test.
    ''' </summary>
    Private m_tmrPayTable As Timer
    ''' <summary>
    ''' True while the marquee lights whole columns, False while it steps cell by cell.
    ''' </summary>
    Private m_cellDirection As Boolean
    ''' <summary>
    ''' Marquee position: X is the column and Y the row.
    ''' </summary>
    Private m_cell As Point
    ''' <summary>
    ''' The evaluator chosen at construction; it returns the win in credits.
    ''' </summary>
    Private m_checkForWin As CheckForWin
    ''' <summary>
    ''' Ticks of the current winning-cell flash; it stops at 14.
    ''' </summary>
    Private m_paytableCycles As Integer
    ''' <summary>
    ''' Cell last drawn by the two-argument DrawPayTable. An X of -1 means no cell, so there is
    ''' nothing to erase.
    ''' </summary>
    Private m_payTablePrevY As Integer
    Private m_payTablePrevX As Integer

#End Region

#Region " Construction "

    ''' <summary>
    ''' The machine of the settings' slot type: the pay table over the reels, the Collect, More,
    ''' Bet Max and Spin buttons, the coin slot over the reels, and the credits, win and bet
    ''' counters. The idle marquee runs until a bet is made.
    ''' </summary>
    Public Sub New(ByVal settings As Settings)
        MyBase.New(4, New ReelData(settings.Type))

        m_settings = settings
        Select Case settings.Type
            Case Settings.SlotType.FruitSlots
                Text = "Fruit Slots"
            Case Settings.SlotType.LuckySevens
                Text = "Lucky Sevens"
            Case Else
                Text = "Sporting Chance"
        End Select

        ' 0 the machine, 1 to 4 the buttons, 5 the coin slot, 6 the pay table.
        m_images = New Bitmap() { _
            CType(RM.GetObject("SlotMachine.png"), Bitmap), _
            CType(RM.GetObject("SlotCollect.png"), Bitmap), _
            CType(RM.GetObject("SlotMore.png"), Bitmap), _
            CType(RM.GetObject("SlotBetMax.png"), Bitmap), _
            CType(RM.GetObject("SlotSpin.png"), Bitmap), _
            CType(RM.GetObject("SlotCoinSlot.png"), Bitmap), _
            CType(RM.GetObject(settings.Type.ToString() & "PayTable.png"), Bitmap)}
        Background = m_images(0)

        ' The buttons show released (0), pressed (1) and disabled (2); the coin slot pressed (0),
        ' released (1) and the coin dropping (2 to 4).
        ReDim m_imageStrips(4)
        For i As Integer = 0 To 3
            ' The buttons sit 60 pixels apart along y = 222 and start on their disabled frame
            ' until credits exist.
            m_imageStrips(i) = New Sprite(m_images(i + 1), 3, 2, Me)
            m_imageStrips(i).Location = New Point(2 + 60 * i, 222)
            m_imageStrips(i).Index = 2
        Next
        ' The coin slot sprite stays hidden until the reel area is pressed or coins drop.
        m_imageStrips(4) = New Sprite(m_images(5), 5, 2, Me)
        m_imageStrips(4).Visible = False
        m_imageStrips(4).Location = New Point(186, 158)

        ' Credits, win and bet.
        Dim digits As Bitmap = CType(RM.GetObject("SlotDigits.png"), Bitmap)
        Dim widths() As Integer = {7, 7, 7, 7, 7, 7, 7, 7, 7, 7}
        Dim places() As Point = {New Point(8, 158), New Point(176, 194), New Point(8, 194)}
        ReDim m_counters(2)
        For i As Integer = 0 To 2
            m_counters(i) = New ClickableLabel(digits, 3, Me, places(i), 56, NUMBERS, widths)
            m_counters(i).Alignment = HorizontalAlignment.Right
            m_counters(i).Text = "0"
        Next

        ' The pay table's columns stand over the reels.
        m_reelPoint = New Point() {New Point(75, 4), New Point(105, 4), New Point(135, 4)}
        ' A press inside this area inserts coins through MoreMax.
        m_reelClickableArea = ReelArea
        ' No pay-table cell is lit yet, so the first two-argument DrawPayTable erases nothing.
        m_payTablePrevX = -1
        m_sound = New SoundEffect("SlotCoin.wav")

        ' Lucky Sevens also pays mixed lines without blanks. The other types pay on how many
        ' centre symbols equal 1.
        If settings.Type = Settings.SlotType.LuckySevens Then
            m_checkForWin = AddressOf EvaluateMixedLine
        Else
            m_checkForWin = AddressOf EvaluateLine
        End If
        ' EvaluateWin runs after every spin, once the base class reports that the reels have
        ' stopped.
        AddHandler ReelsStopped, AddressOf EvaluateWin

        GameState = State.Bet
        m_cellDirection = True
        m_tmrCellFlash = New Timer()
        m_tmrCellFlash.Interval = REEL_FLASH_INTERVAL
        m_tmrCellFlash.Enabled = True

        Info(DEFAULT_INFO)
        Draw()
    End Sub

#End Region

#Region " Destruction "

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' The timers are stopped before the images are released, so no later tick draws with them.
        m_tmrCellFlash.Enabled = False
        m_tmrCellFlash.Dispose()
        If m_tmrPayTable IsNot Nothing Then StopPayTable()

        ' Clears all seven image references; this loop form needs a non-empty array.
        Dim i As Integer = 0
        Do

            m_images(i) = Nothing

            i += 1
        Loop Until i > m_images.Length - 1

        ' The label control which has its parent as this form is disposed
        ' from the form's controls-collection

        For Each ctrl As Control In Controls

            ctrl.Dispose()

        Next ctrl

        MyBase.Dispose(disposing)
    End Sub

#End Region

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)

        ' EvaluateWin clears ClicksDisabled at the end of each spin.
        If ClicksDisabled Then Return

        ' The first press after a spin starts a new round and clears the win counter.
        If GameState = State.GameOver Then

            GameState = State.Bet
            m_counters(1).Text = "0"

        End If

        ' The loop stops when button reaches 4, so only the four buttons are tested here. Frame 2
        ' marks a disabled button, which cannot be pressed.
        Dim button As Integer = 0
        Do

            Dim buttonBounds As Rectangle = m_imageStrips(button).Rect

            If buttonBounds.Contains(e.X, e.Y) AndAlso m_imageStrips(button).Index <> 2 Then

                m_holdImageStrip = New HoldState(button)
                m_imageStrips(m_holdImageStrip.Index).Index = 1

                SoundPlayClick()

            End If

            button += 1
        Loop Until button = m_imageStrips.Length - 1

        ' No button was hit. A press on the reel area starts a coin insert, provided Bet is set
        ' and Bank can cover it.
        If Not m_holdImageStrip.Clicked Then

            If m_reelClickableArea.Contains(e.X, e.Y) Then

                If Bet = 0 Then
                    SoundPlayDisabled()
                    Return
                End If

                If Bank >= Bet Then

                    m_holdImageStrip = New HoldState(4)
                    ' Frame 0 is the coin slot's pressed picture.
                    m_imageStrips(4).Index = 0
                    m_imageStrips(4).Visible = True
                Else

                    SoundPlayDisabled()
                End If
            Else
                Return
            End If

        End If

    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

        ' The pressed picture is kept only while the pointer stays over what was pressed, so a
        ' release elsewhere cancels the press.
        If Not m_holdImageStrip.Clicked Then Exit Sub

        ' The coin slot uses frame 0 for pressed and 1 for released, the reverse of the buttons.
        If m_holdImageStrip.Index = 4 Then

            If m_holdImageStrip.WithinBounds Then

                If Not m_reelClickableArea.Contains(e.X, e.Y) Then

                    m_holdImageStrip.WithinBounds = False

                    m_imageStrips(4).Index = 1

                End If
            Else

                If m_reelClickableArea.Contains(e.X, e.Y) Then
                    m_holdImageStrip.WithinBounds = True
                    m_imageStrips(m_holdImageStrip.Index).Index = 0
                End If
            End If
        Else

            If m_holdImageStrip.WithinBounds Then

                If Not m_imageStrips(m_holdImageStrip.Index).Rect.Contains(e.X, e.Y) Then

                    m_holdImageStrip.WithinBounds = False
                    m_imageStrips(m_holdImageStrip.Index).Index = 0
                End If
            Else

                If m_imageStrips(m_holdImageStrip.Index).Rect.Contains(e.X, e.Y) Then
                    m_holdImageStrip.WithinBounds = True
                    m_imageStrips(m_holdImageStrip.Index).Index = 1
                End If

            End If
        End If

    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)

        ' Clicked is cleared first, so later moves are ignored until the next press.
        If Not m_holdImageStrip.Clicked Then Exit Sub

        m_holdImageStrip.Clicked = False

        If m_holdImageStrip.WithinBounds Then

            ' The frames are left to the called action; for example, Spin disables all four
            ' buttons and the coin-drop thread hides the coin slot.
            Select Case m_holdImageStrip.Index

                Case 0 : Collect()
                Case 1 : MoreInc()
                Case 2 : BetMax()
                Case 3 : Spin()
                Case 4 : MoreMax()
            End Select

        Else

            ' Released outside: the press is cancelled, returning the button to its released frame
            ' or hiding the coin slot.
            With m_holdImageStrip

                If .Index = 4 Then
                    m_imageStrips(4).Visible = False
                Else
                    m_imageStrips(.Index).Index = 0
                End If

            End With

        End If
    End Sub

#Region " Instance & Misc. Methods "

    ''' <summary>Converts money from the bank into credits.</summary>
    Private Sub MoreMax()

        ' Find the larger of (Bet & Slot.CoinValue)

        Dim betAmount As Integer = Bet
        ' Cost of one insert: at least one coin, otherwise Bet rounded down to whole coins.
        ' Example: with CoinValue 25, a Bet of 60 costs 50 for 2 credits, and a Bet of 10 costs 25
        ' for 1 credit.
        If m_settings.CoinValue > betAmount Then
            betAmount = m_settings.CoinValue
        Else
            betAmount = (betAmount \ m_settings.CoinValue) * m_settings.CoinValue
        End If

        If betAmount > Bank Then

            ' We wont have enough money to cover the increase in credits

            SoundPlayDisabled()
            Return
        End If

        Dim iCredits As Integer = betAmount \ m_settings.CoinValue
        ' Example: Credits of 19999 plus 2 new credits exceed the cap, so only 1 credit is bought
        ' and betAmount becomes one coin.
        If iCredits + Credits > MAX_CREDITS Then

            ' We wont be allowed to add ALL these credits due to the cap
            ' All we can add is up to MAX_CREDITS so work out the cost of those credits and change the betAmount accordingly

            iCredits = MAX_CREDITS - Credits
            betAmount = iCredits * m_settings.CoinValue ' Wont throw overflow as betAmount was always smaller

            If iCredits = 0 Then
                SoundPlayMoneyOutSingle()
                Info("Maximum credits: " & MAX_CREDITS)
            Else

                m_sound.Play()
                Info("")
            End If
        Else

            m_sound.Play()
            Info("")
        End If

        ' Starts the coin-drop animation only if it is not already playing.
        If Not ThreadRunning Then
            Thread = New System.Threading.Thread(AddressOf ThreadSpinCollect)
            Thread.Start()
        End If

        ' With iCredits 0, both Credits and Bank stay unchanged.
        Credits += (betAmount \ m_settings.CoinValue)
        Bank -= betAmount

        m_counters(0).Text = Credits.ToString

        ' Buying credits re-enables More, enables Bet Max once a full maximum bet is affordable,
        ' and enables Collect.
        If m_imageStrips(1).Index = 2 Then m_imageStrips(1).Index = 0
        If Credits >= MaxBet Then
            If (m_imageStrips(2).Index = 2) Then m_imageStrips(2).Index = 0
        End If

        m_imageStrips(0).Index = 0

    End Sub

    ''' <summary>
    ''' Runs on a worker thread: shows coin slot frames 2, 3 and 4 for 100 ms each, then hides the
    ''' sprite. ThreadRunning keeps MoreMax from starting a second animation. A close request ends
    ''' it early and leaves the sprite as it is.
    ''' </summary>
    Private Sub ThreadSpinCollect()

        ThreadRunning = True

        Dim i As Integer = 2
        With m_imageStrips(4)

            .Visible = True
            Do
                .Index = i

                System.Threading.Thread.Sleep(100)

                If ThreadCloseRequested Then

                    ThreadRunning = False
                    Return
                End If

                i += 1
            Loop Until i = 5
            .Visible = False
        End With


        ThreadRunning = False

    End Sub

    ''' <summary>Disables/Enables Buttons according to the current Credits and Bet.</summary>
    Private Sub IncreaseDecrease()

        ' Frame 0 enables a button and frame 2 disables it; More needs a credit to spend.
        If Credits > 0 Then
            m_imageStrips(1).Index = 0
        Else
            m_imageStrips(1).Index = 2
        End If

        If Credits >= MaxBet Then
            m_imageStrips(2).Index = 0
        Else
            m_imageStrips(2).Index = 2
        End If

        ' Bet Max stays disabled once the bet is already at the maximum; Spin needs a placed bet.
        If BetAmount > 0 Then
            If BetAmount = MaxBet Then m_imageStrips(2).Index = 2
            m_imageStrips(3).Index = 0
        Else
            m_imageStrips(3).Index = 2
        End If

        ' Collect is only ever enabled here; Collect itself disables it.
        If Credits > 0 OrElse BetAmount > 0 Then m_imageStrips(0).Index = 0

    End Sub

    Private Sub EvaluateWin()

        ' GameOver makes the next mouse press clear the win counter.
        GameState = State.GameOver

        ' The win is added before the next bet is taken, so winnings count toward it.
        Dim winAmount As Integer = m_checkForWin.Invoke()

        If winAmount > 0 Then

            SoundPlayWin()

            m_counters(1).Text = winAmount.ToString

            Credits += winAmount

            ' A single subtraction: Credits of 19950 plus a win of 100 gives 20050, which leaves
            ' 50 credits and adds 20000 coins to Bank.
            If Credits > MAX_CREDITS Then
                Credits -= MAX_CREDITS
                Bank += MAX_CREDITS * CDbl(m_settings.CoinValue)
            End If

            m_counters(0).Text = Credits.ToString

        End If

        ' The committed bet repeats for the next spin when Credits can pay it. With BetAmount 3,
        ' Credits of 10 become 7 and the bet stays; with Credits of 2, the bet drops to 0 and the
        ' idle marquee restarts.
        If Credits < BetAmount Then

            BetAmount = 0
            m_counters(2).Text = "0"

            Info(DEFAULT_INFO)

            DrawPayTable(-1)

            m_tmrCellFlash.Enabled = True

        Else

            Credits -= BetAmount

            m_counters(0).Text = Credits.ToString

            Info(SPIN_INFO)

        End If

        IncreaseDecrease()
        ClicksDisabled = False

        ' Checked after every spin, as Collect does after paying out.
        If Bank > 9000000.0 Then BrokeHouse()

    End Sub

    ''' <summary>
    ''' Clears the whole pay table on layer 4 and, for a column of 1 or more, redraws that column
    ''' from the pay-table image. Unlike the two-argument overload, column is 1-based here, so
    ''' DrawPayTable(BetAmount) lights the current bet's column, and 0 or -1 leaves the table empty.
    ''' Example: column 2 copies the image strip starting 30 pixels in to x = 105.
    ''' </summary>
    Private Sub DrawPayTable(ByVal column As Integer)

        Dim rctPayTable As Rectangle = New Rectangle(m_reelPoint(0).X, m_reelPoint(0).Y, m_images(6).Width, m_images(6).Height)

        Me(4).FillRectangle([Const].MAGENTA_BRUSH, rctPayTable)

        If column > 0 Then

            Me(4).DrawImage(m_images(6), m_reelPoint(column - 1).X, m_reelPoint(column - 1).Y, New Rectangle(m_reelPoint(column - 1).X - m_reelPoint(0).X, 0, REEL_WIDTH, Height), GraphicsUnit.Pixel)

        End If

        Draw(rctPayTable)

    End Sub

    ''' <summary>
    ''' Pays three equal centre symbols by that symbol's row; otherwise it pays one or two centre
    ''' symbols equal to 1 by the last two rows. The winning cell is column BetAmount - 1 at the
    ''' found row, which is also how the payout is read from PayTable.
    ''' </summary>
    Private Function EvaluateLine() As Integer

        Dim same As Boolean = True
        Dim row As Integer = -1

        Dim x As Integer = 0
        ' Compares reel 0 with reel 1 and reel 1 with reel 2, so only the first three centre
        ' symbols decide whether the line matches.
        Do

            If Reel.SymbolAt(x, ReelData.SymbolLocation.Center) <> Reel.SymbolAt(x + 1, ReelData.SymbolLocation.Center) Then

                same = False

                Exit Do
            End If

            x += 1
        Loop Until x > 1

        If same Then

            ' if all symbols are the same (i.e.blanks or a win)

            If Not Reel.Blanks Then row = Reel.SymbolAt(0, ReelData.SymbolLocation.Center)
            ' With blanks on the reels, three blanks pay nothing.
            If Reel.Blanks Then
                If Not Reel.IsBlank(Reel.SymbolAt(0, ReelData.SymbolLocation.Center)) Then row = Reel.SymbolAt(0, ReelData.SymbolLocation.Center)
            End If
        Else
            Dim cherries As Integer

            For i As Integer = 0 To Reel.ReelTotal - 1

                If Reel.SymbolAt(i, ReelData.SymbolLocation.Center) = 1 Then

                    cherries += 1
                End If
            Next i

            ' Two matches pay the second-last row and one pays the last; with 8 rows, these are
            ' rows 6 and 7.
            Select Case cherries
                Case 2

                    row = PayTable(0).Length - 2

                Case 1

                    row = PayTable(0).Length - 1

                Case Else
                    ' none found, does not matter...

            End Select
        End If

        If row > -1 Then

            ' The whole table is cleared, so only the winning cell shows while it flashes.
            DrawPayTable(-1)

            DrawPayTable(BetAmount - 1, row)

            StartPayTable()

            Return PayTable(BetAmount - 1)(row)
        Else

            Return 0
        End If

    End Function

    ''' <summary>Evaluates the line where a mixed line without blanks pays the last column.</summary>
    Private Function EvaluateMixedLine() As Integer

        Dim same As Boolean = True
        Dim row As Integer = -1

        Dim x As Integer = 0
        Do

            If Reel.SymbolAt(x, ReelData.SymbolLocation.Center) <> Reel.SymbolAt(x + 1, ReelData.SymbolLocation.Center) Then

                same = False

                Exit Do
            End If

            x += 1
        Loop Until x > 1

        ' A matching line pays its symbol's row only when the reels have blanks and the symbol is
        ' not a blank.
        If same Then

            If Reel.Blanks Then
                If Not Reel.IsBlank(Reel.SymbolAt(0, ReelData.SymbolLocation.Center)) Then row = Reel.SymbolAt(0, ReelData.SymbolLocation.Center)
            End If
        Else
            ' A mismatched line pays the last row when no centre symbol on any reel is blank.
            Dim noBlanks As Boolean = True

            For i As Integer = 0 To Reel.ReelTotal - 1

                If Reel.IsBlank(Reel.SymbolAt(i, ReelData.SymbolLocation.Center)) Then

                    noBlanks = False

                    Exit For
                End If
            Next i

            If noBlanks Then row = PayTable(0).Length - 1
        End If

        If row > -1 Then

            DrawPayTable(-1)

            DrawPayTable(BetAmount - 1, row)

            StartPayTable()

            Return PayTable(BetAmount - 1)(row)
        Else

            Return 0
        End If

    End Function

#End Region

#Region " Flash-Reel marquee (paytable) "

    Private Sub PayTableFlash(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Odd ticks erase the table and even ticks redraw the winning cell held in
        ' m_payTablePrevX/Y. The one-argument DrawPayTable leaves those fields unchanged.
        m_paytableCycles += 1

        ' The timer is paused during the tick and re-enabled at the end, so ticks cannot overlap.
        m_tmrPayTable.Enabled = False

        If (m_paytableCycles) Mod 2 = 1 Then

            DrawPayTable(-1)

        Else

            DrawPayTable(m_payTablePrevX, m_payTablePrevY)

        End If


        ' After 14 ticks, about 3.5 seconds at 250 ms, the flash stops and the bet column is shown
        ' again.
        If m_paytableCycles = 14 Then

            StopPayTable()

            DrawPayTable(BetAmount)

        Else
            m_tmrPayTable.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Each call makes a new timer, so a running flash must be stopped first, as Spin does.
    ''' </summary>
    Private Sub StartPayTable()

        m_paytableCycles = 0
        m_tmrPayTable = New Timer
        m_tmrPayTable.Interval = PAYTABLE_TIMER_INTERVAL
        AddHandler m_tmrPayTable.Tick, AddressOf PayTableFlash
        m_tmrPayTable.Enabled = True

    End Sub

    ''' <summary>
    ''' Setting the field to Nothing is what tells Spin and Dispose that the flash is over.
    ''' </summary>
    Private Sub StopPayTable()

        m_tmrPayTable.Enabled = False
        m_tmrPayTable.Dispose()
        RemoveHandler m_tmrPayTable.Tick, AddressOf PayTableFlash
        m_tmrPayTable = Nothing

    End Sub

    ''' <summary>
    ''' Erases the previously lit cell, then copies one cell of the pay-table image into place;
    ''' column is 0-based here, and -1 only erases. Source rectangles are relative to the image, and
    ''' destinations are offset by m_reelPoint. Example: column 1, row 3 copies (30, 46, 30, 14) to
    ''' (105, 50).
    ''' </summary>
    Private Sub DrawPayTable(ByVal column As Integer, ByVal row As Integer)

        Dim rctSrc, rctDst As Rectangle

        If m_payTablePrevX <> -1 Then

            If m_payTablePrevY = 0 Then

                Dim rctPayTable As Rectangle = New Rectangle(m_reelPoint(m_payTablePrevX).X, m_reelPoint(m_payTablePrevX).Y, REEL_WIDTH, REEL_HEIGHT_TOP)

                rctDst = rctPayTable

                rctSrc = rctPayTable

            Else

                Dim rctPayTable As Rectangle = New Rectangle(m_reelPoint(m_payTablePrevX).X, m_reelPoint(m_payTablePrevX).Y + REEL_HEIGHT_TOP + ((m_payTablePrevY - 1) * REEL_HEIGHT_CENTER), REEL_WIDTH, REEL_HEIGHT_CENTER)

                rctDst = rctPayTable

                rctSrc = rctPayTable

            End If

            ' Erasing fills the cell with the same brush the one-argument overload uses to clear
            ' the table.
            Me(4).FillRectangle([Const].MAGENTA_BRUSH, rctDst)

            Draw(rctDst)

        End If

        If column <> -1 Then

            If row = 0 Then

                Dim rctPayTable As Rectangle = New Rectangle(m_reelPoint(column).X - m_reelPoint(0).X, 0, REEL_WIDTH, REEL_HEIGHT_TOP)

                rctSrc = rctPayTable

                rctPayTable = New Rectangle(m_reelPoint(column).X, m_reelPoint(column).Y, REEL_WIDTH, REEL_HEIGHT_TOP)

                rctDst = rctPayTable

            Else

                Dim rctPayTable As Rectangle = New Rectangle(m_reelPoint(column).X - m_reelPoint(0).X, REEL_HEIGHT_TOP + ((row - 1) * REEL_HEIGHT_CENTER), REEL_WIDTH, REEL_HEIGHT_CENTER)

                rctSrc = rctPayTable

                rctPayTable = New Rectangle(m_reelPoint(column).X, m_reelPoint(column).Y + REEL_HEIGHT_TOP + ((row - 1) * REEL_HEIGHT_CENTER), REEL_WIDTH, REEL_HEIGHT_CENTER)

                rctDst = rctPayTable


            End If

            Me(4).DrawImage(m_images(6), rctDst, rctSrc, GraphicsUnit.Pixel)

            Draw(rctDst)

        End If

        ' Recorded for the next call's erase and for the redraw in PayTableFlash.
        m_payTablePrevY = row
        m_payTablePrevX = column

    End Sub

#End Region

#Region " Flash-Reel marquee (reel-flash) "

    ''' <summary>
    ''' Idle marquee, one step per tick: first each column is lit in turn, then every cell is lit
    ''' one at a time, row by row down each column, and then the sweep starts over. PayTable.Length
    ''' is the column count and PayTable(0).Length the row count.
    ''' </summary>
    Private Sub CellFlash(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_tmrCellFlash.Tick

        m_tmrCellFlash.Enabled = False

        If m_cellDirection Then

            ' One-based column, as the one-argument overload expects.
            DrawPayTable(m_cell.X + 1)

            m_cell.X += 1

            If m_cell.X = PayTable.Length Then

                m_cellDirection = False

                m_cell.X = 0
                m_cell.Y = 0

            End If
        Else
            ' Entering the cell phase clears the table; DrawPayTable(0) fills without drawing a
            ' column.
            If m_cell.X = 0 AndAlso m_cell.Y = 0 Then DrawPayTable(0)

            DrawPayTable(m_cell.X, m_cell.Y)

            If m_cell.Y = PayTable(0).Length - 1 Then

                m_cell.Y = 0
                m_cell.X += 1

            Else

                m_cell.Y += 1

            End If

            If m_cell.X = PayTable.Length Then

                m_cellDirection = True

                m_cell.X = 0
            End If
        End If

        m_tmrCellFlash.Enabled = True

    End Sub

#End Region

    Protected Overrides Sub Spin()

        ' Only one marquee runs at a time: the idle one before a bet, or the win flash after a
        ' spin. Either way, the table settles on the bet column.
        If m_tmrCellFlash.Enabled Then

            m_tmrCellFlash.Enabled = False

            DrawPayTable(BetAmount)

        Else

            If Not m_tmrPayTable Is Nothing Then

                StopPayTable()
                DrawPayTable(BetAmount)

            End If

        End If

        ' Disables all four buttons for the spin; EvaluateWin re-enables them.
        Dim button As Integer = 0
        Do

            m_imageStrips(button).Index = 2

            button += 1
        Loop Until button > 3

        MyBase.Spin()

    End Sub

#Region " Click Methods "

    Private Sub Collect()

        If Credits = 1 Then

            SoundPlayMoneyOutSingle()
        Else

            SoundPlayMoneyOut()
        End If

        ' Both the credits and the bet already taken from them go back to Bank at the coin value.
        ' Example: CoinValue 25, Credits 10 and BetAmount 2 add 300.
        Bank += (Credits * m_settings.CoinValue)
        Bank += (BetAmount * m_settings.CoinValue)

        Credits = 0

        If BetAmount > 0 Then BetAmount = 0

        m_counters(0).Text = Credits.ToString
        m_counters(2).Text = BetAmount.ToString

        m_imageStrips(0).Index = 2
        m_imageStrips(1).Index = 2
        m_imageStrips(2).Index = 2
        m_imageStrips(3).Index = 2

        Info(DEFAULT_INFO)

        ' BetAmount is 0 now, so this clears the table for the restarted marquee.
        DrawPayTable(BetAmount)

        m_tmrCellFlash.Enabled = True

        If Bank > 9000000.0 Then BrokeHouse()

    End Sub

    Private Sub MoreInc()

        m_imageStrips(1).Index = 0

        ' Each press moves one credit into the bet; pressing past MaxBet returns all MaxBet
        ' credits and clears the bet. Example with MaxBet 3: bets 1, 2 and 3 cost one credit each,
        ' and the fourth press refunds 3.
        BetAmount += 1

        If BetAmount > MaxBet Then

            m_tmrCellFlash.Enabled = True

            Credits += MaxBet
            BetAmount = 0

            Info(DEFAULT_INFO)

        Else

            ' Betting stops the idle marquee.
            m_tmrCellFlash.Enabled = False

            Credits -= 1

            Info(SPIN_INFO)

        End If

        m_counters(2).Text = BetAmount.ToString
        m_counters(0).Text = Credits.ToString

        IncreaseDecrease()
        DrawPayTable(BetAmount)

    End Sub

    Private Sub BetMax()

        ' We will assume that (i) Bet max is not enabled (and does nothing) when 
        ' the credits are zero

        Dim creditsUsed As Integer = MaxBet - BetAmount

        ' Tops the bet up to MaxBet from Credits, then spins at once. Example: BetAmount 1 with
        ' MaxBet 3 uses 2 credits.
        BetAmount = MaxBet
        Credits -= creditsUsed

        m_counters(2).Text = BetAmount.ToString
        m_counters(0).Text = Credits.ToString

        DrawPayTable(BetAmount)
        Spin()

    End Sub

#End Region

#Region " Function Overrides "

    Public Overrides Sub ShortCutKey(ByVal key As System.Windows.Forms.Keys)

        ' Each key acts only when its button shows frame 0, that is, enabled and not pressed.
        ' Space calls MoreMax directly, and MoreMax makes its own Bank checks.
        Select Case key

            Case Keys.C ' Collect
                If m_imageStrips(0).Index = 0 Then Collect()

            Case Keys.O ' More

                If m_imageStrips(1).Index = 0 Then MoreInc()

            Case Keys.M ' Bet Max

                If m_imageStrips(2).Index = 0 Then BetMax()

            Case Keys.S ' Spin

                If m_imageStrips(3).Index = 0 Then Spin()

            Case Keys.Space ' Special 4th button

                MoreMax()

        End Select
    End Sub

#End Region

#Region " Structures "

#Region " Settings "

    Public NotInheritable Class Settings

#Region " Construction "

        Public Sub New(ByVal slotType As SlotType, ByVal coinValue As Integer)

            m_type = slotType

            ' The coin value code selects 1, 5, 25 or 100; any other code leaves CoinValue at 0.
            Select Case coinValue

                Case 0 : m_coinValue = 1
                Case 1 : m_coinValue = 5
                Case 2 : m_coinValue = 25
                Case 3 : m_coinValue = 100
            End Select

        End Sub

#End Region

#Region " Members "

        Public Enum SlotType

            FruitSlots
            LuckySevens
            SportingChance
        End Enum

        Private m_coinValue As Integer
        Private m_type As SlotType

#End Region

#Region " Properties "

        Public ReadOnly Property CoinValue() As Integer
            Get
                Return m_coinValue
            End Get
        End Property

        Public ReadOnly Property Type() As SlotType
            Get
                Return m_type
            End Get
        End Property

#End Region

    End Class

#End Region

    ''' <summary>
    ''' Mouse press state: which sprite is held, whether a press is active, and whether the pointer
    ''' is still over that sprite.
    ''' </summary>
    Private Structure HoldState

#Region " Construction "

        Public Sub New(ByVal index As Integer)

            m_index = index
            ' A new hold starts pressed and inside the sprite.
            m_clicked = True
            m_withinBounds = True
        End Sub

#End Region

#Region " Members "

        Private m_index As Integer
        Private m_clicked As Boolean
        Private m_withinBounds As Boolean

#End Region

#Region " Properties "

        Public Property Clicked() As Boolean
            Get
                Return m_clicked
            End Get
            Set(ByVal value As Boolean)
                m_clicked = value
            End Set
        End Property

        Public Property WithinBounds() As Boolean
            Get
                Return m_withinBounds
            End Get
            Set(ByVal value As Boolean)
                m_withinBounds = value
            End Set
        End Property

        Public Property Index() As Integer
            Get
                Return m_index
            End Get
            Set(ByVal value As Integer)
                m_index = value
            End Set
        End Property

#End Region

    End Structure

#End Region

#Region " Delegates "

    ''' <summary>Facilitates checking for win.</summary>
    Private Delegate Function CheckForWin() As Integer

#End Region

End Class
End Namespace
