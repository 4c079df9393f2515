''' <summary>
''' Delegate for a method that takes its arguments as one Object array.
''' </summary>
Friend Delegate Sub MethodCallInvoker(ByVal o() As Object)
