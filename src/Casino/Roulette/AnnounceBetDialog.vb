' A dialog for choosing a named announced bet from a list loaded out of a resource, showing its
' numbers one group per line and pricing it as per-chip bet times chip count. The constructor
' builds the controls, fills the list, then selects the first entry, which fires the selection
' handler to set the description, chip count and per-chip maximum and to refresh the total. Each
' later selection or bet change recomputes the total the same way. OK and Cancel only disable the
' dialog and record the outcome, and the caller reads the chosen bet through Data.
Imports System.Collections
Imports System.ComponentModel
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports System.Resources


Namespace Casino.Roulette
    Friend NotInheritable Class AnnounceBetDialog

#Region " Public Structures "
        ''' <summary>
        ''' The result handed out by Data: the per-chip bet and one string per line of the shown
        ''' description.
        ''' </summary>
        Public Structure BetData
            Public Property Bet() As Integer
            Public Property Numbers() As String()
        End Structure

        ''' <summary>
        ''' A list entry pairing a display title with a raw numbers string in which each "|"
        ''' separates one chip's group from the next.
        ''' </summary>
        Public Structure BetCombinations
            Public Sub New(ByVal Title As String, ByVal numbers As String)
                Me._title = Title
                Me._numbers = numbers
            End Sub
            Public ReadOnly Property Numbers() As String
                Get
                    Return Me._numbers
                End Get
            End Property

            ''' <summary>
            ''' ListBox shows an item by its ToString, so the title is what the player sees, while
            ''' Numbers stays hidden until selected.
            ''' </summary>
            Public Overloads Overrides Function ToString() As String
                Return Me._title
            End Function
#Region " Private "
            Private _title As String
            Private _numbers As String
#End Region
        End Structure
#End Region

#Region " Public Overrides NotOverridable "
        ''' <summary>
        ''' Builds a new BetData on each read rather than caching one, so it always reflects the
        ''' current controls.
        ''' </summary>
        Public Overrides Property Data() As Object
            Get
                Dim result As New BetData
                result.Bet = Convert.ToInt32(Me.BetInput.Value)
                ' The description lines were joined with NewLine (CR LF), so splitting on LF and
                ' trimming the trailing CR restores them: "0 3" CR LF "12 15" gives {"0 3", "12
                ' 15"}.
                result.Numbers = Me.txtDescription.Text.Split(New [Char]() {ControlChars.Lf})
                Dim i As Integer
                For i = 0 To result.Numbers.Length - 1
                    result.Numbers(i) = result.Numbers(i).TrimEnd(New [Char]() {ControlChars.Cr})
                Next

                Return result
            End Get
            Set(ByVal value As Object)
                ' Assignments are ignored, so Data is read-only in effect.
                Return
            End Set
        End Property
#End Region

#Region " Public Overloads "
        Public Sub New(ByVal parent As Game, ByVal betTotalMax As Integer)
            MyBase.New("AnounceBet")
            Me.Parent = parent
            Me._betTotalMax = betTotalMax
            With Me


                .Bounds = New System.Drawing.Rectangle(0, 20, 240, 168)

                Me.Visible = False

                Dim lbl As Label

                '
                ' lblAnounceBet
                '
                lbl = New Label
                With lbl
                    .Bounds = New System.Drawing.Rectangle(4, 8, 100, 20)

                    .Text = "Announce Bet:"
                    .Parent = Me
                End With
                '
                ' lblNumbers
                '
                lbl = New Label
                With lbl
                    .Bounds = New System.Drawing.Rectangle(134, 8, 80, 20)

                    .Text = "Numbers:"
                    .Parent = Me
                End With
                '
                ' lbxBets
                '


                With Me.m_lbxBets
                    .Bounds = New System.Drawing.Rectangle(4, 24, 126, 72)

                    .Parent = Me
                    .Font = New Font("Tahoma", 8, FontStyle.Regular)
                    .BringToFront()
                End With
                '
                ' txtDescription
                '

                With Me.txtDescription
                    .Bounds = New System.Drawing.Rectangle(134, 24, 102, 67)

                    .Parent = Me
                    .Multiline = True
                    .Font = Me.m_lbxBets.Font
                    .ReadOnly = True
                    .ScrollBars = ScrollBars.Vertical

                    .BringToFront()
                End With
                ' The list must be filled before index 0 is selected, or that selection is out of
                ' range.
                FillBets()
                ' Selecting the first entry runs m_lbxBets_SelectedIndexChanged, which sets
                ' txtMult and BetInput.Maximum before BetInput's value is set below.
                Me.m_lbxBets.SelectedIndex = 0

                '
                ' lblBet
                '
                lbl = New Label
                With lbl
                    .Bounds = New System.Drawing.Rectangle(44, 96, 24, 14)

                    .Text = "Bet:"
                    .Parent = Me
                End With
                '
                ' lblDollar
                '
                lbl = New Label
                With lbl
                    .Bounds = New System.Drawing.Rectangle(44, 114, 16, 14)

                    .Text = "$"
                    .Parent = Me
                End With
                '
                ' BetInput
                '

                With Me.BetInput
                    Me.BetInput.Parent = Me

                    .Bounds = New System.Drawing.Rectangle(56, 112, 60, 20)

                    .Maximum = Math.Min(.Maximum, 1000)
                    ' Starts from the game's current bet, clamped to the maximum: the cap the
                    ' selection set above, at most 1000.
                    ' NumericUpDown rejects a Value outside its range.
                    If parent.Bet > .Maximum Then
                        .Value = .Maximum
                    Else
                        .Value = parent.Bet
                    End If


                    .BringToFront()
                End With
                '
                ' sbMult
                '

                lbl = New Label
                With lbl
                    .Bounds = New System.Drawing.Rectangle(120, 114, 16, 16)

                    .Parent = Me
                    .Text = "x"
                    .SendToBack()
                End With
                '
                ' lblChips
                '
                lbl = New Label
                With lbl
                    .Bounds = New System.Drawing.Rectangle(132, 96, 38, 14)

                    .Text = "Chips:"
                    .Parent = Me
                End With
                '
                ' txtMult
                '

                With Me.txtMult
                    .Bounds = New System.Drawing.Rectangle(132, 112, 24, 20)

                    .ReadOnly = True
                    .Parent = Me
                    .BringToFront()
                End With
                '
                ' sbIs
                '
                lbl = New Label
                With lbl
                    .Bounds = New System.Drawing.Rectangle(158, 114, 16, 16)

                    .Parent = Me
                    .Text = "="
                    .SendToBack()
                End With
                '
                ' lblTotal
                '
                lbl = New Label
                With lbl
                    .Bounds = New System.Drawing.Rectangle(172, 96, 48, 14)

                    .Text = "Total:"
                    .Parent = Me
                End With
                '
                ' txtTotal
                '

                With Me.txtTotal
                    .Parent = Me

                    .Bounds = New System.Drawing.Rectangle(172, 112, 60, 20)

                    .ReadOnly = True
                    .BringToFront()
                End With

                '
                ' btnCancel
                '
                Me.m_btnCancel = New CGButton(Me, "Cancel", New System.Drawing.Rectangle(80, 140, 70, 20))
                '
                ' btnOK
                '
                Me.m_btnOK = New CGButton(Me, "OK", New System.Drawing.Rectangle(160, 140, 70, 20))

                Me.Visible = True
                Me.m_lbxBets.Focus()
            End With
        End Sub

