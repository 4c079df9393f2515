' Builds a roulette "announce bet" dialog in which the player picks a named combination from a
' list, sees its number groups and chip count, and sets a per-chip bet. LoadData fills the list
' from a resource. Each selection change rewrites the numbers text and the chip count, caps the
' bet, and recomputes the total. The total is the bet times the chip count parsed from the chip
' box, so that box must be filled before any total is computed. OK and Cancel record the outcome,
' and Data then returns the bet and the number groups.
Namespace Casino.Roulette
Friend NotInheritable Class AnnounceBet
    Inherits CGDialog

    ''' <summary>
    ''' Result returned by Data: the per-chip bet and one string per number group shown in the
    ''' numbers box.
    ''' </summary>
    Public Structure BetData

        Public Property Bet() As Integer

        Public Property Numbers() As String()

    End Structure

    ''' <summary>
    ''' One list entry: the title the list box displays through ToString, and a string of number
    ''' groups separated by "|".
    ''' </summary>
    Public Structure BetCombinations

        '--------------
        '-- COMMANDS --
        '--------------
        Public Sub New(ByVal Title As String, ByVal numbers As String)

            Me.m_title = Title
            Me.m_numbers = numbers

        End Sub


        '-----------------
        '-- PROPERTIES --
        '-----------------
        Private m_title As String
        Private m_numbers As String
        ''' <summary>
        ''' Raw group string with "|" between groups, which the selection handler turns into display
        ''' lines and a chip count.
        ''' </summary>
        Public ReadOnly Property Numbers() As String
            Get
                Return Me.m_numbers
            End Get
        End Property


        '-------------
        '-- METHODS --
        '-------------
        Public Overrides Function ToString() As String
            '
            '# PURPOSE  : Called when converting the object to a string.
            '# ACCEPTS  : None.
            '# RETURNS  : Structure as string.
            '

            Return Me.m_title

        End Function

    End Structure


    '--------------
    '-- COMMANDS --
    '--------------
    Public Sub New(ByVal parent As Game, ByVal betTotalMax As Integer)
        MyBase.New("AnounceBet")

        Me.Parent = parent
        Me.m_betTotalMax = betTotalMax

        '- Init dialog
        Me.Bounds = New Rectangle(0, 20, 240, 168)
        ' Kept hidden while the controls are built, and shown at the end of the constructor.
        Me.Visible = False

        '- Init lables
        Dim lblTitle As New Label
        With lblTitle
            .Bounds = New Rectangle(4, 8, 100, 20)
            .Text = "Announce Bet:"
            .Parent = Me
        End With

        Dim lblNumbers As New Label
        With lblNumbers
            .Bounds = New Rectangle(134, 8, 80, 20)
            .Text = "Numbers:"
            .Parent = Me
        End With


        '- Init controls
        With Me.m_lbxBets
            .Bounds = New Rectangle(4, 24, 126, 72)
            .Parent = Me
            .Font = New Drawing.Font("Tahoma", 8, Drawing.FontStyle.Regular)
            .BringToFront()
        End With

        With Me.m_tbxNumbers
            .Bounds = New Rectangle(134, 24, 102, 67)
            .Parent = Me
            .Multiline = True
            ' Uses the list's font so both panes render alike.
            .Font = Me.m_lbxBets.Font
            .ReadOnly = True
            .ScrollBars = ScrollBars.Vertical
            .BringToFront()
        End With


        '- Init data
        Me.LoadData()

        ' Selecting the first entry fires the selection handler, which fills the numbers and chip
        ' boxes and sets the bet maximum before the bet box gets its value below.
        Me.m_lbxBets.SelectedIndex = 0


        'Bet
        Dim lblBet As New Label
        With lblBet
            .Bounds = New Rectangle(44, 96, 24, 14)
            .Text = "Bet:"
            .Parent = Me
        End With

        Dim lblDollar As New Label
        With lblDollar
            .Bounds = New Rectangle(44, 114, 16, 14)
            .Text = "$"
            .Parent = Me
        End With

        With Me.nudBet
            .Parent = Me
            .Bounds = New Rectangle(56, 112, 60, 20)
            .Maximum = Math.Min(.Maximum, 1000)
            ' Assigning a Value above Maximum throws, so the parent's bet is clamped to the
            ' selection's cap, at most 1000, first.
            If parent.Bet > .Maximum Then
                .Value = .Maximum
            Else
                .Value = parent.Bet
            End If
            .BringToFront()
        End With

        'Chips
        Dim lblNumberX As New Label
        With lblNumberX
            .Bounds = New Rectangle(120, 114, 16, 16)
            .Parent = Me
            .Text = "x"
            .SendToBack()
        End With

        Dim lblNumber As New Label
        With lblNumber
            .Bounds = New Rectangle(132, 96, 38, 14)
            .Text = "Chips:"
            .Parent = Me
        End With

        With Me.m_tbxChipTotal
            .Bounds = New Rectangle(132, 112, 24, 20)
            .ReadOnly = True
            .Parent = Me
            .BringToFront()
        End With

        'Total
        Dim lblEqual As New Label
        With lblEqual
            .Bounds = New Rectangle(158, 114, 16, 16)
            .Parent = Me
            .Text = "="
            .SendToBack()
        End With

        Dim lblTotal As New Label
        With lblTotal
            .Bounds = New Rectangle(172, 96, 48, 14)
            .Text = "Total:"
            .Parent = Me
        End With

        With Me.m_tbxBetTotal
            .Parent = Me
            .Bounds = New Rectangle(172, 112, 60, 20)
            .ReadOnly = True
            .BringToFront()
        End With


        '- create buttons
        Me.m_btnCancel = New CGButton(Me, "Cancel", New Rectangle(80, 140, 70, 20))
        ' The buttons are wired through the WithEvents fields and the Handles clauses of the click
        ' handlers.
        Me.m_btnOK = New CGButton(Me, "OK", New Rectangle(160, 140, 70, 20))


        Me.Visible = True
        Me.m_lbxBets.Focus()

    End Sub


    Private Sub m_btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnOK.Click

        ' Disabling the dialog stops further input once an outcome is chosen, and the outcome is
        ' exposed through CurrentOutcome.
        Me.Enabled = False
        Me.CurrentOutcome = DialogResult.OK

    End Sub

    Private Sub m_btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnCancel.Click

        Me.Enabled = False
        Me.CurrentOutcome = DialogResult.Cancel

    End Sub

    Private Sub LoadData()

        ' Each resource line is "title#groups", so splitting on "#" gives the title in element 0
        ' and the groups in element 1.
        Dim data As String = CType(RM.GetObject("RouletteAnnounceBet.dat"), String)
        ' Lines are split on LF only, and their order in the resource sets the list order, so
        ' index 0 is the first line.
        Dim lines() As String = data.Split(ControlChars.Lf)
        Dim combination As String() = New String(1) {}

        For i As Integer = 0 To lines.Length - 1
            combination = lines(i).Split("#"c)
            Me.m_lbxBets.Items.Add(New BetCombinations(combination(0), combination(1)))
        Next i

    End Sub

    Private Sub m_lbxBets_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_lbxBets.SelectedIndexChanged

        Dim numbers As New System.Text.StringBuilder
        Dim data As String = CType(Me.m_lbxBets.SelectedItem, AnnounceBet.BetCombinations).Numbers
        Dim chips As Integer = 1

        ' The first list entry starts at three chips instead of one, before separators are
        ' counted.
        If Me.m_lbxBets.SelectedIndex = 0 Then
            chips += 2
        End If

        ' Each "|" becomes a line break in the display and adds one chip, so n groups cost n
        ' chips; "a|b|c" gives 3 chips, or 5 when it is the first entry.
        For i As Integer = 0 To data.Length - 1
            If data(i) = "|"c Then
                numbers.Append(vbCrLf)
                chips += 1
            Else
                numbers.Append(data(i))
            End If
        Next i

        Me.m_tbxNumbers.Text = numbers.ToString
        Me.m_tbxChipTotal.Text = chips.ToString

        'check total against max bet
        Me.nudBet.Maximum = Me.m_betTotalMax \ chips
        ' Called directly so the total is refreshed even when the bet value itself did not change.
        Me.nudBet_ValueChanged(Nothing, Nothing)

    End Sub

    Private Sub nudBet_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudBet.GotFocus

        ' The parent's input panel is enabled only while the bet box has focus.
        Me.Parent.InputPanel.Enabled = True

    End Sub

    Private Sub nudBet_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudBet.LostFocus

        Me.Parent.InputPanel.Enabled = False

    End Sub

    Private Sub nudBet_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudBet.ValueChanged

        ' Total = per-chip bet × chip count. The chip box must hold a number, which the first
        ' selection in the constructor ensures.
        Me.m_tbxBetTotal.Text = (Me.nudBet.Value * Integer.Parse(Me.m_tbxChipTotal.Text)).ToString

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        '- dispose contained controls
        For Each c As Control In Me.Controls
            c.Dispose()
            c = Nothing
        Next

        MyBase.Dispose(disposing)

    End Sub


    '-----------------
    '-- PROPERTIES --
    '-----------------


    Public Overrides Property Data() As Object
        Get
            '
            '# PURPOSE  : Called to get the structure containing the bet and numbers
            '#           announced by the player.
            '# ACCEPTS  : None.
            '# RETURNS  : BetData object.
            '

            '- Initialize structure
            Dim bets As New BetData
            bets.Bet = CInt(Me.nudBet.Value)
            ' The display joins groups with CRLF, so splitting on LF and trimming the trailing CR
            ' gives back one entry per group, in order.
            Dim numbers As String() = Me.m_tbxNumbers.Text.Split(ControlChars.Lf)

            '- Remove newline(s)
            For i As Integer = 0 To numbers.Length - 1
                numbers(i) = numbers(i).TrimEnd(ControlChars.Cr)
            Next

            '- Return data
            bets.Numbers = numbers
            Return bets

        End Get
        Set(ByVal value As Object)

        End Set

    End Property


    '---------------------
    '-- PRIVATE MEMBERS --
    '---------------------
    Friend WithEvents nudBet As New NumericUpDown
    Private WithEvents m_btnOK As CGButton
    Private WithEvents m_lbxBets As New ListBox
    Private WithEvents m_btnCancel As CGButton

    Private m_tbxNumbers As New TextBox
    Private m_tbxChipTotal As New TextBox
    Private m_tbxBetTotal As New TextBox

    ''' <summary>
    ''' Cap on bet times chips, set once by the constructor and used to derive the bet maximum.
    ''' </summary>
    Private m_betTotalMax As Integer

    Private m_betList As New ArrayList

End Class
End Namespace
