' Collects a neighbour bet on the European wheel: the player picks a pocket with a track bar, a
' neighbour count of one to four, and a stake per chip. Changing the pocket or the neighbour count
' rebuilds a label that lists the chosen pocket and its neighbours in wheel order. Changing the
' neighbour count also recomputes the chip count, which feeds the total, and changing the stake
' updates the total directly. OK or Cancel records the outcome, and callers read the stake and the
' listed pockets through Data or Numbers, which parse that same label text.
Imports System.Windows.Forms
Imports System.Drawing

Namespace Casino.Roulette
    ''' <summary>Represents the input panel for neighbour bet.</summary>
    Friend NotInheritable Class NeighbourBetDialog

#Region " Constructor "

        ''' <summary>
        ''' Builds and places each control and clamps the starting stake to straightUpMax. It then
        ''' runs the update handlers once so the label, chip count, total and result box show the
        ''' defaults before any input.
        ''' </summary>
        Public Sub New(ByVal parent As Game, ByVal straightUpMax As Int32)

            MyBase.New("NeightbourBet")

            Me.Parent = parent
            Me.Visible = False
            With Me
                .Bounds = New Rectangle(0, 20, 240, 156)
                'initialize 
                Dim tmpLabel As New Label
                With tmpLabel
                    .Parent = Me
                    .Bounds = New Rectangle(4, 10, 72, 20)
                    .Text = "Neighbours:"
                End With

                With Me.m_nudNeighbours
                    .Bounds = New Rectangle(76, 8, 60, 20)
                    ' One to four neighbours on each side, so a bet covers three to nine pockets.
                    .Maximum = 4
                    .Minimum = 1
                    .Value = 1
                    .Parent = Me
                End With

                tmpLabel = New Label
                With tmpLabel
                    .Bounds = New Rectangle(22, 34, 48, 20)
                    .Text = "Number:"
                    .Parent = Me
                End With

                Me.m_rsbResult = New RouletteResultBox(TableGame.Roulette.Type.European)
                With Me.m_tbrNumber
                    .Bounds = New Rectangle(68, 32, 105, 32)
                    ' Track positions 1 to 37 stand for pockets 0 to 36, and the handlers subtract
                    ' one before use.
                    .Maximum = 37
                    .Minimum = 1
                    .TickFrequency = 0
                    .Value = 1
                    .Parent = Me
                End With

                With Me.m_rsbResult
                    .Location = New Point(184, 32)
                    .Parent = Me
                End With

                With Me.m_lblNumbers
                    .Bounds = New Rectangle(76, 64, 152, 16)
                    .Parent = Me
                    .Font = New Font("Tahoma", 8, FontStyle.Bold)
                End With

                Dim label As Label

                ' Label: Bet 
                label = New Label


                label.Bounds = New Rectangle(44, 80, 24, 14)
                label.Text = "Bet:"
                label.Parent = Me
                ' Label: $
                label = New Label
                label.Bounds = New Rectangle(44, 98, 16, 14)
                label.Text = "$"
                label.Parent = Me

                ' BetAmount
                With Me.BetAmount
                    .Parent = Me
                    .Bounds = New Rectangle(56, 96, 60, 20)
                    .Maximum = straightUpMax
                    ' The starting stake follows the parent game's current bet but never exceeds
                    ' straightUpMax; for example, a bet of 50 with a maximum of 20 starts at 20.
                    If parent.Bet > .Maximum Then
                        .Value = .Maximum
                    Else
                        .Value = parent.Bet
                    End If
                    .BringToFront()
                End With

                ' Label: x 
                Dim lblTimes As New Label
                With lblTimes
                    .Bounds = New Rectangle(120, 98, 16, 16)
                    .Parent = Me
                    .Text = "x"
                    ' The x label reaches into the chip-count box, which starts at 132, so the
                    ' label is sent back and the box is brought forward.
                    .SendToBack()
                End With

                ' Label: chips
                label = New Label
                label.Bounds = New Rectangle(132, 80, 38, 14)
                label.Text = "Chips:"
                label.Parent = Me

                ' tbxNumberOfBets
                With Me.m_tbxNumberOfBets
                    .Bounds = New Rectangle(132, 96, 24, 20)
                    .ReadOnly = True
                    .Parent = Me
                    .BringToFront()
                End With

                ' Label: =
                Dim lblEqual As New Label
                With lblEqual
                    .Bounds = New Rectangle(158, 98, 16, 16)
                    .Parent = Me
                    .Text = "="
                    ' The same overlap applies here with the total box, which starts at 172.
                    .SendToBack()
                End With

                ' Label: Total
                label = New Label
                label.Bounds = New Rectangle(172, 80, 48, 14)
                label.Text = "Total:"
                label.Parent = Me

                ' tbxTotal
                With Me.m_tbxTotal
                    .Parent = Me
                    .Bounds = New Rectangle(172, 96, 60, 20)
                    .ReadOnly = True
                    .BringToFront()
                End With


                ' Cancel
                Me.m_btnCancel = New CGButton(Me, "Cancel", New Rectangle(80, 128, 70, 20))
                ' OK
                Me.m_btnOK = New CGButton(Me, "OK", New Rectangle(160, 128, 70, 20))

            End With

            ' Displays
            Me.Visible = True

            Me.UpdateNumbers()

            ' UpdateChips writes the chip count that UpdateTotal parses, so the total is only
            ' correct after this call; UpdateResult then shows the default pocket in the result
            ' box.
            Me.UpdateChips(Nothing, Nothing)

            Me.UpdateResult(Nothing, Nothing)

            Me.m_tbrNumber.Focus()


        End Sub

