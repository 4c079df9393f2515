' Draws a fixed 30 by 30 box showing one roulette result in its table colour. DisplayNumber stores
' the text and colour and invalidates the box; OnPaint fills the box, draws the border and centres
' the text from that state.
Imports System.Drawing.Drawing2D

Namespace Casino.Roulette

    Public Class RouletteResultBox
        Inherits Control

#Region " Member Variables " 
        Private Const BOX_WIDTH As Integer = 30
        Private Const BOX_HEIGHT As Integer = 30
        Private m_NumberText As String
        Private m_NumberColor As Color
        Private m_TableType As TableGame.Roulette.Type

        ''' <summary>
        ''' The table type is passed to IsBlack for colouring.
        ''' </summary>
        Public Sub New(ByVal type As TableGame.Roulette.Type)
            Me.m_TableType = type
            Me.Font = New Font("Tahoma", 12.0F, FontStyle.Bold)
            Me.Size = New Size(BOX_WIDTH, BOX_HEIGHT)
        End Sub
#End Region

#Region " Events " 
        ''' <summary>
        ''' OnPaint fills the whole fixed-size box, so an erase would only be painted over.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
            'Do not erase background
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            Dim brFill As New SolidBrush(Me.m_NumberColor)

            e.Graphics.FillRectangle(brFill, 0, 0, BOX_WIDTH, BOX_HEIGHT)

            brFill.Dispose()
            brFill = Nothing

            Dim pen As New Pen(Color.White)

            ' Subtracting one keeps the one-pixel border inside the 30 by 30 area.
            e.Graphics.DrawRectangle(pen, 0, 0, BOX_WIDTH - 1, BOX_HEIGHT - 1)

            pen.Dispose()
            pen = Nothing

            ' Integer centring: text measuring 20 by 19 is drawn at (5, 5).
            Dim MsgSize = e.Graphics.MeasureString(Me.m_NumberText, Me.Font).ToSize

            brFill = New SolidBrush(Color.White)
            e.Graphics.DrawString(Me.m_NumberText, Me.Font, brFill, (Me.Width - MsgSize.Width) \ 2, _
             (Me.Height - MsgSize.Height) \ 2)

            brFill.Dispose()
            brFill = Nothing
        End Sub
#End Region

#Region " Methods - Public " 
        ''' <summary>
        ''' -1 blanks the box in black. 0 and DOUBLE_ZERO are tested before IsBlack because its list
        ''' holds neither, so they would otherwise come out red. For example, 17 shows black and 1
        ''' shows red.
        ''' </summary>
        Public Sub DisplayNumber(ByVal number As Integer)
            If number = -1 Then
                Me.m_NumberText = ""
                Me.m_NumberColor = Color.Black

            ElseIf number = 0 OrElse number = BRARETEC.Casino.Roulette.Roulette.DOUBLE_ZERO Then
                If number = 0 Then
                    Me.m_NumberText = "0"
                Else
                    Me.m_NumberText = "00"
                End If

                Me.m_NumberColor = Color.Green

            Else
                Me.m_NumberText = number.ToString

                If BRARETEC.Casino.Roulette.Roulette.IsBlack(Me.m_TableType, number) Then
                    Me.m_NumberColor = Color.Black
                Else
                    Me.m_NumberColor = Color.Red
                End If

            End If

            Me.Invalidate()
        End Sub

#End Region

    End Class

End Namespace
