' Runs a roulette table in either the American or the European layout, on top of the TableGame
' base. Bet areas are loaded in order from a data resource, so fixed offsets (m_totalNumbers,
' m_sixLineTop, m_outsideTop, m_evenMoneyTop, SPECIAL_LINE_TOP) pick out each group of bets by
' index. A spin records the rebet list and starts the wheel. Its BallStopped event shows and logs
' the number, may announce it on a separate thread, and then calls CheckForWinners, which settles
' each bet, applies surrender or en prison and pays the bank. The New button clears settled areas,
' and call-bet dialogs report through InsideCommon, which places their stakes.
Imports BRARETEC.Casino.Roulette

Namespace Casino.TableGame
    Public NotInheritable Class Roulette
        Inherits TableGame

        Private WithEvents m_btnAnnounceBet As CGButton
        Private WithEvents m_wheel As Casino.Roulette.Roulette
        Private WithEvents m_btnNeighbourBet As CGButton

#Region "Enums"
        Public Enum Type
            American
            European
        End Enum

        ''' <summary>
        '''     特殊規則
        ''' </summary>
        Public Enum SpecialRule
            None
            Surrender
            EnPrison
        End Enum
#End Region

#Region "Class : Settings"
        Public NotInheritable Class Settings
            Inherits BRARETEC.Casino.TableGame.Settings

            ''' <summary>
            ''' Limit levels 0, 1 and 2 give inside minimums of 1, 5 and 25, and any other level
            ''' leaves it at 0. The inside-total minimum and the outside minimum both copy the base
            ''' BetTotalMin.
            ''' </summary>
            Public Sub New(ByVal limit As Byte, ByVal tableType As Type)
                MyBase.New(limit)
                Select Case limit
                    Case 0
                        m_betInsideMin = 1
                    Case 1
                        m_betInsideMin = 5
                    Case 2
                        m_betInsideMin = 25
                End Select
                m_betInsideTotalMin = MyBase.BetTotalMin
                m_betOutsideMin = MyBase.BetTotalMin

                ' American tables get surrender and no call bets. Any other type becomes European,
                ' with no special rule and call bets on.
                If tableType = Type.American Then
                    m_specialRule = SpecialRule.Surrender
                    m_tableType = Type.American
                    m_callBets = False
                Else
                    m_specialRule = SpecialRule.None
                    m_tableType = Type.European
                    m_callBets = True
                End If
            End Sub

            Private m_specialRule As SpecialRule
            Public Property SpecialRule() As SpecialRule
                Get
                    Return m_specialRule
                End Get
                Set(ByVal value As SpecialRule)
                    m_specialRule = value
                End Set
            End Property

            Private m_tableType As Type
            Public Property TableType() As Type
                Get
                    Return m_tableType
                End Get
                Set(ByVal value As Type)
                    m_tableType = value
                End Set
            End Property

            Private m_callBets As Boolean
            Public Property CallBets() As Boolean
                Get
                    Return m_callBets
                End Get
                Set(ByVal value As Boolean)
                    m_callBets = value
                End Set
            End Property

            ''' <summary>
            ''' 組合內注總注碼下限
            ''' </summary>
            Private m_betInsideTotalMin As Integer
            Public Property BetInsideTotalMin() As Integer
                Get
                    Return m_betInsideTotalMin
                End Get
                Set(ByVal value As Integer)
                    m_betInsideTotalMin = value
                End Set
            End Property

            ''' <summary>
            ''' 內注下限
            ''' </summary>
            Private m_betInsideMin As Integer
            Public Property BetInsideMin() As Integer
                Get
                    Return m_betInsideMin
                End Get
                Set(ByVal value As Integer)
                    m_betInsideMin = value
                End Set
            End Property

            ''' <summary>
            ''' 外注下限
            ''' </summary>
            Private m_betOutsideMin As Integer
            Public Property BetOutsideMin() As Integer
                Get
                    Return m_betOutsideMin
                End Get
                Set(ByVal value As Integer)
                    m_betOutsideMin = value
                End Set
            End Property
        End Class
#End Region

#Region "Constants"
        ''' <summary>
        ''' First of six areas, 151 to 156, that the constructor hides on a European table. There
        ''' they sit between the columns (148 to 150) and the even-money areas (157 to 162), and
        ''' they hold en-prison stakes carried into the next spin. On the American layout the same
        ''' indexes fall on dozens, columns and the first even-money area.
        ''' </summary>
        Private Const SPECIAL_LINE_TOP As Integer = 151
#End Region

#Region "Fields"
        Private m_bmpIndex As Integer
        ''' <summary>
        ''' Gap between the columns and the even-money areas: 6 on a European table, where the six
        ''' zero-line areas sit, and 0 on an American one. HandleNeighbourBet and the New button
        ''' subtract it to reach the zero-line area paired with an even-money area.
        ''' </summary>
        Private m_shiftIndex As Integer
        ''' <summary>
        ''' Count of straight-up areas, which occupy the indexes from 0 upward, so it is also the
        ''' index of the first combination area.
        ''' </summary>
        Private m_totalNumbers As Integer
        Private m_threeNumberTop As Integer
        Private m_fourNumberTop As Integer
        Private m_fiveNumberArea As Integer
        Private m_sixLineTop As Integer
        Private m_evenMoneyTop As Integer
        Private m_outsideTop As Integer
        Private m_history As ResultHistoryPanel
        Private m_resultBox As RouletteResultBox
        Private m_settings As Settings

        '內注輸入版面
        Private m_betInsidePanel As AnnounceBetDialog
        Private m_neighbourBetDialog As NeighbourBetDialog
        ''' <summary>
        ''' 中獎號碼籌碼
        ''' </summary>
        Private m_chip As Sprite

        ''' <summary>
        ''' Stakes going back to the bank on this spin: the whole stakes of winning bets plus any
        ''' surrendered halves.
        ''' </summary>
        Private m_totalBet As Double
        ''' <summary>
        ''' Winnings on top of the returned stakes, summed by HandleWinning.
        ''' </summary>
        Private m_totalWin As Double
        ''' <summary>
        ''' En-prison stakes released by a winning even-money result.
        ''' </summary>
        Private m_neighbourReturn As Double
#End Region

#Region "Constructor"
        Public Sub New(ByVal limit As Byte, ByVal tableType As Type)
            Me.New(New Settings(limit, tableType))
        End Sub

        Public Sub New(ByVal settings As Settings)
            MyBase.New(3)
            ' LoadData reads its minimums from m_settings, so the settings are stored first.
            m_settings = settings
            m_history = New ResultHistoryPanel(Me, New Rectangle(3, 36, 30, 138), 1)
            ' Twelve lines over 138 pixels give 11-pixel lines, and the twelve quick rolls below
            ' fill exactly that many.
            m_history.TotalLines = 12
            m_history.TextFont = New Font("Tahoma", 8, FontStyle.Regular)

            TableChips = CType(Globals.RM.GetObject("ChipSmall.png"), Bitmap)
            TableChipGray = CType(Globals.RM.GetObject("ChipSmallGray.png"), Bitmap)

            Me.BtnRoll.Text = "Spin"

            m_chip = New Sprite(CType(Globals.RM.GetObject("RouletteWinPuck.png"), Bitmap), 1, Me.TotalLayers, Me)

            ' WinLimit must be set here, before LoadData below, which divides it by each area's
            ' odds to get BetMax.
            Me.BetTotalMin = m_settings.BetTotalMin
            Me.BetTotalMax = m_settings.BetTotalMax
            Me.WinLimit = m_settings.WinLimit

            ' m_outsideTop is the first dozen area. Columns follow at +3..+5. Low/high, even/odd
            ' and red/black sit at +6..+11, shifted by m_shiftIndex. m_evenMoneyTop equals
            ' m_outsideTop + m_shiftIndex + 6, which is the first of those six even-money areas:
            ' 150 + 0 + 6 = 156, and 145 + 6 + 6 = 157.
            Select Case m_settings.TableType
                Case Type.American
                    Me.Text = "American Roulette"
                    m_evenMoneyTop = 156
                    LoadData(DirectCast(Globals.RM.GetObject("RouletteUSA.dat"), String))
                    Me.Background = CType(Globals.RM.GetObject("RouletteUSATable.png"), Bitmap)
                    m_shiftIndex = 0
                    m_totalNumbers = 38
                    m_threeNumberTop = 100
                    m_fourNumberTop = 116
                    m_fiveNumberArea = 138
                    m_sixLineTop = 139
                    m_outsideTop = 150

                ' m_fiveNumberArea is never set here, so it stays 0 on a European table. It is only
                ' read when the table is American.
                Case Type.European
                    Me.Text = "European Roulette"
                    m_evenMoneyTop = 157
                    LoadData(DirectCast(Globals.RM.GetObject("RouletteEuro.dat"), String))
                    Me.Background = CType(Globals.RM.GetObject("RouletteEuroTable.png"), Bitmap)
                    m_shiftIndex = 6
                    m_totalNumbers = 37
                    m_threeNumberTop = 97
                    m_fourNumberTop = 111
                    m_sixLineTop = 134
                    m_outsideTop = 145
            End Select

            m_wheel = New Casino.Roulette.Roulette(Me, m_settings.TableType)
            m_wheel.Location = New Point(176, 19)

            m_resultBox = New RouletteResultBox(m_settings.TableType)
            m_resultBox.Location = New Point(3, 4)
            m_resultBox.Parent = Me

            ' The two call-bet buttons are created together or not at all. Later code tests one of
            ' them for Nothing and then uses both.
            If m_settings.CallBets Then
                m_btnAnnounceBet = New CGButton(Me, "Ann.", New Rectangle(162, 198, 38, 20))
                m_btnNeighbourBet = New CGButton(Me, "Ngbr.", New Rectangle(202, 198, 38, 20))
            End If

            '若台面不是美式，隱藏零號區
            If m_settings.TableType <> Type.American Then
                ' Disabling as well as hiding keeps these areas out of the rebet list, even after
                ' the New button makes them visible again with en-prison stakes.
                For area As Integer = SPECIAL_LINE_TOP To SPECIAL_LINE_TOP + 5
                    BetAreas(area).Visible = False
                    BetAreas(area).Enabled = False
                Next
            End If

            ' Seeds the history with twelve QuickRoll results so the panel starts full. The result
            ' box then shows the wheel's current number.
            For idx As Integer = 0 To 11
                WriteTable(m_wheel.QuickRoll())
            Next

            m_resultBox.DisplayNumber(m_wheel.Number)

            Draw()
            Info("Place Bet")
        End Sub
#End Region

#Region "Overridden Method"
        ''' <summary>
        ''' Settles one spin. Returned stakes go into m_totalBet, winnings into m_totalWin and
        ''' en-prison releases into m_neighbourReturn; all three are reset here and added to Bank
        ''' together at the end.
        ''' </summary>
        Protected Overrides Sub CheckForWinners()
            Dim tempLose As Double
            Dim keyLight As Integer 'which bet area need to be highlighted
            Dim number As String

            m_totalBet = 0
            m_totalWin = 0
            m_neighbourReturn = 0

            Select Case m_settings.SpecialRule
                Case SpecialRule.Surrender
                    ' On 0 or 00, each even-money bet gets half its stake back. A bet of 10 shows
                    ' "Surrender: $5.00" and adds 5 to m_totalBet, and the area is set to Show so
                    ' the New button clears it.
                    If m_wheel.Number = 0 OrElse m_wheel.Number = Casino.Roulette.Roulette.DOUBLE_ZERO Then
                        For area As Integer = m_evenMoneyTop To m_evenMoneyTop + 5
                            If BetAreas(area).Bet > 0 Then
                                BetAreas(area).Result = New String() {"Surrender: $" & (BetAreas(area).Bet / 2).ToString("N2")}
                                m_totalBet += BetAreas(area).Bet / 2
                                BetAreas(area).State = BetAreaState.Show
                            End If
                        Next
                    End If

                Case SpecialRule.EnPrison
                    ' tempLose holds the stake locked on the previous spin. BetLocked is rebuilt
                    ' below and stays above 0 only when this spin is 0.
                    tempLose = BetLocked
                    BetLocked = 0

                    If m_wheel.Number = 0 Then
                        ' Only 0 starts en prison here. A second zero loses the stakes already in
                        ' prison, which sit on the zero-line areas.
                        For area As Integer = SPECIAL_LINE_TOP To SPECIAL_LINE_TOP + 5
                            '清除零號區的注
                            If BetAreas(area).Bet > 0 Then
                                BetAreas(area).Bet = 0
                                BetAreas(area).State = BetAreaState.None
                                BetAreas(area).Visible = False
                            End If
                        Next

                        '計算入獄的金額
                        For area As Integer = m_evenMoneyTop To m_evenMoneyTop + 5
                            ' Locked stakes are marked Stand, not Show, so the New button's sweep
                            ' skips them and moves them to the zero-line areas instead.
                            If BetAreas(area).Bet > 0 Then
                                BetLocked += BetAreas(area).Bet
                                BetAreas(area).Result = New String() {"En Prison: $" & BetAreas(area).Bet.ToString("N2")}
                                BetAreas(area).State = BetAreaState.Stand
                            End If
                        Next
                    End If
            End Select

            'check inside bet
            keyLight = m_wheel.Number
            If BetAreas(keyLight).Bet > 0 Then
                HandleWinning(keyLight)
            End If

            m_chip.Location = New Point(BetAreas(keyLight).ChipLocation.X + 4, BetAreas(keyLight).ChipLocation.Y + 4)
            m_chip.Visible = True

            If m_wheel.Number = Casino.Roulette.Roulette.DOUBLE_ZERO Then
                number = " 00"
            Else
                number = " " & m_wheel.Number
            End If

            ' Each number is matched with a leading space and either a following comma or the end
            ' of the text, so " 7" matches the number 7 but never 17 or 27.
            For area As Integer = m_totalNumbers To m_sixLineTop
                If BetAreas(area).Text.IndexOf(number & ",") > -1 OrElse _
                    BetAreas(area).Text.IndexOf(number, BetAreas(area).Text.Length - number.Length) > -1 Then
                    If BetAreas(area).Bet > 0 Then
                        HandleWinning(area)
                    End If
                End If
            Next

            ' The American five-number area (m_fiveNumberArea) is one of the combinations above,
            ' so the loop pays it when one of its numbers comes, and only then.

            '列注(1-36)
            For area As Integer = 6 To 36 Step 3
                ' Each six-line covers area - 5 to area, so a number can hit two lines. For
                ' example, 7 falls in both 4 to 9 and 7 to 12, giving m_sixLineTop + 1 and
                ' m_sixLineTop + 2.
                If (m_wheel.Number >= area - 5 AndAlso m_wheel.Number <= area) Then
                    keyLight = m_sixLineTop + (area - 6) \ 3
                    If BetAreas(keyLight).Bet > 0 Then
                        HandleWinning(keyLight)
                    End If
                End If
            Next

            ' Outside and even-money bets all lose on 0 and 00, apart from the surrender refund
            ' above.
            If m_wheel.Number <> 0 AndAlso m_wheel.Number <> Casino.Roulette.Roulette.DOUBLE_ZERO Then
                '雙單
                keyLight = m_outsideTop + m_shiftIndex + 8 + (m_wheel.Number Mod 2)
                ' Even numbers land on +8 and odd numbers on +9: 17 on a European table gives 145
                ' + 6 + 8 + 1 = 160.
                If BetAreas(keyLight).Bet > 0 Then
                    HandleWinning(keyLight)
                End If
                ' Each winning even-money result also frees any en-prison stake paired with it.
                m_neighbourReturn += HandleNeighbourBet(keyLight)

                '顏色
                If Casino.Roulette.Roulette.IsBlack(m_settings.TableType, m_wheel.Number) Then
                    keyLight = m_outsideTop + m_shiftIndex + 11 '黑
                Else
                    keyLight = m_outsideTop + m_shiftIndex + 10 '紅
                End If
                If BetAreas(keyLight).Bet > 0 Then
                    HandleWinning(keyLight)
                End If
                m_neighbourReturn += HandleNeighbourBet(keyLight)

                '大小
                If m_wheel.Number <= 18 Then
                    keyLight = m_outsideTop + m_shiftIndex + 6 '小
                Else
                    keyLight = m_outsideTop + m_shiftIndex + 7
                End If
                If BetAreas(keyLight).Bet > 0 Then
                    HandleWinning(keyLight)
                End If
                m_neighbourReturn += HandleNeighbourBet(keyLight)

                '打注
                If m_wheel.Number <= 12 Then
                    keyLight = m_outsideTop
                ElseIf m_wheel.Number <= 24 Then
                    keyLight = m_outsideTop + 1
                Else
                    keyLight = m_outsideTop + 2
                End If

                If BetAreas(keyLight).Bet > 0 Then
                    HandleWinning(keyLight)
                End If

                '行注(欄注)
                If (m_wheel.Number - 1) Mod 3 = 0 Then
                    ' Numbers 1, 4, 7 and so on give the first column (+3), numbers 2, 5, 8 and so
                    ' on the second (+4), and multiples of 3 the third (+5).
                    keyLight = m_outsideTop + 3
                ElseIf (m_wheel.Number - 2) Mod 3 = 0 Then
                    keyLight = m_outsideTop + 4
                Else
                    keyLight = m_outsideTop + 5
                End If

                If BetAreas(keyLight).Bet > 0 Then
                    HandleWinning(keyLight)
                End If
            End If

            ' Under en prison, the loss adds the stake released from the previous prison
            ' (tempLose) and leaves out whatever is newly locked or returned. A bet of 20 on red
            ' hit by zero gives 20 + 0 - 0 - 20 - 0 = 0 lost for now.
            If m_settings.SpecialRule = SpecialRule.EnPrison Then
                ResultInfo = New String() {"Win: $" & m_totalWin.ToString("N2") & ", Lose: $" & (BetTotal + tempLose - m_totalBet - BetLocked - m_neighbourReturn).ToString("N2"), _
                    "En Prison: $" & BetLocked.ToString("N2") & ", Return: $" & m_neighbourReturn.ToString("N2")}
            Else
                ResultInfo = New String() {"Win: $" & m_totalWin.ToString("N2"), "Lose: $" & (BetTotal - m_totalBet).ToString("N2")}
            End If

            ' A straight-up bet of 5 at odds 35 adds 175 to m_totalWin and 5 to m_totalBet, so the
            ' bank grows by 180.
            Bank += m_totalWin + m_totalBet + m_neighbourReturn
        End Sub

        ''' <summary>
        ''' Called only for winning even-money areas. Under en prison it checks the zero-line area
        ''' m_shiftIndex below, where the New button parked a locked stake, and returns that stake
        ''' for the bank. Otherwise, or when nothing is parked there, it returns 0.
        ''' </summary>
        Private Function HandleNeighbourBet(ByVal key As Integer) As Double
            If m_settings.SpecialRule = SpecialRule.EnPrison Then
                key = key - m_shiftIndex
                If BetAreas(key).Bet > 0 Then
                    BetAreas(key).State = BetAreaState.Show
                    BetAreas(key).Result = New String() {"Return: $ " & BetAreas(key).Bet.ToString("N2")}
                    Return BetAreas(key).Bet
                End If
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Pays one winning area: the win is Bet times Odds, and the stake is also counted in
        ''' m_totalBet so it goes back with the win. The chip switches to frame 2, and the area
        ''' shows its result until the New button is pressed.
        ''' </summary>
        Private Sub HandleWinning(ByVal key As Integer)
            Dim win As Double

            With BetAreas(key)
                win = .Bet * .Odds
                .State = BetAreaState.Show
                .Chip.Index = 2
                m_totalWin += win
                .Result = New String() {"Bet win: $" & win.ToString("N0")}
                m_totalBet += .Bet
            End With
        End Sub

        ''' <summary>
        ''' Runs before the wheel spins. Call-bet dialogs stay locked out until the New button, and
        ''' the rebet list keeps only enabled areas, so hidden zero-line areas holding en-prison
        ''' stakes are not rebet.
        ''' </summary>
        Private Sub Roulette_ButtonRoll_Clicked() Handles MyBase.ButtonRoll_Clicked
            If m_btnAnnounceBet IsNot Nothing Then
                m_btnAnnounceBet.Enabled = False
                m_btnNeighbourBet.Enabled = False
            End If

            ReBet.Clear()
            For idx As Integer = 0 To BetAreas.Length - 1
                If BetAreas(idx).Bet > 0 AndAlso BetAreas(idx).Enabled Then
                    ReBet.Add(idx, BetAreas(idx).Bet)
                End If
            Next

            m_resultBox.DisplayNumber(-1)

            'start
            m_wheel.Roll()
        End Sub

        ''' <summary>
        ''' Zero and double zero are centred in green, black numbers sit left in yellow and red
        ''' numbers sit right in red, so the history reads as three columns.
        ''' </summary>
        Private Sub WriteTable(ByVal number As Integer)
            If number = 0 OrElse number = Casino.Roulette.Roulette.DOUBLE_ZERO Then
                If number = 0 Then
                    m_history.Add("0", Color.Green, HorizontalAlignment.Center)
                Else
                    m_history.Add("00", Color.Green, HorizontalAlignment.Center)
                End If
            Else
                If Casino.Roulette.Roulette.IsBlack(m_settings.TableType, number) Then
                    m_history.Add(number.ToString(), Color.Yellow, HorizontalAlignment.Left)
                Else
                    m_history.Add(number.ToString(), Color.Red, HorizontalAlignment.Right)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Prepares the next round. Under en prison, each locked even-money stake moves with a
        ''' fresh chip onto its zero-line area, m_shiftIndex lower. Both areas are then set to None
        ''' so the sweep below leaves them alone.
        ''' </summary>
        Private Sub Roulette_ButtonNew_Clicked() Handles MyBase.ButtonNew_Clicked
            m_chip.Visible = False

            Dim shiftIndex As Integer
            Dim idx As Integer

            '將零區的注轉到outside
            If m_settings.SpecialRule = SpecialRule.EnPrison Then
                For area As Integer = m_evenMoneyTop To m_evenMoneyTop + 5
                    If BetAreas(area).Bet > 0 AndAlso _
                        BetAreas(area).State = BetAreaState.Stand Then
                        shiftIndex = area - m_shiftIndex
                        With BetAreas(shiftIndex)
                            .Bet = BetAreas(area).Bet
                            .Chip = New Sprite(TableChips, 4, .ChipLayer, Me)
                            .Chip.Location = .ChipLocation
                            .State = BetAreaState.None
                            .Visible = True
                        End With
                        BetAreas(area).Bet = 0
                        BetAreas(area).State = BetAreaState.None
                    End If
                Next
            End If

            ' The sweep only touches areas that CheckForWinners marked Show. Those holding a stake
            ' have it zeroed, and the rest lose their chip sprite.
            For idx = 0 To BetAreas.Length - 1
                If BetAreas(idx).State = BetAreaState.Show Then
                    If BetAreas(idx).Bet > 0 Then
                        BetAreas(idx).Bet = 0
                    Else
                        BetAreas(idx).Chip.Delete()
                        BetAreas(idx).Chip = Nothing
                    End If
                    BetAreas(idx).State = BetAreaState.None
                End If
            Next

            If Me.m_btnAnnounceBet IsNot Nothing Then
                m_btnAnnounceBet.Enabled = True
                m_btnNeighbourBet.Enabled = True
            End If
        End Sub

        ''' <summary>
        ''' The number is shown and logged first. The voice then starts on its own thread, and only
        ''' after that are bets settled and displayed.
        ''' </summary>
        Private Sub m_wheel_BallStopped() Handles m_wheel.BallStopped
            m_resultBox.DisplayNumber(m_wheel.Number)
            WriteTable(m_wheel.Number)

            If Globals.Voices Then
                Me.Thread = New System.Threading.Thread(AddressOf announceNumber)
                Me.Thread.Start()
            End If

            CheckForWinners()
            DisplayWinners()
        End Sub

        ''' <summary>
        ''' Runs on the thread started when the ball stops, and reads m_wheel.Number from that
        ''' thread. ThreadRunning stays True for the whole announcement.
        ''' </summary>
        Private Sub announceNumber()
            Me.ThreadRunning = True

            Dim number As String

            If m_wheel.Number = 0 Then
                number = "0"
            ElseIf m_wheel.Number = Casino.Roulette.Roulette.DOUBLE_ZERO Then
                number = "00"
            Else
                number = m_wheel.Number.ToString
            End If

            ' The clip name is "v" plus the number text. For non-zero numbers, "vBlack" or "vRed"
            ' follows.
            VoicePlay("v" & number, True)

            If number <> "0" AndAlso _
                number <> "00" Then
                If Casino.Roulette.Roulette.IsBlack(m_settings.TableType, m_wheel.Number) Then
                    VoicePlay("vBlack", False)
                Else
                    VoicePlay("vRed", False)
                End If
            End If

            Me.ThreadRunning = False
        End Sub
