''' <summary>
''' The outcome of registering a client over HTTP, with the handle it was given.
''' </summary>
Public Class ClientRegistrationResult
    Public Property Result As HardwareReturnCodeEnum
    Public Property ClientHandle As Integer
End Class
