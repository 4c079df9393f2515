' Draws a line of text on a game layer using a bitmap font, a strip image that holds the glyphs
' side by side. A string gives each glyph's character and an array gives each glyph's width. The
' constructor turns the widths into source rectangles. Draw erases the label's screen rectangle,
' measures the text, places it by alignment, copies each glyph and then asks the game to repaint
' the rectangle. Text, Location and Visible redraw only when their value changes.
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Casino
    Friend NotInheritable Class ClickableLabel
        Private m_parent As Game  'The parent game
        Private m_location As Point 'The upper left corner where the sprite will b drawn
        Private m_width As Integer
        Private m_screen As Rectangle 'The rectangle of the screen where the sprite is located
        Private m_visible As Boolean = True  'The visibility
        Private m_chars As String ' The string of uppercase letters
        Private recChars() As Rectangle 'Rectangles of filled characters
        Private m_text As String = ""
        ''' <summary>
        ''' Shared, so each new label replaces the font strip used by every label.
        ''' </summary>
        Private Shared bmpFont As Bitmap
        Private m_layer As Integer ''The layer where the sprite will be drawn
        Private m_alignment As HorizontalAlignment = HorizontalAlignment.Left

        Public Sub New(ByVal bmpFont As Bitmap, ByVal layer As Integer, ByVal parent As Game, ByVal location As Point, ByVal width As Integer, ByVal chars As String, ByVal charsWidth As Integer())
            ClickableLabel.bmpFont = bmpFont
            m_layer = layer
            m_parent = parent
            m_width = width
            m_location = location
            ' The label's area is its given width by the font strip's height.
            m_screen = New Rectangle(m_location.X, m_location.Y, m_width, bmpFont.Height)
            m_chars = chars
            ' Glyph i's rectangle starts where glyph i-1 ends, so widths 5, 7 and 6 give x
            ' positions 0, 5 and 12. chars and charsWidth must be the same length, since the loop
            ' runs over chars while the array is sized from the widths.
            ReDim recChars(charsWidth.Length - 1)
            recChars(0) = New Rectangle(0, 0, charsWidth(0), bmpFont.Height)

            For i As Integer = 1 To m_chars.Length - 1
                recChars(i) = New Rectangle(recChars(i - 1).X + charsWidth(i - 1), 0, charsWidth(i), bmpFont.Height)
            Next
        End Sub

        ''' <summary>
        ''' Takes effect at the next redraw; setting it draws nothing.
        ''' </summary>
        Public WriteOnly Property Alignment() As HorizontalAlignment
            Set(ByVal Value As HorizontalAlignment)
                Me.m_alignment = Value
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return Me.m_visible
            End Get
            Set(ByVal value As Boolean)
                If Me.m_visible = value Then
                    Exit Property
                End If

                Me.m_visible = value

                If Me.m_visible Then
                    Draw()
                Else
                    ' Hiding fills the label's area with the magenta brush and then requests a
                    ' repaint.
                    Me.m_parent(Me.m_layer).FillRectangle([Const].MAGENTA_BRUSH, Me.m_screen)
                    Me.m_parent.AddRefreshRect(Me.m_screen)
                End If
            End Set
        End Property

        Public Property Location() As Point
            Get
                Return Me.m_location
            End Get
            Set(ByVal value As Point)
                ' The old area is erased only if it is non-empty, and its size carries over to the
                ' new position.
                If Not Me.m_screen.IsEmpty Then
                    Me.m_parent(Me.m_layer).FillRectangle([Const].MAGENTA_BRUSH, Me.m_screen)
                    Me.m_parent.AddRefreshRect(Me.m_screen)
                End If

                Me.m_location = value
                Me.m_screen = New Rectangle(Me.m_location.X, Me.m_location.Y, m_screen.Width, m_screen.Height)

                Draw()
            End Set
        End Property

        Private Sub Draw()
            If Not Me.m_visible Then
                Return
            End If

            Dim n As Integer
            Dim i As Integer
            Dim w As Integer
            Dim p As Integer

            Me.m_parent(Me.m_layer).FillRectangle([Const].MAGENTA_BRUSH, Me.m_screen)

            'Calculate width
            w = 0

            For n = 0 To m_text.Length - 1
                ' Each character of the text must appear in chars; otherwise IndexOf gives -1 and
                ' the lookup into recChars throws.
                w = w + Me.recChars(m_chars.IndexOf(m_text(n))).Width
            Next

            ' Example: a label 100 wide at x 10 showing text 40 wide starts at 70 when right
            ' aligned and at 40 when centred. Any other alignment starts at x 10.
            If m_alignment = HorizontalAlignment.Right Then
                p = Me.m_location.X + m_width - w
            ElseIf m_alignment = HorizontalAlignment.Center Then
                p = Me.m_location.X + (m_width - w) \ 2
            Else
                p = Me.m_location.X
            End If

            For n = 0 To m_text.Length - 1
                i = m_chars.IndexOf(m_text(n))

                ' Copies the glyph's column of the font strip to the pen position, then advances
                ' the pen by the glyph's width.
                Me.m_parent(Me.m_layer).DrawImage(bmpFont, p, Me.m_location.Y, New Rectangle(Me.recChars(i).X, 0, Me.recChars(i).Width, bmpFont.Height), GraphicsUnit.Pixel)
                p = p + Me.recChars(i).Width
            Next

            Me.m_parent.AddRefreshRect(Me.m_screen)
        End Sub

        Public Property Text() As String
            Get
                Return m_text
            End Get
            Set(ByVal Value As String)
                ' Assigning the same text returns without redrawing.
                If m_text = Value Then
                    Exit Property
                End If

                Me.m_text = Value

                Draw()
            End Set
        End Property

        Public Sub Delete()
            ' Erases and repaints the area but leaves Visible unchanged, so a later Text or
            ' Location change draws the label again.
            Me.m_parent(Me.m_layer).FillRectangle([Const].MAGENTA_BRUSH, Me.m_screen)
            Me.m_parent.AddRefreshRect(Me.m_screen)
        End Sub

    End Class
End Namespace
