Imports System.Windows.Forms
Imports System.Drawing

Namespace Casino.Roulette
    Partial Class NeighbourBetDialog
        Inherits CGDialog

#Region " Declarations "

        Friend WithEvents BetAmount As New NumericUpDown
        Private WithEvents m_btnOK As CGButton
        Private WithEvents m_nudNeighbours As New NumericUpDown
        Private WithEvents m_btnCancel As CGButton
        Private WithEvents m_tbrNumber As New TrackBar
        Private m_lblNumbers As New Label
        Private m_rsbResult As RouletteResultBox
        Private m_tbxNumberOfBets As New TextBox
        Private m_tbxTotal As New TextBox

#End Region 'Declarations

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Dim ctrl As Control
            For Each ctrl In Me.Controls
                ctrl.Dispose()
                ctrl = Nothing
            Next
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
