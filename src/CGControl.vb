' Holds a rectangular region, a layer number and an optional text and font for something drawn on
' a game's layered surface. It draws nothing itself: it hands out the parent game's Graphics and
' Bitmap for its layer, and Delete asks the game to repaint a rectangle. The control owns its
' font, so replacing the font or disposing the control disposes the old Font object.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Friend Class CGControl
    Implements IDisposable

    Private m_text As String
    Private m_font As Font
    Private m_parent As Casino.Game
    Private m_bound As Rectangle
    Private m_layer As Integer
    Private m_width As Integer
    Private m_height As Integer
    Private m_x As Integer
    Private m_y As Integer

    Public Sub New(ByVal parent As Casino.Game, ByVal bounds As Rectangle, ByVal layer As Integer)
        m_parent = parent
        m_bound = bounds
        m_layer = layer
        ' Width, Height, X and Y are copies of the constructor's bounds and never change
        ' afterwards.
        m_width = m_bound.Width
        m_height = m_bound.Height
        m_x = m_bound.X
        m_y = m_bound.Y
    End Sub

    Public Property Text() As String
        Get
            Return m_text
        End Get
        Set(ByVal Value As String)
            m_text = Value
        End Set
    End Property

    Public Property TextFont() As Font
        Get
            Return m_font
        End Get
        Set(ByVal Value As Font)
            ' The old font is disposed only when a different object replaces it, so assigning the
            ' same Font again leaves it usable.
            If Not m_font Is Nothing AndAlso Not m_font Is Value Then
                m_font.Dispose()
                m_font = Nothing
            End If

            m_font = Value
        End Set
    End Property

    Public ReadOnly Property Rect() As Rectangle
        Get
            Return m_bound
        End Get
    End Property

    Public ReadOnly Property Width() As Integer
        Get
            Return m_width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return m_height
        End Get
    End Property

    Public ReadOnly Property X() As Integer
        Get
            Return m_x
        End Get
    End Property

    Public ReadOnly Property Y() As Integer
        Get
            Return m_y
        End Get
    End Property

    ''' <summary>
    ''' Only marks the rectangle for repaint through the parent; nothing is erased here.
    ''' </summary>
    Public Sub Delete(ByVal r As Rectangle)
        m_parent.AddRefreshRect(r)
    End Sub

    Public Function GetGraphics() As Graphics
        ' The game's default indexed property yields the Graphics of the given layer.
        Return m_parent(m_layer)
    End Function

    Public Function GetBitmap() As Bitmap
        Return m_parent.GetLayerBmp(m_layer)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_font Is Nothing Then
            m_font.Dispose()
        End If
    End Sub
End Class
