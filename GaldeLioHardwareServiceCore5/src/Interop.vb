''' <summary>
''' Console control handler shape: takes the control event code and returns an integer.
''' </summary>
Public Delegate Function PHANDLER_ROUTINE(ByVal CtrlType As UInteger) As Integer
