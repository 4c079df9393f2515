' Serves as the base for dialogs drawn as panels over a game. The panel paints from a private back
' bitmap that is rebuilt on every resize, and subclasses draw into it through BackBitmap. Enabling
' the dialog disables each enabled CGButton on the game and blocks game clicks. Disabling
' re-enables exactly the buttons it had disabled, which it keeps in a queue. A parent change
' reruns the same logic, and subclasses report their choice through CurrentOutcome, which raises
' Result.
Imports System.Collections
Imports System.Drawing
Imports System.Drawing.Imaging

Friend MustInherit Class CGDialog
    Inherits Panel

    Public Event Result()

    Private ctrlQueue As Queue = New Queue()
    Private bmp As Bitmap
    Private m_id As String
    Private m_parent As Casino.Game
    ''' <summary>
    ''' Stays Cancel until a subclass sets CurrentOutcome.
    ''' </summary>
    Private m_result As DialogResult = DialogResult.Cancel

    Public Sub New(ByVal id As String)
        m_id = id
    End Sub

    Public Shadows Property Parent() As Casino.Game
        Get
            Return Me.m_parent
        End Get
        Set(ByVal Value As Casino.Game)
            ' A new m_parent is assigned before the base Parent, so the ParentChanged handler can
            ' already use it; on detaching, the old one is kept until the handler has given its
            ' buttons back.
            If Value IsNot Nothing Then Me.m_parent = Value
            MyBase.Parent = Value
            Me.m_parent = Value
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Copies only the invalidated area from the back bitmap, pixel for pixel, since the bitmap
        ' has the panel's size.
        e.Graphics.DrawImage(bmp, e.ClipRectangle, e.ClipRectangle, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Left empty so no background is painted under the bitmap copy.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    Public ReadOnly Property Outcome() As DialogResult
        Get
            Return Me.m_result
        End Get
    End Property

    Protected Property CurrentOutcome() As DialogResult
        Get
            Return Me.m_result
        End Get
        Set(ByVal Value As DialogResult)
            Me.m_result = Value

            ' Raised on every assignment, even when the value does not change.
            RaiseEvent Result()
        End Set
    End Property

    Private Sub CGDialog_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Not bmp Is Nothing Then
            bmp.Dispose()
        End If

        ' bmp exists only after the first resize, so a size must be set before the dialog
        ' paints.
        bmp = New Bitmap(Me.Bounds.Width, Me.Bounds.Height)

        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim brush As SolidBrush = New SolidBrush(Color.White)

        ' The white face is inset 2 pixels on each side: a 200 by 92 panel gets a 196 by 88 fill
        ' at (2, 2), and the edge stays as the new bitmap left it.
        g.FillRectangle(brush, 2, 2, Me.Width - 4, Me.Height - 4)

        brush.Dispose()
        g.Dispose()
    End Sub

    Private Sub CGDialog_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        ' A dialog with no parent is treated as disabled.
        If Me.Enabled AndAlso MyBase.Parent IsNot Nothing Then
            For Each c As Control In Parent.Controls
                ' Only enabled controls whose type is exactly CGButton are taken, so buttons that
                ' were already disabled are not re-enabled later. The dialog's own buttons are its
                ' children, not the game's, and are left alone.
                If c.GetType() Is GetType(CGButton) AndAlso c.Enabled Then
                    ctrlQueue.Enqueue(c)
                    c.Enabled = False
                End If
            Next

            m_parent.ClicksDisabled() = True
        Else

            While ctrlQueue.Count > 0
                CType(ctrlQueue.Dequeue(), CGButton).Enabled = True
            End While

            If m_parent IsNot Nothing Then m_parent.ClicksDisabled() = False
        End If

        ' Visibility follows Enabled in both branches.
        Me.Visible = Me.Enabled
    End Sub

    Protected ReadOnly Property BackBitmap() As Bitmap
        Get
            Return bmp
        End Get
    End Property

    Private Sub CGDialog_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        ' Reruns the enable logic with the new parent, so a dialog attached while enabled takes
        ' over the game's buttons at once.
        CGDialog_EnabledChanged(Nothing, Nothing)
    End Sub

    Public Property ID() As String
        Get
            Return m_id
        End Get
        Set(ByVal Value As String)
            m_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Has no data by default: the getter returns Nothing and the setter ignores its value;
    ''' subclasses may override it.
    ''' </summary>
    Public Overridable Property Data() As Object
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Object)

        End Set
    End Property

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Disposes the back bitmap and then each child control.
            If bmp IsNot Nothing Then bmp.Dispose()

            For Each c As Control In Me.Controls
                c.Dispose()
                c = Nothing
            Next
        End If

        MyBase.Dispose(disposing)
    End Sub
End Class
