''' <summary>
''' A button on a game or a dialog. It never takes the focus, so the keys stay with the game.
''' </summary>
Friend Class CGButton
    Inherits Button

    Public Sub New(ByVal parent As Control, ByVal text As String, ByVal bounds As Rectangle)
        Me.SetStyle(ControlStyles.Selectable, False)
        Me.Font = New Font("Tahoma", 7, FontStyle.Regular)
        Me.Text = text
        Me.Bounds = bounds
        Me.Parent = parent
    End Sub
End Class
