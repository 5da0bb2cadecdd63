' Stand-in for Xceed's WPF toolkit, which no registry serves and which does not run here. It holds
' only the licence key the program gives it; it grants nothing.

''' <summary>
''' The toolkit's licence key.
''' </summary>
Public NotInheritable Class Licenser
    Public Shared Property LicenseKey As String
End Class
