#Region "Imports"

Imports System
Imports System.Drawing
Imports System.Windows.Forms

#End Region

#Region "NeighbourBet"

Namespace Casino.Roulette
    Partial Friend NotInheritable Class NeighbourBet
        Inherits CGDialog

#Region "NeighbourBet.Constructor"

        'Constructor
        Public Sub New(ByVal parentGame As Game, ByVal straightUpMax As Integer)
            MyBase.New("NeightbourBet")

            Me.Parent = parentGame
            ' Hidden while the child controls are added, then shown again once layout is done.
            Me.Visible = False

            'Setup class.
            With Me
                .Bounds = New Rectangle(0, 20, 240, 156)

                'Neighbours:
                With New Label
                    .Parent = Me
                    .Bounds = New Rectangle(4, 10, 72, 20)
                    .Text = "Neighbours:"
                End With

                '# of neighbours
                With m_nudNeighbours
                    .Bounds = New Rectangle(76, 8, 60, 20)
                    ' Allowing 1 to 4 neighbours per side keeps the cover between 3 and 9 numbers.
                    .Maximum = New Decimal(4)
                    .Minimum = New Decimal(1)
                    .Value = New Decimal(1)
                    .Parent = Me
                End With

                'Number: label
                With New Label
                    .Bounds = New Rectangle(22, 34, 48, 20)
                    .Text = "Number:"
                    .Parent = Me
                End With

                'RouletteResult control: made first, since setting the trackbar below raises its
                'ValueChanged, which shows the number in this box.
                m_resultBox = New RouletteResultBox(TableGame.Roulette.Type.European)

                'Selected number
                With m_tbrNumber
                    .Bounds = New Rectangle(68, 32, 105, 32)
                    ' Trackbar positions 1 to 37 stand for wheel numbers 0 to 36, and every reader
                    ' subtracts 1 before using the value.
                    .Maximum = 37
                    .Minimum = 1
                    .TickFrequency = 0
                    .Value = 1
                    .Parent = Me
                End With

                With m_resultBox
                    .Location = New Point(184, 32)
                    .Parent = Me
                End With

                'List of neighbours
                With lblNeighbours
                    .Bounds = New Rectangle(76, 64, 152, 16)
                    .Parent = Me
                    .Font = New Font("Tahoma", 8.0!, FontStyle.Bold)
                End With

                'Bet: label
                With New Label
                    .Bounds = New Rectangle(44, 80, 24, 14)
                    .Text = "Bet:"
                    .Parent = Me
                End With

                'Dollar sign
                With New Label
                    .Bounds = New Rectangle(44, 98, 16, 14)
                    .Text = "$"
                    .Parent = Me
                End With

                'Dollar value.
                With nudBet
                    .Parent = Me
                    .Bounds = New Rectangle(56, 96, 60, 20)

                    ' Maximum is set before Value because NumericUpDown rejects a Value above
                    ' Maximum. The game's current bet is cut down to the straight-up limit.
                    .Maximum = New Decimal(straightUpMax)

                    If New Decimal(parentGame.Bet) > .Maximum Then
                        .Value = .Maximum
                    Else
                        .Value = New Decimal(parentGame.Bet)
                    End If

                    'Send to front
                    .BringToFront()
                End With

                'Times: label
                With New Label
                    .Bounds = New Rectangle(120, 98, 16, 16)
                    .Parent = Me
                    .Text = "x"
                    ' The "x" label overlaps the chip total box, so it goes behind it. The "="
                    ' label does the same for the total box.
                    .SendToBack()
                End With

                'Chips: label
                With New Label
                    .Bounds = New Rectangle(132, 80, 38, 14)
                    .Text = "Chips:"
                    .Parent = Me
                End With

                'Chips: Value
                With m_tbxChipTotal
                    .Bounds = New Rectangle(132, 96, 24, 20)
                    .ReadOnly = True
                    .Parent = Me
                    .BringToFront()
                End With

                '= Label
                With New Label
                    .Bounds = New Rectangle(158, 98, 16, 16)
                    .Parent = Me
                    .Text = "="
                    .SendToBack()
                End With

                'Bet total: label
                With New Label
                    .Bounds = New Rectangle(172, 80, 48, 14)
                    .Text = "Total:"
                    .Parent = Me
                End With

                'Total bet amount.
                With m_tbxBetTotal
                    .Parent = Me
                    .Bounds = New Rectangle(172, 96, 60, 20)
                    .ReadOnly = True
                    .BringToFront()
                End With

                'Cancel
                m_btnCancel = New CGButton(Me, "Cancel", New Rectangle(80, 128, 70, 20))

                'OK
                m_btnOK = New CGButton(Me, "OK", New Rectangle(160, 128, 70, 20))

                .Visible = True
            End With

            Me.FindNeighbours()
            ' The handlers are called directly so the label, chip count and total are filled even
            ' when setting the initial values raised no ValueChanged. This handler writes
            ' m_tbxChipTotal before it calls nudBet_ValueChanged, which parses that text.
            Me.m_nudNeighbours_ValueChanged(Nothing, Nothing)
            Me.m_tbrNumber_ValueChanged(Nothing, Nothing)

            ' Starting on the trackbar does not raise nudControl_GotFocus, so the parent's
            ' background panel is not enabled on opening.
            Me.m_tbrNumber.Focus()
        End Sub

