Imports System.IO
Imports BRARETEC.Casino
Imports BRARETEC.Casino.CardGame

''' <summary>
''' The practice panels as the Practice menu shows them; OK starts the game the way
''' frmMain.StartPractice does.
''' </summary>
Public Class PracticeTests

    ''' <summary>
    ''' Reads a panel's field or property by name through Member, which searches the panel's type
    ''' and then its base types, and casts the result. A name that matches nothing throws
    ''' MissingMemberException.
    ''' </summary>
    Private Shared Function Control(Of T As Control)(ByVal panel As Object, ByVal name As String) As T
        Return CType(Member(panel, name), T)
    End Function

    ''' <summary>
    ''' Gives each saved practice file its own temp path: a 32-hex-digit GUID plus the extension,
    ''' which is passed in without its dot.
    ''' </summary>
    Private Shared Function TempFile(ByVal extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & "." & extension)
    End Function

    <Fact>
    Public Sub BlackjackPracticeStartsTheGameWithItsRules()
        Using window As frmMain = MainWindow()
            ' A fresh Blackjack practice panel. Its controls are set directly, and StartPractice
            ' then reads them into the game's settings.
            Dim panel As Practice.Practice = window.PracticePanel("Blackjack")
            Control(Of NumericUpDown)(panel, "m_nudDecks").Value = 2
            Control(Of ComboBox)(panel, "m_cbxSurrender").SelectedIndex = 1
            Control(Of CheckBox)(panel, "m_ckbDealerStandsOnSoft17").Checked = False
            Control(Of NumericUpDown)(panel, "nudBank").Value = 500

            ' No splits disables the split options; the double range limits itself.
            Control(Of NumericUpDown)(panel, "m_nudMaxSplits").Value = 0
            Assert.False(Control(Of CheckBox)(panel, "m_ckbExactPairSplit").Enabled)
            Assert.False(Control(Of ComboBox)(panel, "m_cbxSplitAceRule").Enabled)
            ' Raising the lower double total to 10 lifts the upper box's Minimum to 10, so the
            ' range can never run backwards.
            Control(Of NumericUpDown)(panel, "m_nudDDFrom").Value = 10
            Assert.Equal(10D, Control(Of NumericUpDown)(panel, "m_nudDDTo").Minimum)

            ' Builds the game from the panel as the Practice menu's OK does. The asserts below map
            ' each control to its setting.
            Dim game As Game = window.StartPractice(panel)
            Dim rules As Blackjack.Settings = CType(Member(game, "m_settings"), Blackjack.Settings)
            Assert.Equal(2, rules.TotalDecks)
            ' Surrender index 1 becomes Late; the next test relies on the same mapping.
            Assert.Equal(Blackjack.SurrenderCondition.Late, rules.SurrenderCondition)
            ' Zero maximum splits arrives as ResplitsAllowed 0.
            Assert.Equal(0, rules.ResplitsAllowed)
            Assert.False(rules.DealerStandOnSoft17)
            ' Element 0 of DDOnTotalRange is the range's lower end, the 10 set in m_nudDDFrom.
            Assert.Equal(10, rules.DDOnTotalRange(0))
            ' The practice bank comes from nudBank, not from the window's 10000.
            Assert.Equal(500.0, game.Bank)

            ' Late surrender is offered at the table; the practice bank never reaches the player's.
            Press(game, 30, 207)
            ' Fixes the first four cards dealt, so the round that follows, and the Surrender
            ' button it shows, is the same on every run.
            Stack(game, "10S", "9H", "6D", "8C")
            game.ShortCutKey(Keys.D)
            ' Settle pumps messages until the deal's worker has finished, so the button's
            ' visibility is read after the deal completes.
            Settle(game)
            Assert.True(CType(Member(game, "m_btnSurrender"), Control).Visible)
            window.CloseGame()
            ' The practice game closes without changing the window's bank. Compare
            ' ClosingAGameHandsItsBankBack, where a game that is not a practice game returns its
            ' bank.
            Assert.Equal(10000.0, window.Bank)
        End Using
    End Sub

    <Fact>
    Public Sub EarlySurrenderFollowsTheDealersPeek()
        Using window As frmMain = MainWindow()
            Dim panel As Practice.Practice = window.PracticePanel("Blackjack")
            Dim surrender As ComboBox = Control(Of ComboBox)(panel, "m_cbxSurrender")
            Dim peek As ComboBox = Control(Of ComboBox)(panel, "m_cbxDealerPeeksOn")
            ' Index 3 is one of the Early surrender items, which exist only while the dealer
            ' peeks.
            surrender.SelectedIndex = 3

            ' Without the peek the Early items go, and Early falls back to Late.
            peek.SelectedIndex = 0
            ' Dropping the peek removes two items, leaving 3 of 5. Index 3 no longer exists, so
            ' the selection falls to 1, Late.
            Assert.Equal(3, surrender.Items.Count)
            Assert.Equal(1, surrender.SelectedIndex)

            ' They come back, once, with a peek.
            peek.SelectedIndex = 1
            peek.SelectedIndex = 2
            ' After two peek choices in a row the count is 3 + 2 = 5, not 7.
            Assert.Equal(5, surrender.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub BlackjackPracticeFilesRoundTripAndStopAtTheDamage()
        Using window As frmMain = MainWindow()
            Dim saved As Practice.Practice = window.PracticePanel("Blackjack")
            Control(Of NumericUpDown)(saved, "m_nudDecks").Value = 3
            Control(Of CheckBox)(saved, "m_ckbHoleCard").Checked = False
            Control(Of ComboBox)(saved, "m_cbxInsurance").SelectedIndex = 2
            Control(Of NumericUpDown)(saved, "m_nudDDonCardNo").Value = 4
            Dim file As String = TempFile(saved.Extension)
            saved.SaveFile(file)
            ' Blackjack's Extension is "bla", and TempFile appends it after a dot.
            Assert.EndsWith(".bla", file)

            Dim loaded As Practice.Practice = window.PracticePanel("Blackjack")
            loaded.LoadFile(file, True)
            Assert.Equal(3D, Control(Of NumericUpDown)(loaded, "m_nudDecks").Value)
            Assert.False(Control(Of CheckBox)(loaded, "m_ckbHoleCard").Checked)
            Assert.Equal(2, Control(Of ComboBox)(loaded, "m_cbxInsurance").SelectedIndex)
            Assert.Equal(4D, Control(Of NumericUpDown)(loaded, "m_nudDDonCardNo").Value)

            ' Doubling on 12 to 15 and early surrender load into a panel that doubles up to 11
            ' and does not peek.
            Control(Of NumericUpDown)(saved, "m_nudDDTo").Value = 15
            Control(Of NumericUpDown)(saved, "m_nudDDFrom").Value = 12
            Control(Of ComboBox)(saved, "m_cbxSurrender").SelectedIndex = 3
            saved.SaveFile(file)
            loaded = window.PracticePanel("Blackjack")
            ' With no peek this panel offers only three surrender items. The asserted index 3 can
            ' exist only once loading has brought the Early items back.
            Control(Of ComboBox)(loaded, "m_cbxDealerPeeksOn").SelectedIndex = 0
            loaded.LoadFile(file, True)
            Assert.Equal(12D, Control(Of NumericUpDown)(loaded, "m_nudDDFrom").Value)
            Assert.Equal(15D, Control(Of NumericUpDown)(loaded, "m_nudDDTo").Value)
            Assert.Equal(3, Control(Of ComboBox)(loaded, "m_cbxSurrender").SelectedIndex)

            ' A file cut short in the double-on-card box: what comes before loads, that box and
            ' the rest stay as they were, and the error message shows.
            Dim bytes() As Byte = IO.File.ReadAllBytes(file)
            ' Drops the file's last four bytes: a 100-byte file keeps 96.
            IO.File.WriteAllBytes(file, bytes.Take(bytes.Length - 4).ToArray())
            Dim damaged As Practice.Practice = window.PracticePanel("Blackjack")
            Dim message As String = Nothing
            ' A Forms Timer ticks on this thread's message loop, including a loop run by any
            ' dialog that LoadFile shows. That lets the handler find the window by its caption and
            ' close it without a second thread.
            Dim closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        ' ToArray takes a snapshot, because closing a form changes
                                        ' OpenForms while the loop is still running.
                                        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                            If form.Text = "Error Loading File" Then
                                                ' message stays Nothing unless the dialog appeared,
                                                ' and that makes the assert below fail.
                                                message = form.Text
                                                form.Close()
                                            End If
                                        Next
                                    End Sub
            closer.Start()
            damaged.LoadFile(file, False)
            ' The timer is stopped so it does not go on closing windows in later code.
            closer.Stop()
            Assert.Equal("Error Loading File", message)
            Assert.Equal(3D, Control(Of NumericUpDown)(damaged, "m_nudDecks").Value)
            Assert.Equal(2, Control(Of ComboBox)(damaged, "m_cbxInsurance").SelectedIndex)
            ' This box shows 2, the fresh panel's value, not the saved 4: the load stopped at this
            ' box.
            Assert.Equal(2D, Control(Of NumericUpDown)(damaged, "m_nudDDonCardNo").Value)
            Assert.Equal(3, Control(Of ComboBox)(damaged, "m_cbxDealerPeeksOn").SelectedIndex)
            IO.File.Delete(file)
        End Using
    End Sub

    <Fact>
    Public Sub CaribbeanWarAndCrapsPracticeReachTheirGamesAndKeepTheirFiles()
        Using window As frmMain = MainWindow()
            ' Caribbean Poker: the high limit and the bank.
            Dim panel As Practice.Practice = window.PracticePanel("Caribbean Poker")
            ' Limit index 2 arrives as a BetMin of 100.
            Control(Of ComboBox)(panel, "cbxLimits").SelectedIndex = 2
            Control(Of NumericUpDown)(panel, "nudBank").Value = 700
            Dim game As Game = window.StartPractice(panel)
            ' Each game keeps its settings under its own field name (m_settings, _Settings,
            ' mSettings, MySettings), so each test names it exactly.
            Assert.Equal(100, CType(Member(game, "_Settings"), CaribbeanPoker.Settings).BetMin)
            Assert.Equal(700.0, game.Bank)

            ' Casino War: decks and penetration, kept by its file.
            panel = window.PracticePanel("Casino War")
            Control(Of NumericUpDown)(panel, "m_nudDecks").Value = 3
            Control(Of NumericUpDown)(panel, "m_nudPenetration").Value = 50
            Dim file As String = TempFile(panel.Extension)
            panel.SaveFile(file)
            panel = window.PracticePanel("Casino War")
            ' Loads the saved file into a second, untouched panel. The values asserted below can
            ' then only have come from the file.
            panel.LoadFile(file, True)
            game = window.StartPractice(panel)
            Dim war As CasinoWar.Settings = CType(Member(game, "mSettings"), CasinoWar.Settings)
            Assert.Equal(3, war.TotalDecks)
            Assert.Equal(50, war.Penetration)
            IO.File.Delete(file)

            ' Craps: the free-odds multiple, the field payouts and put bets, kept by its file.
            panel = window.PracticePanel("Craps")
            Control(Of NumericUpDown)(panel, "m_nudFreeOddsMaxMultiple").Value = 5
            Control(Of NumericUpDown)(panel, "m_nudFieldBetRoll2Odds").Value = 3
            Control(Of NumericUpDown)(panel, "m_nudFieldBetRoll12Odds").Value = 4
            Control(Of CheckBox)(panel, "m_chkPutBets").Checked = True
            file = TempFile(panel.Extension)
            panel.SaveFile(file)
            panel = window.PracticePanel("Craps")
            panel.LoadFile(file, True)
            game = window.StartPractice(panel)
            Dim craps As Casino.TableGame.Craps.Settings = CType(Member(game, "MySettings"), Casino.TableGame.Craps.Settings)
            ' The three boxes arrive in order as the odds multiple, the field's pay on 2 and the
            ' field's pay on 12.
            Assert.Equal({5, 3, 4}, {craps.BetFreeOddsMaxMultiple, craps.FieldAreaRoll2Pay, craps.FieldAreaRoll12Pay})
            Assert.True(craps.PutBet)
            IO.File.Delete(file)
        End Using
    End Sub

End Class
