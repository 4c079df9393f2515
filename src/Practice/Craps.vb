' Sets up a Craps practice session with three spin boxes and a put-bets check box at fixed
' positions. The spin boxes hold the free-odds maximum multiple and the field-bet payouts for
' rolls of 2 and 12. The constructor fixes each control's range and default, and Settings copies
' the limit selection and these four values into a Craps settings object. All three spin boxes
' share the two focus handlers, which enable inpMain only while one of them has focus.
Imports System.Windows.Forms

Imports BRARETEC.Casino.TableGame

Namespace Practice
    Public Class Craps
        Inherits Practice

#Region "Global variables"
        ''' <summary>
        ''' These are declared WithEvents so the shared GotFocus and LostFocus handlers below can
        ''' attach to them through Handles clauses.
        ''' </summary>
        Private WithEvents m_nudFreeOddsMaxMultiple As New NumericUpDown
        Private WithEvents m_nudFieldBetRoll2Odds As New NumericUpDown
        Private WithEvents m_nudFieldBetRoll12Odds As New NumericUpDown
        Private Const mbVERSION As Byte = 1
        Private Const msGAME_ID As String = "cra"

#Region "Settings"
        Private m_chkPutBets As New CheckBox
#End Region
#End Region

#Region "Constructors"
        Public Sub New(ByVal limit As Byte, ByVal bank As Integer)
            MyBase.New(msGAME_ID, frmLimits.LimitsType.Table, limit, bank)

            Me.Version = mbVERSION

            With New Label
                .Text = "Free odds max. multiple:"
                .Bounds = New Drawing.Rectangle(0, 54, 138, 20)
                .Parent = Me
            End With
            With Me.m_nudFreeOddsMaxMultiple
                .Bounds = New Drawing.Rectangle(136, 52, 58, 20)
                .Minimum = 1
                .Maximum = 100
                .Value = 3
                .Parent = Me
                ' The label spans x 0-138 and this box starts at x 136, so they overlap by two
                ' pixels. BringToFront keeps the box drawn above the label.
                .BringToFront()
            End With

            With New Label
                .Text = "Field bet roll 2 odds:"
                .Bounds = New Drawing.Rectangle(0, 78, 128, 20)
                .Parent = Me
            End With
            With Me.m_nudFieldBetRoll2Odds
                .Bounds = New Drawing.Rectangle(136, 76, 58, 20)
                .Minimum = 1
                .Maximum = 10
                .Value = 2
                .Parent = Me
            End With

            With New Label
                .Text = "Field bet roll 12 odds:"
                .Bounds = New Drawing.Rectangle(0, 102, 128, 20)
                .Parent = Me
            End With
            With Me.m_nudFieldBetRoll12Odds
                .Bounds = New Drawing.Rectangle(136, 100, 58, 20)
                .Minimum = 1
                .Maximum = 10
                .Value = 2
                .Parent = Me
            End With

            Me.m_chkPutBets = New CheckBox
            With Me.m_chkPutBets
                .Text = "Put bets"
                .Bounds = New Drawing.Rectangle(0, 124, 100, 24)
                .Parent = Me
            End With
        End Sub
#End Region

#Region "Method overrides"
        Public Overrides Function Settings() As Object
            ' If no limit is selected, SelectedIndex is -1 and Convert.ToByte throws.
            Dim theSettings As New Casino.TableGame.Craps.Settings( _
                Convert.ToByte(Me.cbxLimits.SelectedIndex))

            ' Each Decimal value is clamped by its Minimum and Maximum, for example 1-100 for the
            ' odds multiple, so Convert.ToInt32 stays in range.
            theSettings.BetFreeOddsMaxMultiple = _
                Convert.ToInt32(Me.m_nudFreeOddsMaxMultiple.Value)
            theSettings.FieldAreaRoll2Pay = _
                Convert.ToInt32(Me.m_nudFieldBetRoll2Odds.Value)
            theSettings.FieldAreaRoll12Pay = _
                Convert.ToInt32(Me.m_nudFieldBetRoll12Odds.Value)
            theSettings.PutBet = Me.m_chkPutBets.Checked

            Return theSettings
        End Function
#End Region

#Region "Event handlers"
        ''' <summary>
        ''' Runs for any of the three spin boxes. The LostFocus handler below disables inpMain
        ''' again.
        ''' </summary>
        Private Sub m_nudFreeOddsMaxMultiple_GotFocus(ByVal sender As Object, ByVal e As EventArgs) _
            Handles m_nudFreeOddsMaxMultiple.GotFocus, m_nudFieldBetRoll2Odds.GotFocus, m_nudFieldBetRoll12Odds.GotFocus
            Me.inpMain.Enabled = True
        End Sub

        Private Sub m_nudFreeOddsMaxMultiple_LostFocus(ByVal sender As Object, ByVal e As EventArgs) _
            Handles m_nudFreeOddsMaxMultiple.LostFocus, m_nudFieldBetRoll2Odds.LostFocus, m_nudFieldBetRoll12Odds.LostFocus
            Me.inpMain.Enabled = False
        End Sub
#End Region
    End Class
End Namespace
