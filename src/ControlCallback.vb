''' <summary>
''' Callback signature passed to ControlInvoker, taking its arguments as one object array.
''' </summary>
Friend Delegate Sub ControlCallback(ByVal parms() As Object)
