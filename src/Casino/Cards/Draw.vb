' Renders Deck.Card values onto parentGame's layers by copying regions of two card sheet bitmaps.
' LoadBigCards and LoadSmallCards must run before cards of that size are drawn, because they
' supply both the sheets and the cell sizes. FaceUp, FaceDown and Clear each draw onto
' parentGame(layer) and then pass the card's bounds to parentGame.Draw. A card whose Bounds width
' equals SMALL_WIDTH is drawn from the small sheet, and any other width uses the big sheet.
Option Explicit On 

Namespace Casino.Cards
    Public Class Draw
        Implements IDisposable
        Enum Card
            Small = 0
            Big = 1
        End Enum

        'Cardsize is C(width, height)
        Private Const SMALL_WIDTH As Integer = 21
        Private Const SMALL_HEIGHT As Integer = 29

        ''' <summary>
        ''' The big sheet is cut into a grid of MAXROW rows and MAXCOL columns of equal cells.
        ''' </summary>
        Private Const MAXROW As Integer = 4
        Private Const MAXCOL As Integer = 14

        Private faceValueNames() As String = {"", "A", "2", "3", "4", "5", _
            "6", "7", "8", "9", "10", "J", "Q", "K", "J"}

        Private parentGame As Game
        Private bigBitmap As Bitmap
        Private smallCardsBitmap As Bitmap
        ''' <summary>
        ''' Set up in New so that magenta pixels in the sheets are left out wherever this is passed
        ''' to DrawImage.
        ''' </summary>
        Private imAttr As New System.Drawing.Imaging.ImageAttributes
        ''' <summary>
        ''' Both entries stay 0 by 0 until the matching Load method runs.
        ''' </summary>
        Private cardSize(1) As Size

        'User decides if he want's to load the big or the small cards
        'big gives more quality and the small card looks a bit nicer on 
        'the smaller screen

        Public Sub New(ByVal parent As Game)
            Me.parentGame = parent
            imAttr.SetColorKey(System.Drawing.Color.Magenta, _
                System.Drawing.Color.Magenta)
        End Sub

        ''' <summary>
        ''' Draws the loaded image into a new bitmap of the same size and then disposes the loaded
        ''' one, so bigBitmap is a separate copy.
        ''' </summary>
        Public Sub LoadBigCards(ByVal bigCardsName As String)
            Dim tempImage As Bitmap
            tempImage = CType(RM.GetObject(bigCardsName), Bitmap)
            bigBitmap = New Bitmap(tempImage.Width, tempImage.Height)
            Dim g As Graphics = System.Drawing.Graphics.FromImage(bigBitmap)
            g.DrawImage(tempImage, 0, 0)
            g.Dispose()
            tempImage.Dispose()

            ' Integer division of the sheet size by the grid; for example, a 994 by 384 sheet
            ' gives 71 by 96 cells.
            cardSize(Draw.Card.Big) = New Size(bigBitmap.Width \ MAXCOL, _
                bigBitmap.Height \ MAXROW)

        End Sub
        Public Sub LoadSmallCards(ByVal smallCardsName As String)
            ' Small cells have a fixed 21 by 29 size, whatever the sheet's dimensions are.
            smallCardsBitmap = CType(RM.GetObject(smallCardsName), Bitmap)
            cardSize(Draw.Card.Small) = New Size(SMALL_WIDTH, SMALL_HEIGHT)
        End Sub

        Public Overridable Sub FaceUp(ByVal card As Cards.Deck.Card, ByVal layer As Integer)
            ' Big cards read column FaceValue minus 1 and row Suit: with 71 by 96 cells, a face
            ' value of 3 and a suit value of 2 read from x 142, y 192.
            If (card.Bounds.Width <> SMALL_WIDTH) Then
                'Draw big cards
                parentGame(layer).DrawImage(bigBitmap, card.Bounds, _
                    (CInt(card.FaceValue) - 1) * cardSize(Draw.Card.Big).Width, _
                    CInt(card.Suit) * cardSize(Draw.Card.Big).Height, _
                    cardSize(Draw.Card.Big).Width, _
                    cardSize(Draw.Card.Big).Height, _
                    System.Drawing.GraphicsUnit.Pixel, _
                    imAttr)
            Else
                'Draw small cards
                parentGame(layer).DrawImage(smallCardsBitmap, card.Bounds, _
                    126, _
                    0, _
                    cardSize(Draw.Card.Small).Width, _
                    cardSize(Draw.Card.Small).Height, _
                    System.Drawing.GraphicsUnit.Pixel, _
                    imAttr)
                ' The blank small face comes from x 126. The face glyph is the 9 by 9 cell at x
                ' FaceValue times 9, from the row at y 0 for Spades and Clubs and y 9 for other
                ' suits. The suit icon is the 7 by 7 cell at x Suit times 7, y 18. Both overlays
                ' are drawn without the color key.
                If card.Suit = Suit.Spades OrElse _
                    card.Suit = Suit.Clubs Then
                    parentGame(layer).DrawImage(smallCardsBitmap, card.Location.X + 1, _
                        card.Location.Y + 1, New Rectangle(CInt(card.FaceValue) * 9, 0, 9, 9), _
                        GraphicsUnit.Pixel)
                Else
                    parentGame(layer).DrawImage(smallCardsBitmap, card.Location.X + 1, _
                        card.Location.Y + 1, New Rectangle(CInt(card.FaceValue) * 9, 9, 9, 9), _
                        GraphicsUnit.Pixel)
                End If
                'Draw small suits on bottom of small cards
                parentGame(layer).DrawImage(smallCardsBitmap, card.Location.X + 2, _
                    card.Location.Y + 11, New Rectangle(CInt(card.Suit) * 7, 18, 7, 7), _
                    GraphicsUnit.Pixel)

            End If
            parentGame.Draw(card.Bounds)
        End Sub

        Public Sub FaceDown(ByVal card As Cards.Deck.Card, _
            ByVal layer As Integer, ByVal red As Boolean)
            'Chosing red or blue cards
            If (card.Bounds.Width <> SMALL_WIDTH) Then
                ' Backs sit in the last big column, MAXCOL minus 1, on row 1 when red is True and
                ' on row 2 otherwise; with 71 by 96 cells that is x 923 and y 96 or 192.
                If (red = True) Then
                    parentGame(layer).DrawImage(bigBitmap, card.Bounds, _
                        cardSize(Draw.Card.Big).Width * (MAXCOL - 1), _
                        cardSize(Draw.Card.Big).Height, _
                        cardSize(Draw.Card.Big).Width, _
                        cardSize(Draw.Card.Big).Height, _
                        GraphicsUnit.Pixel, _
                        imAttr)
                Else
                    parentGame(layer).DrawImage(bigBitmap, card.Bounds, _
                        cardSize(Draw.Card.Big).Width * (MAXCOL - 1), _
                        cardSize(Draw.Card.Big).Height * 2, _
                        cardSize(Draw.Card.Big).Width, _
                        cardSize(Draw.Card.Big).Height, _
                        GraphicsUnit.Pixel, _
                        imAttr)
                End If
                'Update specific screen area for the card
                parentGame.Draw(card.Bounds)
            Else
                'Draw small face down card
                parentGame(layer).DrawImage(smallCardsBitmap, card.Bounds, _
                    SMALL_WIDTH * 7, _
                    0, _
                    cardSize(Draw.Card.Small).Width, _
                    cardSize(Draw.Card.Small).Height, _
                    GraphicsUnit.Pixel, _
                    imAttr)
                ' The small back drawn above ignores red and always comes from x 147, which is
                ' SMALL_WIDTH times 7.
                parentGame.Draw(card.Bounds)
            End If

        End Sub
        ''' <summary>
        ''' Paints over the card's bounds on the layer with [Const].MAGENTA_BRUSH and refreshes that
        ''' area; the card itself is not changed.
        ''' </summary>
        Public Sub Clear(ByVal card As Cards.Deck.Card, ByVal layer As Integer)
            parentGame(layer).FillRectangle([Const].MAGENTA_BRUSH, card.Bounds)
            parentGame.Draw(card.Bounds)
        End Sub

        ''' <summary>
        ''' Each bitmap is set to Nothing after it is disposed, so a repeated call skips it.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            If (bigBitmap IsNot Nothing) Then
                bigBitmap.Dispose()
                bigBitmap = Nothing
            End If
            If (smallCardsBitmap IsNot Nothing) Then
                smallCardsBitmap.Dispose()
                smallCardsBitmap = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The parameter shadows the cardSize field, hence Me.cardSize; the result is 0 until the
        ''' matching Load method has run.
        ''' </summary>
        Public Function Width(ByVal cardSize As Cards.Draw.Card) As Integer
            Width = Me.cardSize(cardSize).Width
        End Function

        Public Function Height(ByVal cardSize As Draw.Card) As Integer
            Height = Me.cardSize(cardSize).Height
        End Function

        ''' <summary>
        ''' Returns the live bitmap, which becomes Nothing after Dispose.
        ''' </summary>
        Public ReadOnly Property BigCardsBitmap() As System.Drawing.Bitmap
            Get
                Return bigBitmap
            End Get
        End Property
    End Class
End Namespace
