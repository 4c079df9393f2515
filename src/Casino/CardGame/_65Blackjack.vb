' Builds the 6:5 variant of Blackjack with its own caption, then draws the title image through
' Me(0) and redraws that strip.
Namespace Casino.CardGame

Public Class _65Blackjack
	Inherits Blackjack

	Public Sub New(ByVal limits As Integer)
		Me.New(New Blackjack.Settings(limits))
	End Sub

	Public Sub New(ByVal settings As Blackjack.Settings)
		MyBase.New(settings)

		Text = "6:5 Blackjack"
		Me(0).DrawImage(CType(RM.GetObject("6-5BlackjackTitle.png"), Bitmap), 44, 66)
		Draw(New Rectangle(44, 65, 154, 11))
	End Sub

End Class

End Namespace