#End Region

        ''' <summary>
        ''' Only one call-bet dialog exists at a time. InsideCommon tells which one sent Result by
        ''' checking m_neighbourBetDialog for Nothing, so the other one must be disposed and set to
        ''' Nothing first.
        ''' </summary>
        Private Sub m_btnAnnounceBet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnAnnounceBet.Click
            If m_betInsidePanel Is Nothing Then
                If m_neighbourBetDialog IsNot Nothing Then
                    RemoveHandler m_neighbourBetDialog.Result, AddressOf InsideCommon
                    m_neighbourBetDialog.Dispose()
                    m_neighbourBetDialog = Nothing
                End If
                m_betInsidePanel = New AnnounceBetDialog(Me, Me.BetTotalMax)
                AddHandler m_betInsidePanel.Result, AddressOf InsideCommon
                m_betInsidePanel.BetInput.Minimum = m_settings.BetInsideMin
                m_betInsidePanel.BringToFront()
            Else
                m_betInsidePanel.Enabled = True
                m_betInsidePanel.Focus()
            End If
        End Sub

        Private Sub m_btnNeighbourBet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnNeighbourBet.Click
            If m_neighbourBetDialog Is Nothing Then
                If m_betInsidePanel IsNot Nothing Then
                    RemoveHandler m_betInsidePanel.Result, AddressOf InsideCommon
                    m_betInsidePanel.Dispose()
                    m_betInsidePanel = Nothing
                End If
                ' The neighbour dialog is capped by the BetMax of straight-up area 0, while the
                ' announce dialog is capped by the table's BetTotalMax.
                m_neighbourBetDialog = New NeighbourBetDialog(Me, BetAreas(0).BetMax)
                AddHandler Me.m_neighbourBetDialog.Result, AddressOf InsideCommon
                m_neighbourBetDialog.BetAmount.Minimum = m_settings.BetInsideMin
                m_neighbourBetDialog.BringToFront()
            Else
                m_neighbourBetDialog.Enabled = True
                m_neighbourBetDialog.Focus()
            End If
        End Sub

        ''' <summary>
        ''' Places the stakes from whichever call-bet dialog raised Result. A cancelled dialog
        ''' places nothing.
        ''' </summary>
        Private Sub InsideCommon()
            InputPanel.Enabled = False
            Parent.Focus()

            Dim tempBank As Double = Bank
            Dim announceData As AnnounceBetDialog.BetData
            Dim areaIndex As Integer
            Dim number As String
            Dim numberCount, doubledAt, stake As Integer

            Dim neighbourData As NeighbourBetDialog.BetData
            Dim area, bet As Integer

            If m_neighbourBetDialog Is Nothing Then
                If m_betInsidePanel.Outcome = System.Windows.Forms.DialogResult.Cancel Then Exit Sub

                announceData = CType(m_betInsidePanel.Data, AnnounceBetDialog.BetData)

                ' Each entry costs announceData.Bet, and an entry is skipped when the bank cannot
                ' cover that amount.
                For Each number In announceData.Numbers
                    If announceData.Bet <= Bank Then
                        numberCount = number.Split(","c).Length
                        bet = announceData.Bet

                        ' A single number is its own straight-up index. Longer entries are looked
                        ' up by text, starting at 37, 97 or 111 for two, three or more numbers;
                        ' these match the European m_totalNumbers, m_threeNumberTop and
                        ' m_fourNumberTop.
                        If numberCount = 1 Then
                            areaIndex = Integer.Parse(number)
                        Else
                            Select Case numberCount
                                Case 2
                                    areaIndex = 37
                                Case 3
                                    areaIndex = 97
                                Case Else
                                    areaIndex = 111
                            End Select

                            ' A "(x2)" suffix doubles the stake. The cut at doubledAt - 1 also drops the
                            ' space before it, so the remaining text matches area text.
                            doubledAt = number.IndexOf("(x2)")
                            If doubledAt > -1 Then
                                bet *= 2
                                number = number.Substring(0, doubledAt - 1)
                            End If

                            ' The first area whose text contains the entry is used. The search
                            ' stops at 133, just before 134, the first European six-line area.
                            For areaIndex = areaIndex To 133
                                If BetAreas(areaIndex).Text.IndexOf(number) > -1 Then
                                    Exit For
                                End If
                            Next
                        End If

                        ' CheckIfMaxLimit decides the stake actually placed, and a result of 0
                        ' places nothing.
                        stake = CheckIfMaxLimit(bet, BetAreas(areaIndex))

                        ' The bank must cover the stake itself, doubled where the entry says so.
                        If stake > 0 AndAlso stake <= Bank Then
                            ' A chip sprite is created only with an area's first stake; later
                            ' stakes add to the same area.
                            If BetAreas(areaIndex).Bet = 0 Then
                                BetAreas(areaIndex).Chip = New Sprite(TableChips, 4, BetAreas(areaIndex).ChipLayer, Me)
                                BetAreas(areaIndex).Chip.Location = BetAreas(areaIndex).ChipLocation
                            End If
                            BetAreas(areaIndex).Bet += stake
                            Bank = Bank - stake
                            BetTotal = BetTotal + stake
                        End If
                    End If
                Next
            Else
                If Me.m_neighbourBetDialog.Outcome = System.Windows.Forms.DialogResult.Cancel Then Exit Sub

                neighbourData = CType(m_neighbourBetDialog.Data, NeighbourBetDialog.BetData)

                ' Neighbour entries are already area indexes, so no text search is needed.
                For Each area In neighbourData.Numbers
                    If neighbourData.Bet <= Bank Then
                        stake = CheckIfMaxLimit(neighbourData.Bet, BetAreas(area))
                        If stake > 0 Then
                            If BetAreas(area).Bet = 0 Then
                                BetAreas(area).Chip = New Sprite(TableChips, 4, BetAreas(area).ChipLayer, Me)
                                BetAreas(area).Chip.Location = BetAreas(area).ChipLocation
                            End If
                            BetAreas(area).Bet += stake
                            Bank = Bank - stake
                            BetTotal = BetTotal + stake
                        End If
                    End If
                Next
            End If

            ' Comparing against the bank at entry tells whether any stake was placed. Only then do
            ' the chip sound, the total and the buttons update, with Rebet swapping for Spin.
            If tempBank <> Bank Then
                SoundPlayChip()
                Info(Globals.[Const].TOTAL & BetTotal.ToString("N2"))

                If BtnRebet.Visible Then
                    BtnRebet.Visible = False
                    BtnRoll.Visible = True
                End If
                If Not BtnClearBets.Visible Then
                    BtnClearBets.Visible = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each line becomes one area, in order, so line order sets the indexes that the offsets
        ''' rely on. Fields are separated by "|": text, then rectangle x, y, width and height, then
        ''' chip x and y, then two more integers. Width and height get 1 added, so the rectangle
        ''' includes its last pixel. Every line needs all nine fields, the last line included, so an
        ''' empty trailing line throws.
        ''' </summary>
        Protected Sub LoadData(ByVal data As String)
            Dim lines() As String = data.Split(Char.Parse(vbLf))
            Dim areas(lines.Length - 1) As BetArea
            Dim col(7) As String
            For idx As Integer = 0 To lines.Length - 1
                lines(idx) = lines(idx).TrimEnd(vbCr)
                col = lines(idx).Split("|")
                areas(idx) = New BetArea(New Rectangle(Integer.Parse(col(1)), Integer.Parse(col(2)), Integer.Parse(col(3)) + 1, Integer.Parse(col(4)) + 1), New Point(Integer.Parse(col(5)), Integer.Parse(col(6))), col(0), New Integer() {Integer.Parse(col(7)), 1}, Integer.Parse(col(8)))

                ' The dozens, columns and even-money areas (from 145 on the European table, from
                ' 150 on the American) use the outside minimum. All others use the inside minimum.
                If idx >= If(m_settings.TableType = Type.European, 145, 150) Then
                    areas(idx).BetMin = m_settings.BetOutsideMin
                Else
                    areas(idx).BetMin = m_settings.BetInsideMin
                End If

                If (areas(idx)(0) <> 0) Then
                    ' Caps each area so its win stays within WinLimit: a WinLimit of 10000 at odds
                    ' 35 gives Floor(285.7) = 285.
                    areas(idx).BetMax = Math.Floor(WinLimit / areas(idx).Odds)
                End If
            Next

            Me.BetAreas = areas
        End Sub

        ''' <summary>
        ''' After the base checks, enforces the combined inside minimum. The outside range is summed
        ''' (145 to 162 on a European table, which includes the hidden zero-line areas, or 150 to
        ''' 161 on an American one), and the rest of BetTotal counts as inside. With a minimum of 5,
        ''' an inside total of 3 is refused while 0 passes, so outside-only bets are allowed.
        ''' </summary>
        Protected Overrides Function PreRollCheckPassed() As Boolean
            If MyBase.PreRollCheckPassed() = False Then
                Return False
            End If

            If m_settings.BetInsideTotalMin > 1 Then
                Dim betInside As Double
                Dim overall As Double
                If m_settings.TableType = Type.European Then
                    For idx As Integer = 145 To 162
                        betInside += BetAreas(idx).Bet
                    Next
                Else
                    For idx As Integer = 150 To 161
                        betInside += BetAreas(idx).Bet
                    Next
                End If

                overall = BetTotal - betInside

                If overall > 0 AndAlso _
                    overall < m_settings.BetInsideTotalMin Then
                    MsgBox("Minimum inside bet: $" & m_settings.BetInsideTotalMin & vbCrLf & _
                           "Current amount: $" & overall)
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Disposes the wheel, the history panel, any open call-bet dialog and each child control
        ''' before the base class.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            m_wheel.Dispose()
            m_history.Dispose()
            If m_betInsidePanel IsNot Nothing Then
                m_betInsidePanel.Dispose()
            End If
            If Me.m_neighbourBetDialog IsNot Nothing Then
                Me.m_neighbourBetDialog.Dispose()
            End If

            For Each ctrl As Control In Me.Controls
                ctrl.Dispose()
                ctrl = Nothing
            Next

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Maps A, C, N, R and S to the same handlers as the buttons, acting only while the
        ''' matching button is enabled or visible. N opens the neighbour dialog on call-bet tables
        ''' and starts a new game on other tables.
        ''' </summary>
        Public Overrides Sub ShortCutKey(ByVal key As System.Windows.Forms.Keys)
            Select Case key
                Case Keys.A
                    If m_btnAnnounceBet IsNot Nothing AndAlso _
                        m_btnAnnounceBet.Enabled Then m_btnAnnounceBet_Click(Nothing, Nothing)
                Case Keys.C
                    If BtnClearBets.Visible Then BtnClearBets_Click(Nothing, Nothing)
                Case Keys.N
                    If m_btnNeighbourBet IsNot Nothing Then
                        If m_btnNeighbourBet.Enabled Then m_btnNeighbourBet_Click(Nothing, Nothing)
                    Else
                        If BtnNewGame.Visible Then BtnNewGame_Click(Nothing, Nothing)
                    End If
                Case Keys.R
                    If BtnRebet.Visible Then BtnRebet_Click(Nothing, Nothing)
                Case Keys.S
                    If BtnRoll.Visible Then BtnRoll_Click(Nothing, Nothing)
            End Select
        End Sub

    End Class
End Namespace
