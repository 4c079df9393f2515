' Draws a bordered text log in which each new line appears at the top and older lines shift down
' by one line height. The constructor paints the black background and the white border, and
' TotalLines fixes the line height. AddString scrolls the existing image down, clears the top
' strip, draws the text with the chosen alignment and repaints. TotalLines must be set before
' AddString, because the scroll distance comes from it.
Namespace Casino.TableGame
Friend Class History
    Inherits CGControl

    '----------------------
    '-- PRIVATE MEMBERS --
    '----------------------
    Private m_lineHeight As Integer
    ''' <summary>
    ''' Stays False until the first AddString, so the first line skips the scroll because there is
    ''' nothing above to move.
    ''' </summary>
    Private m_displayed As Boolean = False


    '----------------------
    '-- PRIVATE METHODS --
    '----------------------
    Private Sub ScrollLinesDown()

        If Me.m_displayed Then
            ' Source and destination stay inside the border, 2 px in from each side and 3 px from
            ' the top. The destination sits one line height lower, so the bottom line drops off.
            Dim srcR As New Rectangle(Me.X + 2, Me.Y + 3, Me.Width - 4, Me.Height - 6 - Me.m_lineHeight)
            Dim destR As New Rectangle(Me.X + 2, Me.Y + 3 + Me.m_lineHeight, Me.Width - 4, Me.Height - 6 - Me.m_lineHeight)
            cgGraphics.DrawImage(Me.Buffer, destR, srcR, GraphicsUnit.Pixel)

            Dim br As New SolidBrush(Color.Black)
            cgGraphics.FillRectangle(br, Me.X + 2, Me.Y + 3, Me.Width - 4, Me.m_lineHeight)
            br.Dispose()
        End If

    End Sub


    '--------------
    ' Constructors
    '--------------
    Public Sub New(ByVal parent As Game, ByVal bounds As Rectangle, ByVal layer As Integer)
        MyBase.New(parent, bounds, layer)

        Dim brush As New SolidBrush(Color.Black)
        cgGraphics.FillRectangle(brush, bounds)
        brush.Dispose()

        Dim p As New Pen(Color.White)
        cgGraphics.DrawRectangle(p, Me.X, Me.Y, Me.Width - 1, Me.Height - 1)
        p.Dispose()

    End Sub

    '-----------------
    '-- PROPERTIES --
    '-----------------
    Public WriteOnly Property TotalLines() As Integer
        Set(ByVal value As Integer)

            ' Height minus the 2 border pixels is split evenly; for Height 100 and 7 lines, each
            ' line is 98 \ 7 = 14 px. A value of zero throws on division.
            Me.m_lineHeight = (Me.Height - 2) \ value

        End Set
    End Property


    Public Sub AddString(ByVal str As String, ByVal color As Color, ByVal alignment As HorizontalAlignment)

        Me.ScrollLinesDown()
        Dim brush As New SolidBrush(color)
        Select Case alignment
            Case HorizontalAlignment.Left
                cgGraphics.DrawString(str, myFonts, brush, Me.X + 3, Me.Y + 1)

            Case HorizontalAlignment.Center
                Dim textSize As Size = cgGraphics.MeasureString(str, myFonts).ToSize
                ' Centres the text by halving the spare width; a Width of 120 and a text width of
                ' 40 put the text 40 px in.
                cgGraphics.DrawString(str, myFonts, brush, Me.X + ((Me.Width - textSize.Width) \ 2), Me.Y + 1)

            Case HorizontalAlignment.Right
                Dim textSize As Size = cgGraphics.MeasureString(str, myFonts).ToSize
                ' Leaves a 2 px margin inside the right border.
                cgGraphics.DrawString(str, myFonts, brush, Me.X + Me.Width - textSize.Width - 2, Me.Y + 1)

        End Select
        brush.Dispose()
        ' Repaints after drawing so the new line shows.
        Me.Paint(innerLayer)

        Me.m_displayed = True

    End Sub


End Class
End Namespace
