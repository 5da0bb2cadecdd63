''' <summary>
''' File and folder helpers shared by the service and its devices.
''' </summary>
Friend NotInheritable Class ___BRGeneral

    ''' <summary>
    ''' The folder that holds a profile's files, the same one the clients read.
    ''' </summary>
    Public Shared Function GetLocalFilesDirectory(profileName As String) As String
        Return Hardware.ProfilePath(profileName)
    End Function

    ''' <summary>
    ''' Replaces every character that is not whitespace, a word character, '.', '@' or '-'.
    ''' </summary>
    Public Shared Function SanitiseFilename(name As String, Optional replacement As String = "") As String
        Return System.Text.RegularExpressions.Regex.Replace(If(name, ""), "[^\s\w\.@-]", replacement)
    End Function
End Class
