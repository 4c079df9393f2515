' Sets up a Caribbean Poker practice session: it passes the game ID and table-limits mode to the
' Practice base, sets its version, and turns the chosen limit into the game's settings object.
Imports BRARETEC.Casino
Imports BRARETEC.Casino.CardGame
Imports System.Windows.Forms

Namespace Practice
    Public Class CarribbeanPoker
        Inherits Practice

#Region "Global variables"
        Private WithEvents m_nudDecks As New NumericUpDown
        Private WithEvents m_nudPenetration As New NumericUpDown
        Private Const mbVERSION As Byte = 1
        Private Const msGAME_ID As String = "car"
#End Region

#Region "Constructors"
        Public Sub New(ByVal limit As Byte, ByVal bank As Integer)
            MyBase.New(msGAME_ID, frmLimits.LimitsType.Table, limit, bank)

            Me.Version = mbVERSION
        End Sub
#End Region

#Region "Method overrides"
        Public Overrides Function Settings() As Object
            ' Convert.ToByte throws if SelectedIndex is -1, so a limit must be selected before
            ' Settings is called.
            Return New Casino.CardGame.CaribbeanPoker.Settings(Convert.ToByte(Me.cbxLimits.SelectedIndex))
        End Function
#End Region
    End Class
End Namespace
