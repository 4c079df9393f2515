' Draws one frame at a time onto a game layer from a strip of equally wide frames laid side by
' side. Placing, hiding, changing the frame or deleting erases the sprite's screen rectangle with
' the magenta brush, draws as needed and asks the game to repaint that rectangle. Nothing is drawn
' until Location is first set.
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Imaging

Friend NotInheritable Class Sprite
    Private m_parent As Casino.Game  'The parent game
    Private m_location As Point 'The upper left corner where the sprite will b drawn
    Private m_screen As Rectangle 'The rectangle of the screen where the sprite is located
    Private m_index As Integer 'The current frame of the sprite
    Private m_visible As Boolean = True  'The visibility
    Private bmpSprites As Bitmap
    Private m_layer As Integer ''The layer where the sprite will be drawn
    Private m_width As Integer 'The width of each frame
    Private m_height As Integer 'The height of each frame

    Public Sub New(ByVal sprites As Bitmap, ByVal totalSprites As Integer, ByVal layer As Integer, ByVal parent As Casino.Game)
        Me.bmpSprites = sprites
        Me.m_layer = layer
        Me.m_parent = parent
        ' Uses integer division, so a 360 pixel strip of 12 frames gives frames 30 wide, and any
        ' leftover pixels at the right are never shown.
        Me.m_width = sprites.Width \ totalSprites
        Me.m_height = sprites.Height
    End Sub

    Public Property Index() As Integer
        Get
            Return Me.m_index
        End Get
        Set(ByVal value As Integer)
            If Me.m_index = value Then
                Exit Property
            End If

            ' Negative values become frame 0; assigning the current index returns early without
            ' redrawing.
            If value < 0 Then
                value = 0
            End If

            Me.m_index = value

            Draw()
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
            ' The old area is erased before moving, except on first placement, when the rectangle
            ' is still empty.
            If Not Me.m_screen.IsEmpty Then
                Me.m_parent(Me.m_layer).FillRectangle([Const].MAGENTA_BRUSH, Me.m_screen)
                Me.m_parent.AddRefreshRect(Me.m_screen)
            End If

            Me.m_location = value
            Me.m_screen = New Rectangle(Me.m_location.X, Me.m_location.Y, m_width, m_height)

            Draw()
        End Set
    End Property

    Private Sub Draw()
        ' A sprite not yet placed is not drawn; its first placement draws it.
        If Not Me.m_visible OrElse Me.m_screen.IsEmpty Then
            Return
        End If

        ' Erasing first clears the previous frame before the new one is copied over it.
        Me.m_parent(Me.m_layer).FillRectangle([Const].MAGENTA_BRUSH, Me.m_screen)

        ' The source rectangle is the index-th frame: index 3 with frames 30 wide starts at x 90.
        Me.m_parent(Me.m_layer).DrawImage(Me.bmpSprites, Me.m_location.X, Me.m_location.Y, New Rectangle(Me.m_width * Me.m_index, 0, Me.m_width, Me.m_height), GraphicsUnit.Pixel)

        Me.m_parent.AddRefreshRect(Me.m_screen)
    End Sub

    Public ReadOnly Property Width() As Integer
        Get
            Return Me.m_width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return Me.m_height
        End Get
    End Property

    Public Sub Delete()
        ' Leaves Visible unchanged, so a later Index or Location change draws the sprite again.
        Me.m_parent(Me.m_layer).FillRectangle([Const].MAGENTA_BRUSH, Me.m_screen)
        Me.m_parent.AddRefreshRect(Me.m_screen)
    End Sub

    Public ReadOnly Property Rect() As Rectangle
        Get
            Return Me.m_screen
        End Get
    End Property
End Class
