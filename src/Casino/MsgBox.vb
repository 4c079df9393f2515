Imports System.Drawing.Imaging

Namespace Casino
    Friend Class MsgBox
        Inherits CGDialog

        Public Enum Style As Integer
            Default1 = 0
            YesNo = 1
        End Enum

        Private WithEvents m_btnOK As CGButton
        Private m_lblMessage As Label
        Private m_sndMsgBox As SoundEffect

        ''' <summary>
        ''' Centred over the game and hidden until ShowDialog.
        ''' </summary>
        Public Sub New(ByVal parent As Game)
            MyBase.New("MsgBox")
            ' A size other than the panel's default raises Resize, which makes the face.
            Me.Bounds = New Rectangle(20, 84, 200, 92)

            m_lblMessage = New Label()
            m_lblMessage.Bounds = New Rectangle(8, 8, 184, 52)
            m_lblMessage.BackColor = Color.White
            m_lblMessage.TextAlign = ContentAlignment.MiddleCenter
            m_lblMessage.Parent = Me
            m_btnOK = New CGButton(Me, "OK", New Rectangle(81, 64, 38, 20))
            m_sndMsgBox = New SoundEffect("MsgBox.wav")

            ' The parent must be set before Enabled changes, since the change reaches the game.
            Me.Parent = parent
            Me.Enabled = False
        End Sub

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
