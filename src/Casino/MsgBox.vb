Imports System.Drawing.Imaging

Namespace Casino
    Friend Class MsgBox
        Inherits CGDialog

        Public Enum Style As Integer
            Default1 = 0
            YesNo = 1
        End Enum

        Private WithEvents m_btnOK As CGButton
        Private m_lblMessage As AlignAndClickableLabel
        Private m_sndMsgBox As Sound

        ''' <summary>
        ''' Returns at once. Enabling the dialog shows it and disables the game's buttons until OK
        ''' is clicked.
        ''' </summary>
        Public Sub ShowDialog(ByVal message As String)
            Me.m_lblMessage.Text = message
            m_sndMsgBox.Play()

            Me.Enabled = True
        End Sub

        Private Sub m_btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnOK.Click
            Me.Enabled = False
        End Sub
    End Class
End Namespace
