Namespace Casino.TableGame

    Partial Public NotInheritable Class Craps

        ''' <summary>
        ''' Lays out the 72 areas of Craps.dat, the dice with their two roll paths and the point
        ''' marker, and opens on a come-out roll. The roll button throws; the new button readies
        ''' the next throw.
        ''' </summary>
        Public Sub New(ByVal settings As Craps.Settings)
            MyBase.New(3)

            Me.Text = "Craps"
            MySettings = settings
            BetTotalMin = MySettings.BetTotalMin
            BetTotalMax = MySettings.BetTotalMax
            WinLimit = MySettings.WinLimit
            TableChips = CType(RM.GetObject("ChipSmall.png"), Bitmap)
            TableChipGray = CType(RM.GetObject("ChipSmallGray.png"), Bitmap)
            Background = CType(RM.GetObject("CrapsTable.png"), Bitmap)

            ' Buy and lay bets lie on chips of their own, swapped in by OnMouseUp.
            ReDim imgTmpChips(5)
            imgTmpChips(4) = CType(RM.GetObject("ChipSmallLay.png"), Bitmap)
            imgTmpChips(5) = CType(RM.GetObject("ChipSmallBuy.png"), Bitmap)

            ' The faces, the point marker (off and on) and the tumbling dice.
            Dim faces As Bitmap = CType(RM.GetObject("CrapsDice.png"), Bitmap)
            Dim tumbling As Bitmap = CType(RM.GetObject("CrapsDiceRoll.png"), Bitmap)
            ReDim tdDices(7)
            For i As Integer = 0 To 7
                Select Case i
                    Case DiceIndexPoint
                        tdDices(i) = New Sprite(CType(RM.GetObject("CrapsPuck.png"), Bitmap), 2, 2, Me)
                    Case DiceIndexRollLeft, DiceIndexRollRight
                        tdDices(i) = New Sprite(tumbling, 10, 2, Me)
                        tdDices(i).Visible = False
                    Case DiceIndexLeft, DiceIndexRight
                        tdDices(i) = New Sprite(faces, 6, 2, Me)
                    Case Else
                        tdDices(i) = New Sprite(faces, 6, 2, Me)
                        tdDices(i).Visible = False
                End Select
            Next
            tdDices(DiceIndexLeft).Location = New Point(110, 204)
            tdDices(DiceIndexRight).Location = New Point(156, 204)

            ' Nine points each, from the thrower's end of the table to where the dice land.
            ReDim DiceRollLeftPoints(DiceRollTmrTimeMax)
            ReDim DiceRollRightPoints(DiceRollTmrTimeMax)
            For i As Integer = 0 To DiceRollTmrTimeMax
                DiceRollLeftPoints(i) = New Point(30 + 10 * i, 150 + 7 * i)
                DiceRollRightPoints(i) = New Point(60 + 12 * i, 140 + 8 * i)
            Next
            RandomDiceMotion = New Random() {New Random(), New Random()}

            RollSound = New SoundEffect("CrapsDice.wav")
            tmrDiceRoll = New System.Windows.Forms.Timer()
            tmrDiceRoll.Interval = 80

            LoadData(CType(RM.GetObject("Craps.dat"), String))
            RollingData.ComeOutRoll = True
            BetAreas_SetComeOutRoll()
            DisplayPointDice()

            AddHandler Me.ButtonRoll_Clicked, AddressOf DisplayRollingInfo
            AddHandler Me.ButtonNew_Clicked, AddressOf NextRoll

            Draw()
            Info("Place your bets")
        End Sub

    End Class

End Namespace
