' Builds a scrollable panel of Blackjack rule controls for a practice session. It turns their
' values into a Blackjack settings object, and saves or loads them as a flat binary file. The
' constructor places every control on m_pnlSettings, whose Top the scroll bar moves. SaveFile and
' LoadFile walk that panel's Controls collection in the same order, so the file layout follows the
' collection order, and adding, removing or reordering controls changes it. Handlers keep the
' controls consistent: the double-total pair limit each other, a zero split count disables the
' split options, and the peek choice trims or restores the surrender list.
Imports BRARETEC.Casino.CardGame

Namespace Practice
    ''' <summary>
    ''' Rule editor for Blackjack practice; the base class supplies the limits and bank controls,
    ''' the input panel and the file dialogs used below.
    ''' </summary>
    Public Class Blackjack
        Inherits Practice

        ''' <summary>
        ''' Written as the first byte of every saved file and stored in the base Version property.
        ''' </summary>
        Private Const FileVersion As Byte = &H1
        Private Const Prefix As String = "bla"
        ''' <summary>
        ''' Height of the scrolling panel and so the scroll bar's Maximum; it reaches the bottom of
        ''' the last control, the peek combo at y 484 plus its 20 pixel height.
        ''' </summary>
        Private intPnlHeight As Integer = 504
        Private m_pnlSettings As New Panel
        ''' <summary>
        ''' Scrolling this bar slides the whole settings panel inside the form rather than scrolling
        ''' the form itself.
        ''' </summary>
        Private WithEvents m_vsbMain As New VScrollBar

        Private WithEvents m_nudDecks As New NumericUpDown
        Private WithEvents m_nudPenetration As New NumericUpDown
        Private WithEvents m_ckbHoleCard As New CheckBox
        Private WithEvents m_cbxInsurance As New ComboBox
        Private WithEvents m_cbxSurrender As New ComboBox
        Private WithEvents m_nudMaxSplits As New NumericUpDown
        Private WithEvents m_ckbExactPairSplit As New CheckBox
        Private WithEvents m_ckbSplitBJisBJ As New CheckBox
        Private WithEvents m_cbxSplitAceRule As New ComboBox
        Private WithEvents m_ckbDDAfterSplit As New CheckBox
        Private WithEvents m_ckbDDOnSoftCount As New CheckBox
        Private WithEvents m_nudDDFrom As New NumericUpDown
        Private WithEvents m_nudDDTo As New NumericUpDown
        Private WithEvents m_nudDDonCardNo As New NumericUpDown
        Private WithEvents m_ckbDealerStandsOnSoft17 As New CheckBox
        Private WithEvents m_ckbDealerBJWinsAll As New CheckBox
        Private WithEvents m_cbxDealerPeeksOn As New ComboBox

        Public Sub New(ByVal limit As Byte, ByVal bank As Integer)
            MyBase.New(Blackjack.Prefix, frmLimits.LimitsType.Table, limit, bank)

            Version = FileVersion
            ' The wait cursor covers the building of all controls and is reset at the end of the
            ' constructor.
            Cursor.Current = Cursors.WaitCursor

            Bounds = New Rectangle(Location.X, Location.Y, Width + 8, Height)
            With m_vsbMain
                ' Placed at x 240 minus its own width and 7, starting one pixel above the top and
                ' spanning the full form height; inpMain_EnabledChanged relies on this height
                ' equalling Me.Height to tell whether it has already been shortened.
                .Bounds = New Rectangle(240 - .Width - 7, -1, .Width, Me.Height)
                .Parent = Me
                .Visible = True
            End With

            With m_pnlSettings
                ' The panel is as wide as the form less the scroll bar, so no control sits under
                ' the bar.
                .Bounds = New Rectangle(0, 0, Width - m_vsbMain.Width, intPnlHeight)
                .Parent = Me
            End With
            ' Maximum equals the panel height so scrolling can lift the panel by its whole length;
            ' a page step is the form height less 24 and a line step is 24 pixels.
            m_vsbMain.Maximum = m_pnlSettings.Height
            m_vsbMain.LargeChange = Height - 24
            m_vsbMain.SmallChange = 24

            ' The base-class limit and bank controls move onto the panel so they scroll with the
            ' rest; any of them whose type is exactly CheckBox, ComboBox or NumericUpDown also
            ' becomes part of the saved file.
            lblLimits.Parent = m_pnlSettings
            cbxLimits.Parent = m_pnlSettings
            cbxLimits.BringToFront()
            lblBank.Parent = m_pnlSettings
            nudBank.Parent = m_pnlSettings

            Dim lbl As New Label
            lbl.Text = "Decks:"
            lbl.Bounds = New Rectangle(0, 54, 50, 20)
            lbl.Parent = m_pnlSettings

            With m_nudDecks
                .Bounds = New Rectangle(96, 52, 52, 20)
                .Parent = m_pnlSettings
                .Minimum = 1
                .Maximum = 10
                .Value = 6
            End With

            lbl = New Label
            lbl.Text = "Penetration (%):"
            lbl.Bounds = New Rectangle(0, 76, 98, 20)
            lbl.Parent = m_pnlSettings

            With m_nudPenetration
                .Bounds = New Rectangle(96, 74, 52, 20)
                .Parent = m_pnlSettings
                .Minimum = 0
                .Maximum = 80
                .Value = 20
                .BringToFront()
            End With

            With m_ckbHoleCard
                .Bounds = New Rectangle(0, 100, 100, 20)
                .Text = "Hole card"
                .Parent = m_pnlSettings
                .Checked = True
            End With

            lbl = New Label
            lbl.Text = "Insurance:"
            lbl.Bounds = New Rectangle(0, 124, 80, 20)
            lbl.Parent = m_pnlSettings

            With m_cbxInsurance
                .Bounds = New Rectangle(96, 124, 110, 20)
                .Parent = m_pnlSettings
                ' Item order must match the numeric values of InsuranceCondition, because Settings
                ' converts the selected index straight into that enum.
                .Items.Add("None")
                .Items.Add("Dealer has Ace")
                .Items.Add("Player has Blackjack")
                .SelectedIndex = 1
            End With

            lbl = New Label
            lbl.Text = "Surrender:"
            lbl.Bounds = New Rectangle(0, 148, 80, 20)
            lbl.Parent = m_pnlSettings

            With m_cbxSurrender
                .Bounds = New Rectangle(96, 148, 110, 20)
                .Parent = m_pnlSettings
                ' Item order must match SurrenderCondition; the last two items are removed and
                ' re-added by the peek handler, so they must stay last.
                .Items.Add("None")
                .Items.Add("Late")
                .Items.Add("Anytime")
                .Items.Add("Early")
                .Items.Add("Early vs. 10")
                .SelectedIndex = 0
            End With

            lbl = New Label
            With lbl
                .Text = "Splits"
                .Font = New Font(.Font.Name, .Font.Size, FontStyle.Bold)
                .Bounds = New Rectangle(0, 172, 120, 20)
                .Parent = m_pnlSettings
            End With

            lbl = New Label
            With lbl
                .Text = "Maximum splits per hand:"
                .Bounds = New Rectangle(0, 198, 140, 20)
                .Parent = m_pnlSettings
            End With

            m_nudMaxSplits = New NumericUpDown
            With m_nudMaxSplits
                .Bounds = New Rectangle(142, 196, 52, 20)
                .Minimum = 0
                ' Up to three resplits; zero disables the split options through
                ' nudMaxSplits_ValueChanged.
                .Maximum = 3
                .Value = 3
                .Parent = m_pnlSettings
            End With

            With m_ckbExactPairSplit
                .Text = "Exact pair split"
                .Bounds = New Rectangle(0, 220, 100, 20)
                .Parent = m_pnlSettings
            End With

            With m_ckbSplitBJisBJ
                .Text = "Split Blackjack is Blackjack"
                .Bounds = New Rectangle(0, 244, 160, 20)
                .Parent = m_pnlSettings
            End With

            lbl = New Label
            With lbl
                .Text = "Split aces rule:"
                .Bounds = New Rectangle(0, 270, 84, 20)
                .Parent = m_pnlSettings
            End With

            With m_cbxSplitAceRule
                .Bounds = New Rectangle(84, 268, 128, 20)
                ' Item order must match the values of SplitAcesRule, since Settings converts the
                ' index directly.
                .Items.Add("Draw 1 more card")
                .Items.Add("Normal play")
                .Items.Add("Not allowed")
                .SelectedIndex = 0
                .Parent = m_pnlSettings
                .BringToFront()
            End With

            lbl = New Label
            With lbl
                .Text = "Double"
                .Bounds = New Rectangle(0, 292, 120, 20)
                .Font = New Font(.Font.Name, .Font.Size, FontStyle.Bold)
                .Parent = m_pnlSettings
            End With

            With m_ckbDDAfterSplit
                .Text = "Double after split"
                .Bounds = New Rectangle(0, 316, 170, 20)
                .Parent = m_pnlSettings
                .Checked = True
            End With

            With m_ckbDDOnSoftCount
                .Text = "Double on soft count"
                .Bounds = New Rectangle(0, 340, 170, 20)
                .Parent = m_pnlSettings
                .Checked = True
            End With

            lbl = New Label
            With lbl
                .Text = "Double on total:"
                .Bounds = New Rectangle(0, 366, 95, 20)
                .Parent = m_pnlSettings
            End With

            With m_nudDDFrom
                .Bounds = New Rectangle(96, 364, 48, 20)
                .Parent = m_pnlSettings
                .Minimum = 2
                .Maximum = 19
                .Value = 9
            End With

            lbl = New Label
            With lbl
                .Text = "to:"
                .Bounds = New Rectangle(146, 366, 18, 20)
                .Parent = m_pnlSettings
            End With

            With m_nudDDTo
                .Bounds = New Rectangle(166, 364, 48, 20)
                .Parent = m_pnlSettings
                .Minimum = 3
                .Maximum = 20
                .Value = 11
            End With

            lbl = New Label
            With lbl
                .Text = "Double on card No:"
                .Bounds = New Rectangle(0, 390, 108, 20)
                .Parent = m_pnlSettings
            End With

            With m_nudDDonCardNo
                .Bounds = New Rectangle(110, 388, 52, 20)
                .Minimum = 2
                .Maximum = 10
                .Value = 2
                .Parent = m_pnlSettings
            End With

            lbl = New Label
            With lbl
                .Text = "Dealer"
                .Bounds = New Rectangle(0, 412, 120, 20)
                .Font = New Font(.Font.Name, .Font.Size, FontStyle.Bold)
                .Parent = m_pnlSettings
            End With

            With m_ckbDealerStandsOnSoft17
                .Text = "Dealer stands on soft 17"
                .Bounds = New Rectangle(0, 436, 160, 20)
                .Parent = m_pnlSettings
                .Checked = True
            End With

            With m_ckbDealerBJWinsAll
                .Text = "Dealer Blackjack wins all"
                .Bounds = New Rectangle(0, 460, 150, 20)
                .Parent = m_pnlSettings
            End With

            lbl = New Label
            With lbl
                .Text = "Dealer peeks on:"
                .Bounds = New Rectangle(0, 486, 94, 20)
                .Parent = m_pnlSettings
            End With

            With m_cbxDealerPeeksOn
                .Bounds = New Rectangle(96, 484, 100, 20)
                ' Index 0 means no peek, which makes the peek handler drop the two Early surrender
                ' items; item order must match DealerPeeksOn.
                .Items.Add("Does not peek")
                .Items.Add("Ten")
                .Items.Add("Ace")
                .Items.Add("Ten and Ace")
                ' Index 3 keeps all five surrender items in the list at start-up.
                .SelectedIndex = 3
                .Parent = m_pnlSettings
            End With

            Cursor.Current = Cursors.Default
        End Sub

        ''' <summary>
        ''' Copies every control's current value into a new Blackjack settings object seeded with
        ''' the selected limit. Disabled split options are still copied as they stand.
        ''' </summary>
        Public Overrides Function Settings() As Object
            Dim bjSettings As New BRARETEC.Casino.CardGame.Blackjack.Settings(cbxLimits.SelectedIndex)
            With bjSettings
                .TotalDecks = m_nudDecks.Value
                .Penetration = m_nudPenetration.Value
                .HoleCard = m_ckbHoleCard.Checked
                ' Enum.ToObject turns the combo index into the enum value with that number, so
                ' index 1 gives the InsuranceCondition whose value is 1.
                .InsuranceCondition = System.Enum.ToObject(GetType(Casino.CardGame.Blackjack.InsuranceCondition), m_cbxInsurance.SelectedIndex)
                .SurrenderCondition = System.Enum.ToObject(GetType(Casino.CardGame.Blackjack.SurrenderCondition), m_cbxSurrender.SelectedIndex)
                .ResplitsAllowed = m_nudMaxSplits.Value
                .splitExactPairOnly = m_ckbExactPairSplit.Checked
                .SplitBJisBJ = m_ckbSplitBJisBJ.Checked
                .splitAcesRule = System.Enum.ToObject(GetType(Casino.CardGame.Blackjack.SplitAcesRule), m_cbxSplitAceRule.SelectedIndex)
                .DDAllowedAfterSplit = m_ckbDDAfterSplit.Checked
                .DDOnSoftCount = m_ckbDDOnSoftCount.Checked
                ' Slot 0 holds the lowest total that may be doubled and slot 1 the highest, so 9
                ' and 11 allow doubling on 9, 10 and 11.
                .DDOnTotalRange(0) = m_nudDDFrom.Value
                .DDOnTotalRange(1) = m_nudDDTo.Value
                .DDCardNo = m_nudDDonCardNo.Value
                .DealerStandOnSoft17 = m_ckbDealerStandsOnSoft17.Checked
                .DealerWinsAll = m_ckbDealerBJWinsAll.Checked
                .DealerPeeksOn = System.Enum.ToObject(GetType(Casino.CardGame.Blackjack.DealerPeeksOn), m_cbxDealerPeeksOn.SelectedIndex)
            End With
            Return bjSettings
        End Function

        Private Sub m_vsbMain_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_vsbMain.ValueChanged
            ' A scroll value of 100 moves the panel's top to -100, hiding its first 100 pixels
            ' above the form.
            m_pnlSettings.Top = -m_vsbMain.Value
        End Sub

        ''' <summary>
        ''' When the input panel appears, the bar is shortened by its height and Maximum grows by
        ''' the same amount, so the lowest controls can still be scrolled above it. For example, an
        ''' 80 pixel panel takes Maximum from 504 to 584. The height checks stop a repeated event
        ''' from shrinking or growing the bar twice.
        ''' </summary>
        Private Sub inpMain_EnabledChanged() Handles MyBase.InputPanelEnabledChanged
            If inpMain.Enabled Then
                If m_vsbMain.Height = Me.Height Then
                    m_vsbMain.Height -= inpMain.Bounds.Height
                    m_vsbMain.Maximum += inpMain.Bounds.Height
                End If
            Else
                If m_vsbMain.Height <> Me.Height Then
                    m_vsbMain.Height += inpMain.Bounds.Height
                    m_vsbMain.Maximum -= inpMain.Bounds.Height
                End If
            End If
        End Sub

        ''' <summary>
        ''' With no filename, asks for one through a reused open dialog and returns quietly on
        ''' cancel. The whole file is read into memory, then its bytes are handed out to the panel's
        ''' controls in Controls order. Each control consumes the width SaveFile wrote for it.
        ''' </summary>
        Public Overrides Sub LoadFile(ByVal filename As String, ByVal silent As Boolean)
            If filename Is Nothing Then
                If openDialog Is Nothing Then
                    openDialog = New OpenFileDialog
                    openDialog.InitialDirectory = [Const].APP_NAME
                    openDialog.Filter = (("BRARETEC Practice Files (*." & Extension) + (")|*." & Extension))
                End If
                If openDialog.ShowDialog = DialogResult.OK Then
                    filename = openDialog.FileName
                Else
                    Exit Sub
                End If
            End If

            ' The file is fully read and closed before parsing, so parsing errors do not leave it
            ' open.
            Dim fs As New System.IO.FileStream(filename, System.IO.FileMode.Open)
            Dim br As New System.IO.BinaryReader(fs)
            Dim dat() As Byte = br.ReadBytes(fs.Length)
            br.Close() : br = Nothing
            fs.Close() : fs = Nothing

            Try
                Dim intDataPos As Integer

                'Version
                Dim bytCurrentVersion As Byte = dat(0)
                ' The first byte is the version written by SaveFile; control data starts at offset
                ' 1.
                intDataPos += 1

                Dim ctrl As Windows.Forms.Control
                Dim controlType As System.Type
                ' Surrender and double-from are read before the peek and double-to that limit them,
                ' so the full surrender list and the widest double-from range are set first.
                If m_cbxDealerPeeksOn.SelectedIndex = 0 Then m_cbxDealerPeeksOn.SelectedIndex = 3
                m_nudDDTo.Value = m_nudDDTo.Maximum
                For Each ctrl In m_pnlSettings.Controls
                    controlType = ctrl.GetType
                    Select Case True
                        Case controlType Is GetType(CheckBox)
                            ' One byte per checkbox; any nonzero byte reads as checked.
                            DirectCast(ctrl, CheckBox).Checked = BitConverter.ToBoolean(dat, intDataPos)
                            intDataPos += 1
                        Case controlType Is GetType(ComboBox)
                            ' Loading the peek combo after the surrender combo can move surrender
                            ' from Early to Late, as choosing "Does not peek" does.
                            DirectCast(ctrl, ComboBox).SelectedIndex = dat(intDataPos)
                            intDataPos += 1
                        Case controlType Is GetType(NumericUpDown)
                            ' Four little-endian bytes per up-down; a value outside the control's
                            ' current Minimum or Maximum, or data ending early, throws and lands
                            ' in the Catch below.
                            DirectCast(ctrl, NumericUpDown).Value = BitConverter.ToInt32(dat, intDataPos)
                            intDataPos += 4
                    End Select
                Next
            Catch ex As Exception
                ' Controls filled before the failing one keep their loaded values; silent
                ' suppresses the message box but not that partial update.
                If Not silent Then MsgBox("Cannot load file, file maybe corrupt.", MsgBoxStyle.Exclamation, "Error Loading File")
                Exit Sub
            End Try
        End Sub

        ''' <summary>
        ''' Writes the version byte, then one entry per checkbox, combo or up-down on the panel in
        ''' Controls order; labels are skipped. With no filename a reused save dialog picks one, and
        ''' cancelling writes nothing.
        ''' </summary>
        Public Overrides Sub SaveFile(Optional ByVal filename As String = Nothing)
            Dim fs As System.IO.FileStream
            Dim bw As System.IO.BinaryWriter

            If filename Is Nothing Then
                If saveDialog Is Nothing Then
                    saveDialog = New SaveFileDialog
                    saveDialog.InitialDirectory = [Const].APP_NAME
                    saveDialog.Filter = (("BRARETEC Practice Files (*." & Extension) + (")|*." & Extension))
                End If
                If saveDialog.ShowDialog = DialogResult.OK Then
                    fs = New System.IO.FileStream(saveDialog.FileName, System.IO.FileMode.Create)
                    bw = New System.IO.BinaryWriter(fs)
                Else
                    Exit Sub
                End If
            Else
                ' FileMode.Create replaces any existing file of that name.
                fs = New System.IO.FileStream(filename, System.IO.FileMode.Create)
                bw = New System.IO.BinaryWriter(fs)
            End If

            'Version
            bw.Write(Version)

            Dim ctrl As Windows.Forms.Control
            Dim controlType As System.Type
            For Each ctrl In m_pnlSettings.Controls
                controlType = ctrl.GetType
                Select Case True
                    Case controlType Is GetType(CheckBox)
                        ' BinaryWriter stores a Boolean as a single byte, matching the one-byte
                        ' read in LoadFile.
                        bw.Write(DirectCast(ctrl, CheckBox).Checked)
                    Case controlType Is GetType(ComboBox)
                        ' The selected index is stored as one byte; a combo with no selection (-1)
                        ' cannot be converted and raises an exception.
                        bw.Write(Convert.ToByte(DirectCast(ctrl, ComboBox).SelectedIndex))
                    Case controlType Is GetType(NumericUpDown)
                        ' Stored as a four-byte integer, the width LoadFile reads back.
                        bw.Write(Convert.ToInt32(DirectCast(ctrl, NumericUpDown).Value))
                End Select
            Next
            bw.Close()
            fs.Close()
        End Sub

        ''' <summary>
        ''' With zero splits allowed, the four options that only matter after a split are disabled;
        ''' any nonzero value enables them again.
        ''' </summary>
        Private Sub nudMaxSplits_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_nudMaxSplits.ValueChanged
            If m_nudMaxSplits.Value = 0 Then
                m_ckbExactPairSplit.Enabled = False
                m_ckbSplitBJisBJ.Enabled = False
                m_cbxSplitAceRule.Enabled = False
                m_ckbDDAfterSplit.Enabled = False
            Else
                ' The exact-pair checkbox serves as the marker for all four, since they are always
                ' enabled and disabled together.
                If m_ckbExactPairSplit.Enabled = False Then
                    m_ckbExactPairSplit.Enabled = True
                    m_ckbSplitBJisBJ.Enabled = True
                    m_cbxSplitAceRule.Enabled = True
                    m_ckbDDAfterSplit.Enabled = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' From and To limit each other so that From never exceeds To. For example, From 9 and To
        ''' 11 give To.Minimum 9 and From.Maximum 11. LoadFile raises To to its maximum first, so a
        ''' saved From above the To shown still loads.
        ''' </summary>
        Private Sub m_nudDDFrom_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_nudDDFrom.ValueChanged
            m_nudDDTo.Minimum = m_nudDDFrom.Value
        End Sub

        Private Sub m_nudDDTo_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_nudDDTo.ValueChanged
            ' With From.Maximum tied to To's value, From cannot be raised past To; for example, To
            ' 11 caps From at 11.
            m_nudDDFrom.Maximum = m_nudDDTo.Value
        End Sub

        Private Sub InputPanel_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_nudDecks.GotFocus, m_nudPenetration.GotFocus, m_nudDDonCardNo.GotFocus, m_nudDDTo.GotFocus, m_nudDDFrom.GotFocus, m_nudMaxSplits.GotFocus
            ' Only the up-down controls take typed numbers, so only their focus shows the input
            ' panel, and losing focus hides it again.
            inpMain.Enabled = True
        End Sub

        Private Sub InputPanel_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_nudDecks.LostFocus, m_nudPenetration.LostFocus, m_nudDDonCardNo.LostFocus, m_nudDDTo.LostFocus, m_nudDDFrom.LostFocus, m_nudMaxSplits.LostFocus
            inpMain.Enabled = False
        End Sub

        ''' <summary>
        ''' Without a peek, the Early surrender items are dropped; with any peek choice they are
        ''' restored.
        ''' </summary>
        Private Sub cbxDealerPeeksOn_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cbxDealerPeeksOn.SelectedIndexChanged
            If m_cbxDealerPeeksOn.SelectedIndex = 0 Then
                ' Indexes 3 and 4 are the two Early items, so a selection there moves to Late (1)
                ' before they are removed.
                If m_cbxSurrender.SelectedIndex > 2 Then
                    m_cbxSurrender.SelectedIndex = 1
                End If
                ' Removes the last item twice, taking away "Early vs. 10" and then "Early".
                m_cbxSurrender.Items.RemoveAt(m_cbxSurrender.Items.Count - 1)
                m_cbxSurrender.Items.RemoveAt(m_cbxSurrender.Items.Count - 1)
            Else
                ' The count check keeps a change between two peeking options from adding the Early
                ' items a second time.
                If m_cbxSurrender.Items.Count <> 5 Then
                    m_cbxSurrender.Items.Add("Early")
                    m_cbxSurrender.Items.Add("Early vs. 10")
                End If
            End If
        End Sub
    End Class
End Namespace
