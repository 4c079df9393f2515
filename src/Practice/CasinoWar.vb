' Sets up a Casino War practice session and adds spin boxes for deck count and shoe penetration at
' fixed positions. Settings combines the limit selection and both spin-box values into the game's
' settings object. The two focus handlers keep inpMain enabled only while one of the spin boxes
' has focus.
Option Strict On

Imports System.Windows.Forms
Imports BRARETEC.Casino
Imports BRARETEC.Casino.CardGame

Namespace Practice
    Public Class CasinoWar
        Inherits Practice

#Region "Global variables"
        Private WithEvents m_nudDecks As New NumericUpDown
        Private WithEvents m_nudPenetration As New NumericUpDown
        Private Const mbVERSION As Byte = 1
        Private Const msGAME_ID As String = "cas"
#End Region

#Region "Constructors"
        Public Sub New(ByVal limit As Byte, ByVal bank As Integer)
            MyBase.New(msGAME_ID, frmLimits.LimitsType.Table, limit, bank)

            Me.Version = mbVERSION

            ' The labels sit at x=0 and the spin boxes at x=98. The wider label ends at x=96, so
            ' no label overlaps its box.
            With New Label
                .Text = "Decks:"
                .Bounds = New Drawing.Rectangle(0, 54, 50, 20)
                .Parent = Me
            End With
            With Me.m_nudDecks
                .Bounds = New Drawing.Rectangle(98, 52, 52, 20)
                .Parent = Me
                .Minimum = 1
                .Maximum = 10
                .Value = 6
            End With

            With New Label
                .Text = "Penetration (%):"
                .Bounds = New Drawing.Rectangle(0, 76, 96, 20)
                .Parent = Me
            End With
            With Me.m_nudPenetration
                .Bounds = New Drawing.Rectangle(98, 74, 52, 20)
                .Parent = Me
                .Minimum = 0
                .Maximum = 80
                .Value = 60
            End With
        End Sub
#End Region

#Region "Method overrides"
        Public Overrides Function Settings() As Object
            ' If no limit is selected, SelectedIndex is -1 and Convert.ToByte throws.
            Dim theSettings As New Casino.CardGame.CasinoWar.Settings(Convert.ToByte(Me.cbxLimits.SelectedIndex))

            ' Value is a Decimal clamped to 1-10 or 0-80, so Convert.ToInt32 cannot overflow.
            theSettings.TotalDecks = Convert.ToInt32(Me.m_nudDecks.Value)
            theSettings.Penetration = Convert.ToInt32(Me.m_nudPenetration.Value)

            Return theSettings
        End Function
#End Region

#Region "EventHandlers"
        ''' <summary>
        ''' Both spin boxes share these handlers, so inpMain is enabled from the moment either box
        ''' gains focus until it loses it.
        ''' </summary>
        Private Sub m_nudDecks_GotFocus(ByVal sender As Object, ByVal e As EventArgs) _
            Handles m_nudDecks.GotFocus, m_nudPenetration.GotFocus
            Me.inpMain.Enabled = True
        End Sub

        Private Sub m_nudDecks_LostFocus(ByVal sender As Object, ByVal e As EventArgs) _
            Handles m_nudDecks.LostFocus, m_nudPenetration.LostFocus
            Me.inpMain.Enabled = False
        End Sub
#End Region
    End Class
End Namespace
