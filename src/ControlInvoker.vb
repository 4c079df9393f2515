''' <summary>
''' Runs a callback on the thread that owns the control, so a worker thread can update the game.
''' </summary>
Friend NotInheritable Class ControlInvoker
    Private m_control As Control

    Public Sub New(ByVal control As Control)
        m_control = control
    End Sub

    ''' <summary>
    ''' Waits until the callback has run; parms reach it as one array.
    ''' </summary>
    Public Sub Invoke(ByVal callback As ControlCallback, ByVal ParamArray parms() As Object)
        If m_control.InvokeRequired Then
            m_control.Invoke(callback, New Object() {parms})
        Else
            callback(parms)
        End If
    End Sub
End Class
