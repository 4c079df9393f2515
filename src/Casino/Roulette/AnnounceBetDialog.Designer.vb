Namespace Casino.Roulette
    Partial Class AnnounceBetDialog
        Inherits CGDialog

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Dim c As Control
            For Each c In Me.Controls
                c.Dispose()
                c = Nothing
            Next
            MyBase.Dispose(disposing)
        End Sub

        Friend WithEvents BetInput As New System.Windows.Forms.NumericUpDown
        Private WithEvents m_btnOK As CGButton
        Private WithEvents m_btnCancel As CGButton
        Private WithEvents m_lbxBets As New System.Windows.Forms.ListBox
        Private txtDescription As New System.Windows.Forms.TextBox
        Private txtMult As New System.Windows.Forms.TextBox
        Private txtTotal As New System.Windows.Forms.TextBox

    End Class
End Namespace
