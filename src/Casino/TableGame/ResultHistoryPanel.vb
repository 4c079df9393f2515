' Keeps a scrolling list of short text lines drawn straight onto the game surface, with the newest
' line at the top. The constructor paints a black box with a white border, and TotalLines sets the
' pixel height of each line. Each Add first scrolls the existing pixels down one line height
' through ShiftLines, then draws the new text in the freed top row, so the oldest line drops off
' the bottom.
Namespace Casino.TableGame
    Friend Class ResultHistoryPanel
        Inherits CGControl

        Private m_lineHeight As Integer
        ''' <summary>
        ''' Stays False until the first Add, so that call draws into the empty box without
        ''' scrolling.
        ''' </summary>
        Private m_hasText As Boolean = False

        Public Sub New(ByVal parent As Game, ByVal area As Rectangle, ByVal layer As Integer)
            MyBase.New(parent, area, layer)
            Dim bg As New SolidBrush(Color.Black)
            GetGraphics().FillRectangle(bg, area)
            bg.Dispose()

            Dim border As New Pen(Color.White)
            GetGraphics().DrawRectangle(border, X, Y, Width - 1, Height - 1)
            border.Dispose()
        End Sub

        Public WriteOnly Property TotalLines() As Integer
            Set(ByVal value As Integer)
                ' Integer division leaves the remainder of the inner height unused: a height of
                ' 138 with 12 lines gives (138 - 2) \ 12 = 11 pixels per line. It must be set
                ' before the first Add, and a value of 0 throws a DivideByZeroException.
                m_lineHeight = (Me.Height - 2) \ value
            End Set
        End Property

        Public Sub Add(ByVal text As String, ByVal textColor As Color, ByVal textAlign As HorizontalAlignment)
            ShiftLines()

            Dim brush As New SolidBrush(textColor)
            ' Left text starts 3 pixels in. Centred and right text are placed using the width
            ' MeasureString reports, and right text ends 2 pixels short of the right edge.
            Select Case textAlign
                Case HorizontalAlignment.Left
                    GetGraphics().DrawString(text, Me.TextFont, brush, X + 3, Y + 1)
                Case HorizontalAlignment.Center
                    GetGraphics().DrawString(text, _
                                          Me.TextFont, _
                                          brush, _
                                          X + (Width - (GetGraphics().MeasureString(text, Me.TextFont).ToSize.Width)) \ 2, _
                                          Y + 1)
                Case HorizontalAlignment.Right
                    GetGraphics().DrawString(text, _
                                          Me.TextFont, _
                                          brush, _
                                          X + Width - (GetGraphics().MeasureString(text, Me.TextFont).ToSize.Width) - 2, _
                                          Y + 1)
            End Select
            brush.Dispose()
            Me.Delete(Me.Rect)

            m_hasText = True
        End Sub

        Private Sub ShiftLines()
            If m_hasText Then
                ' The source is the inner band minus one line at its foot, and the destination is
                ' the same band one line lower, so the bottom line is lost. With Height 138 and an
                ' 11-pixel line, 121 rows move from Y + 3 down to Y + 14.
                Dim srccrop As Rectangle = New Rectangle(X + 2, Y + 3, Width - 4, Height - 6 - m_lineHeight)
                Dim destcrop As Rectangle = New Rectangle(X + 2, Y + 3 + m_lineHeight, Width - 4, Height - 6 - m_lineHeight)
                ' The lines are copied out first: drawing a bitmap onto itself smears them.
                Dim lines As Bitmap = GetBitmap().Clone(srccrop, GetBitmap().PixelFormat)
                GetGraphics().DrawImage(lines, destcrop, New Rectangle(0, 0, srccrop.Width, srccrop.Height), GraphicsUnit.Pixel)
                lines.Dispose()
                Dim bg As New SolidBrush(Color.Black)
                ' Blanks the top row freed by the copy, so the new text is drawn on clean black.
                GetGraphics().FillRectangle(bg, X + 2, Y + 3, Width - 4, m_lineHeight)
                bg.Dispose()
            End If
        End Sub
    End Class
End Namespace
