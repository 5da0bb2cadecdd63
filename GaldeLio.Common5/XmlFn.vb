Imports System.ComponentModel
Imports System.Xml.Linq

''' <summary>
''' Helpers for reading settings stored as child elements.
''' </summary>
Public NotInheritable Class XmlFn

    ''' <summary>
    ''' Reads the child element called name and converts its text to T (numbers, Booleans, time
    ''' spans, and enums by name or number). A missing element or text that does not convert gives
    ''' defaultValue.
    ''' </summary>
    Public Shared Function ReadSettingFromXml(Of T)(element As XElement, name As String, defaultValue As T) As T
        Dim child As XElement = element?.Element(name)
        If child Is Nothing Then Return defaultValue
        Try
            Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromInvariantString(child.Value), T)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function
End Class