#End Region


#Region " Private "
        ''' <summary>
        ''' Only disables the dialog and records the outcome in CurrentOutcome; Cancel does the same
        ''' with its own result.
        ''' </summary>
        Private Sub m_btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnOK.Click
            Me.Enabled = False
            Me.CurrentOutcome = DialogResult.OK
        End Sub

        Private Sub m_btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnCancel.Click
            Me.Enabled = False
            Me.CurrentOutcome = DialogResult.Cancel
        End Sub
        ''' <summary>
        ''' Cap on the whole wager across all chips, divided by the chip count whenever the
        ''' selection changes.
        ''' </summary>
        Private _betTotalMax As Integer
        Private arrFieldsBets As New ArrayList
        ''' <summary>
        ''' Each resource line must contain "#": the text before the first "#" is the title and the
        ''' text up to the next "#" the numbers. A line without "#" leaves parts(1) out of range.
        ''' </summary>
        Private Sub FillBets()
            Dim data As String = CType(RM.GetObject("RouletteAnnounceBet.dat"), String)
            Dim s() As String = data.Split(New Char() {ControlChars.Lf})
            Dim parts(1) As String
            Dim i As Integer
            For i = 0 To s.Length - 1
                parts = s(i).Split(New Char() {"#"c})
                Me.m_lbxBets.Items.Add(New BetCombinations(parts(0), parts(1)))
            Next
        End Sub

        ''' <summary>
        ''' Derives the chip count from the selected entry: one for the first group, one more for
        ''' each "|", and two extra for the entry at index 0.
        ''' </summary>
        Private Sub m_lbxBets_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_lbxBets.SelectedIndexChanged
            Dim mult As Integer = 1
            Dim i As Integer
            Dim numbers As String = DirectCast(Me.m_lbxBets.SelectedItem, BetCombinations).Numbers
            ' Example: numbers "0 3|12 15|32 35" has two "|" and so gives 3 chips, or 5 if it is
            ' the entry at index 0.
            If Me.m_lbxBets.SelectedIndex = 0 Then
                mult += 2
            End If
            Dim sb As New StringBuilder
            For i = 0 To numbers.Length - 1
                ' Each "|" both breaks the description onto a new line and adds a chip, so the
                ' shown line count and the chip count match.
                If numbers(i) = "|"c Then
                    sb.Append(ControlChars.NewLine)
                    mult += 1
                Else
                    sb.Append(numbers(i))
                End If
            Next
            Me.txtDescription.Text = sb.ToString
            Me.txtMult.Text = mult.ToString()
            ' Integer division rounds down, so a 499 cap over 5 chips allows 99 per chip; if there
            ' are more chips than the cap, the maximum becomes 0.
            Me.BetInput.Maximum = _betTotalMax \ mult
            ' The total is recomputed directly because the chip count may change without the bet
            ' value changing, so ValueChanged would not fire on its own.
            Me.nudBet_ValueChanged(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Enables the parent's InputPanel while the bet field has focus; the LostFocus handler
        ''' below disables it again.
        ''' </summary>
        Private Sub nudBet_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles BetInput.GotFocus
            Me.Parent.InputPanel.Enabled = True
        End Sub

        Private Sub nudBet_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles BetInput.LostFocus
            Me.Parent.InputPanel.Enabled = False
        End Sub

        Private Sub nudBet_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles BetInput.ValueChanged
            ' Expects txtMult to already hold an integer, which is written only on list
            ' selection. A value change before any selection would fail to parse.
            Me.txtTotal.Text = (Me.BetInput.Value * Integer.Parse(Me.txtMult.Text)).ToString()
        End Sub
#End Region

    End Class
End Namespace