#End Region

#Region "NeighbourBet.Private"

        'Private Methods

        'Confirm button clicked.
        Private Sub m_btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnOK.Click
            'Disable window.
            Me.Enabled = False

            'Set result to OK.
            Me.CurrentOutcome = Windows.Forms.DialogResult.OK
        End Sub

        'Cancel button clicked.
        Private Sub m_btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnCancel.Click
            'Disable the window.
            Me.Enabled = False

            ' The window is already disabled here, so no further input reaches the dialog once the
            ' result is set.
            Me.CurrentOutcome = Windows.Forms.DialogResult.Cancel
        End Sub

        '# of neighbours.
        Private WithEvents m_nudNeighbours As New NumericUpDown

        'Selected number.
        Private WithEvents m_tbrNumber As New TrackBar

        'RouletteResultBox - displays the roulette numbers on the wheel based on 
        'the number input in m_tbrNumber
        Private m_resultBox As RouletteResultBox

        'Bet amount
        Friend WithEvents nudBet As New NumericUpDown

        Private lblNeighbours As New Label 'list of neighbours

        ''' <summary>
        ''' Holds the chip count 2n+1 as text, and nudBet_ValueChanged parses it to compute the
        ''' total.
        ''' </summary>
        Private m_tbxChipTotal As New TextBox

        Private m_tbxBetTotal As New TextBox     'Chips * bet displayed here.

        Private WithEvents m_btnOK As CGButton

        Private WithEvents m_btnCancel As CGButton

        'm_nudNeighbours change.
        Private Sub m_nudNeighbours_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_nudNeighbours.ValueChanged
            'Find neighbours.
            Me.FindNeighbours()

            'Set chips total
            Dim tmpChipTotal As Integer

            ' One chip per covered number: 1 neighbour gives 3 chips, and 4 neighbours give 9.
            tmpChipTotal = CInt((Me.m_nudNeighbours.Value * 2) + 1)
            Me.m_tbxChipTotal.Text = tmpChipTotal.ToString

            'Set the dollar value of the BetAmount.
            Me.nudBet_ValueChanged(Nothing, Nothing)
        End Sub

        'Track bar value changed
        Private Sub m_tbrNumber_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_tbrNumber.ValueChanged
            'Display the numbers at each of the individual points
            Me.m_resultBox.DisplayNumber(CInt(m_tbrNumber.Value - 1))

            'Find neighbours of m_tbrNumber.Value.
            Me.FindNeighbours()
        End Sub

        'Find the neighbours of m_tbrNumber.Value
        Private Sub FindNeighbours()
            Dim i, j, tmp As Integer

            ' Cleared first because the text is built by appending, so each call rebuilds it. It
            ' stays empty when no wheel slot matches the selected number.
            lblNeighbours.Text = ""

            For i = 0 To Wheel.Numbers(TableGame.Roulette.Type.European).Length - 1

                'Find the number being selected against.
                If Wheel.Numbers(TableGame.Roulette.Type.European)(i) = (Me.m_tbrNumber.Value - 1) Then
                    ' Walks from n wheel slots before the match to n slots after it, so the label
                    ' lists 2n+1 numbers in wheel order with the selected number in the middle.
                    For j = -CInt(Me.m_nudNeighbours.Value) To CInt(Me.m_nudNeighbours.Value)
                        'Find the neighbour being selected
                        tmp = i + j

                        'ensures the correct index returned.
                        If tmp < 0 Then
                            ' With at most 4 neighbours, tmp is never below -4, so one wrap of 37
                            ' brings it back into the 37-slot European order. For example, a match
                            ' at index 0 with 2 neighbours gives indexes 35, 36, 0, 1, 2.
                            tmp = tmp + 37
                            Me.lblNeighbours.Text = Me.lblNeighbours.Text & Wheel.Numbers(TableGame.Roulette.Type.European)(tmp) & " "
                        Else
                            ' Wraps past the end the same way: index 36 plus 2 gives 38 Mod 37 =
                            ' 1.
                            Me.lblNeighbours.Text = Me.lblNeighbours.Text & Wheel.Numbers(TableGame.Roulette.Type.European)(tmp Mod 37) & " "
                        End If
                    Next j

                    ' Drops the separator after the last number, so Numbers and Data can split on
                    ' single spaces without getting an empty token.
                    Me.lblNeighbours.Text = Me.lblNeighbours.Text.TrimEnd(New Char() {" "c})
                    Exit For
                End If
            Next i
        End Sub

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            Dim ctl As Control
            For Each ctl In Me.Controls
                ctl.Dispose()
                ctl = Nothing
            Next ctl

            Call MyBase.Dispose(disposing)
        End Sub

        'Bet changed
        Private Sub nudBet_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudBet.ValueChanged
            'Set chip total value
            ' Value, not Text: the edit text changes only after ValueChanged.
            Me.m_tbxBetTotal.Text = "$" & (CInt(Me.nudBet.Value) * Int32.Parse(Me.m_tbxChipTotal.Text))
        End Sub

        'Control receives focus.
        Private Sub nudControl_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles m_nudNeighbours.GotFocus, nudBet.GotFocus
            'Enable the background behind the MasterWindow.
            Me.Parent.InputPanel.Enabled = True
        End Sub

        'Control loses focus.
        Private Sub nudControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles m_nudNeighbours.LostFocus, nudBet.LostFocus
            'Disable the background behind the MasterWindow.
            If Me.Parent.InputPanel.Enabled = True Then
                ' Undoes nudControl_GotFocus, so the input panel stays enabled only while one of
                ' the two up-down controls has focus.
                Me.Parent.InputPanel.Enabled = False
            End If
        End Sub
