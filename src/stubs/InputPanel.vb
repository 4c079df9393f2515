''' <summary>
''' Stand-in for the handheld's soft keyboard (a device). This machine has a real keyboard, so
''' the panel only keeps its state: Enabled raises EnabledChanged, and Bounds is the strip at the
''' foot of the screen where the keyboard would show.
''' </summary>
Public Class InputPanel
    Public Event EnabledChanged As EventHandler

    Private m_enabled As Boolean

    Public Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get
        Set(ByVal Value As Boolean)
            If m_enabled <> Value Then
                m_enabled = Value
                RaiseEvent EnabledChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public ReadOnly Property Bounds() As Rectangle
        Get
            Return New Rectangle(0, 188, 240, 80)
        End Get
    End Property
End Class
