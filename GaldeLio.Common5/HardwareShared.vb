''' <summary>
''' Settings shared by the hardware service's client programs.
''' </summary>
Public NotInheritable Class HardwareShared
    ''' <summary>
    ''' The HKEY_CURRENT_USER key under which the client programs keep their settings.
    ''' </summary>
    Public Const SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Hardware5"
End Class