#End Region

#Region "NeighbourBet.Public"

        'Public Members

        'Returns the numbers that were selected to make this bet.
        Public Function Numbers() As Integer()
            Dim tmp As String
            Dim tmpSplit() As String
            Dim iNumbers() As Integer
            Dim i As Integer

            tmp = Me.lblNeighbours.Text
            ' Each token is one number from lblNeighbours, 2n+1 in all. An empty label splits into
            ' one empty token, which Int32.Parse rejects with a FormatException.
            tmpSplit = tmp.Split(" ".ToCharArray)

            ReDim iNumbers(tmpSplit.Length - 1)
            For i = 0 To tmpSplit.Length - 1
                iNumbers(i) = Int32.Parse(tmpSplit(i))
            Next i

            Return iNumbers
        End Function

        'Combines the Bet, Chips and Numbers into a set of data for the MasterWindow
        'to understand.
        Public Structure BetData
            Private m_bet As Integer
            Public Property Bet() As Integer
                Get
                    Return m_bet
                End Get
                Set(ByVal Value As Integer)
                    m_bet = Value
                End Set
            End Property

            Private m_numbers As Integer()
            Public Property Numbers() As Integer()
                Get
                    Return m_numbers
                End Get
                Set(ByVal Value As Integer())
                    m_numbers = Value
                End Set
            End Property
        End Structure

        ''' <summary>
        ''' Bet is the per-chip amount from nudBet, not the total. The stake shown in Total equals
        ''' Bet times Numbers.Length, since Numbers holds one entry per chip. The setter ignores its
        ''' value.
        ''' </summary>
        Public Overrides Property Data() As Object
            Get
                Dim tmp As String
                Dim tmpSplit() As String
                Dim tmpBetData As BetData
                Dim iNumbers() As Integer
                Dim i As Integer

                'Set bet.
                tmpBetData.Bet = Convert.ToInt32(Me.nudBet.Value)

                'Create from string of numbers - numbers.
                tmp = Me.lblNeighbours.Text
                tmpSplit = tmp.Split(" ".ToCharArray)

                ' Same parse as Numbers, with the same failure on an empty label.
                ReDim iNumbers(tmpSplit.Length - 1)
                For i = 0 To tmpSplit.Length - 1
                    iNumbers(i) = Int32.Parse(tmpSplit(i))
                Next i

                'Set Numbers
                tmpBetData.Numbers = iNumbers

                ' BetData is a structure, so the returned Object is a boxed copy, and changing it
                ' does not touch the dialog.
                Return tmpBetData
            End Get
            Set(ByVal Value As Object)
                'Not Used.
            End Set
        End Property

#End Region

    End Class

End Namespace

#End Region