#End Region 'Constructor

#Region " Methods "

        ''' <summary>
        ''' Both buttons disable the panel, which stops further input, and store the result in
        ''' CurrentOutcome; neither closes nor hides the panel here.
        ''' </summary>
        Private Sub m_btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnOK.Click
            Me.Enabled = False
            Me.CurrentOutcome = Windows.Forms.DialogResult.OK
        End Sub
        Private Sub m_btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnCancel.Click
            Me.Enabled = False
            Me.CurrentOutcome = Windows.Forms.DialogResult.Cancel
        End Sub

        ''' <summary>
        ''' Shows the picked pocket in the result box and refreshes the neighbour list, so track
        ''' value 1 becomes pocket 0.
        ''' </summary>
        Private Sub UpdateResult(ByVal sender As Object, ByVal e As EventArgs) Handles m_tbrNumber.ValueChanged
            Dim num As Int32 = Me.m_tbrNumber.Value - 1


            Me.m_rsbResult.DisplayNumber(num)
            Me.UpdateNumbers()

        End Sub

        ''' <summary>
        ''' Finds the picked pocket in the European wheel-order array and writes the pockets from n
        ''' places before it to n places after it, separated by spaces. Only the first match is
        ''' used.
        ''' </summary>
        Private Sub UpdateNumbers()

            Me.m_lblNumbers.Text = ""
            For i As Int32 = 0 To Roulette.Numbers(TableGame.Roulette.Type.European).Length - 1


                If Roulette.Numbers(TableGame.Roulette.Type.European)(i) = Me.m_tbrNumber.Value - 1 Then

                    Dim pocket As Int32
                    Dim currentPosition As Integer = i

                    ' Indices wrap around 37 entries; with n = 2 and the pocket at array index 1,
                    ' offsets -2 to 2 give indices 36, 0, 1, 2 and 3, and at index 35 an offset of
                    ' +2 gives 37 Mod 37 = 0.
                    For index As Int32 = -Convert.ToInt32(Me.m_nudNeighbours.Value) To Convert.ToInt32(Me.m_nudNeighbours.Value)
                        pocket = currentPosition + index
                        If pocket < 0 Then
                            pocket += 37
                            Me.m_lblNumbers.Text &= Roulette.Numbers(TableGame.Roulette.Type.European)(pocket) & " "
                        Else
                            Me.m_lblNumbers.Text &= Roulette.Numbers(TableGame.Roulette.Type.European)(pocket Mod 37) & " "
                        End If
                    Next

                    ' Removes the trailing space so that splitting on spaces in Numbers and Data
                    ' yields only numeric parts for Int32.Parse.
                    Me.m_lblNumbers.Text = Me.m_lblNumbers.Text.TrimEnd(New Char() {" "c})

                    Exit For
                End If

            Next

        End Sub

        ''' <summary>
        ''' The chip count is one per listed pocket, 2n + 1; for example, 2 neighbours give 5 chips.
        ''' The label is rebuilt first so it matches the new count.
        ''' </summary>
        Private Sub UpdateChips(ByVal sender As Object, ByVal e As EventArgs) Handles m_nudNeighbours.ValueChanged

            Me.UpdateNumbers()
            Dim value As Int32 = Convert.ToInt32(Me.m_nudNeighbours.Value * 2 + 1)


            Me.m_tbxNumberOfBets.Text = value.ToString
            Me.UpdateTotal(Nothing, Nothing)

        End Sub

        ''' <summary>
        ''' Reads the chip count back from the chips box, so it relies on UpdateChips having already
        ''' filled that box with a number.
        ''' </summary>
        Private Sub UpdateTotal(ByVal sender As Object, ByVal e As EventArgs) Handles BetAmount.ValueChanged
            ' The total is the stake per chip times the chip count. For example, $5 x 5 chips
            ' gives $25.
            ' Value, not Text: the edit text changes only after ValueChanged, and may not be a number.
            Me.m_tbxTotal.Text = "$" & CInt(Me.BetAmount.Value * Int32.Parse(Me.m_tbxNumberOfBets.Text))
        End Sub

        ''' <summary>
        ''' Enables the parent's InputPanel while either numeric box has focus; the lost-focus
        ''' handler turns it off again.
        ''' </summary>
        Private Sub NumericBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles BetAmount.GotFocus, m_nudNeighbours.GotFocus
            Me.Parent.InputPanel.Enabled = True
        End Sub

        Private Sub NumericBox_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles BetAmount.LostFocus, m_nudNeighbours.LostFocus
            If Me.Parent.InputPanel.Enabled Then Me.Parent.InputPanel.Enabled = False
        End Sub

        ''' <summary>
        ''' Returns the pockets listed in the label, in wheel order, by splitting its text on spaces
        ''' and parsing each part; it depends on the label format that UpdateNumbers produces.
        ''' </summary>
        Public Function Numbers() As Int32()
            Dim nums() As Int32
            Dim numbersText As String = m_lblNumbers.Text
            Dim a() As String = numbersText.Split(New Char() {" "c})
            ReDim nums(a.Length - 1)
            For i As Int32 = 0 To a.Length - 1
                nums(i) = Int32.Parse(a(i))
            Next
            Return nums
        End Function

#End Region 'Methods

#Region " Properties "

        ''' <summary>
        ''' Builds a new BetData on each read, pairing the stake converted to a whole number with
        ''' the listed pockets parsed the same way as Numbers.
        ''' </summary>
        Public Overrides Property Data() As Object
            Get
                Dim result As New BetData
                result.Bet = Convert.ToInt32(BetAmount.Value)

                Dim numbersText As String = m_lblNumbers.Text
                Dim nums() As Int32
                Dim a() As String = numbersText.Split(New Char() {" "c})
                ReDim nums(a.Length - 1)
                For i As Int32 = 0 To a.Length - 1
                    nums(i) = Int32.Parse(a(i))
                Next
                result.Numbers = nums
                Return result
            End Get
            Set(ByVal value As Object)

            End Set
        End Property

#End Region 'Properties

#Region " BetData Declarations "

        ''' <summary>
        ''' Bet is the stake per chip, not the total; the total shown in the dialog is Bet times the
        ''' length of Numbers.
        ''' </summary>
        Public Structure BetData
            Public Property Bet() As Int32
            Public Property Numbers() As Int32()
        End Structure

#End Region 'BetData Declarations

    End Class

End Namespace
