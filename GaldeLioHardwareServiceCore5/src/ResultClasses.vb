''' <summary>
''' Represents the result of a method operation.
''' <strong>Note:</strong> objects that inherit from this class must also validate the result.
''' </summary>
Public MustInherit Class ResultBase

    ''' <summary>
    ''' Nothing means no exception; ToString treats Nothing and empty text alike.
    ''' </summary>
    Public Property ExceptionMessage As String

    Public Property FailMessage As String


    ''' <summary>
    ''' Represents the type name of the receiving exception that triggered the failure.
    ''' </summary>
    Public Property ExceptionTypeName As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' ex may be Nothing, in which case both exception properties stay Nothing. The type name
    ''' is the short name without namespace, such as TimeoutException.
    ''' </summary>
    Public Sub New(ByVal ex As Exception)
        Me.ExceptionMessage = ex?.Message
        If Not ex Is Nothing Then
            Me.ExceptionTypeName = ex?.GetType?.Name
        End If
    End Sub

    Public Overrides Function ToString() As String
        ' String comparison treats Nothing as empty, so only non-empty messages are added,
        ' each with a leading space. Example: FailMessage "Busy" with no exception gives "
        ' Busy".
        Return If(Me.FailMessage > "", " " & Me.FailMessage, "") + If(Me.ExceptionMessage > "", " " & Me.ExceptionMessage, "")
    End Function

    ''' <summary>
    ''' Returns the same text as the base ToString, without the Result that derived overrides
    ''' put in front.
    ''' </summary>
    Public Function FailOrExceptionMessage() As String
        Return If(Me.FailMessage > "", " " & Me.FailMessage, "") + If(Me.ExceptionMessage > "", " " & Me.ExceptionMessage, "")
    End Function

End Class

''' <summary>
''' Represents the result of a method operation, that has a
''' boolean return result.
''' </summary>
Public Class BooleanResult

    Inherits ResultBase

    Public Property Result As Boolean

    Public Sub New()

    End Sub

    Public Sub New(ByVal result As Boolean)
        Me.Result = result
    End Sub

    Public Sub New(ByVal result As Boolean, ByVal failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub


    Public Sub New(ByVal result As Boolean, ByVal ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    ''' <summary>
    ''' Populates the result with false, with a populated exception.
    ''' </summary>
    Public Sub New(ByVal ex As Exception)
        MyBase.New(ex)
        Me.Result = False
    End Sub

    Public Overrides Function ToString() As String
        ' Invariant culture keeps the text the same on every server. The base text starts with
        ' a space, so True with FailMessage "Busy" reads "True Busy".
        Return $"{ Me.Result.ToString(System.Globalization.CultureInfo.InvariantCulture)}" & MyBase.ToString
    End Function

End Class

''' <summary>
''' Represents the result of a method operation, that has an
''' integer return result.
''' </summary>
Public Class IntegerResult

    Inherits ResultBase

    Public Property Result As Integer

    Public Sub New()

    End Sub

    Public Sub New(ByVal result As Integer)
        Me.Result = result
    End Sub

    Public Sub New(ByVal result As Integer, ByVal failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub


    Public Sub New(ByVal result As Integer, ByVal ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    Public Overrides Function ToString() As String
        Return $"{ Me.Result.ToString(System.Globalization.CultureInfo.InvariantCulture)}" & MyBase.ToString
    End Function

End Class

''' <summary>
''' Represents the result of a method operation, that has an
''' double return result.
''' </summary>
Public Class DoubleResult

    Inherits ResultBase

    Public Property Result As Double

    Public Sub New()

    End Sub

    Public Sub New(ByVal result As Double)
        Me.Result = result
    End Sub

    Public Sub New(ByVal result As Double, ByVal failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub


    Public Sub New(ByVal result As Double, ByVal ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    Public Overrides Function ToString() As String
        ' Invariant formatting always uses a dot as decimal separator, so 1.5 prints as "1.5"
        ' whatever the server culture.
        Return $"{ Me.Result.ToString(System.Globalization.CultureInfo.InvariantCulture)}" & MyBase.ToString
    End Function

End Class

''' <summary>
''' Represents the result of a get method operation, that has a
''' string return result.
''' </summary>
Public Class StringResult

    Inherits ResultBase

    Public Property Result As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal result As String)
        Me.Result = result
    End Sub

    Public Sub New(ByVal result As String, ByVal failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub

    Public Sub New(ByVal result As String, ByVal ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    Public Overrides Function ToString() As String
        ' A Nothing result prints as empty text.
        Return $"{ If(Me.Result, "")}" & MyBase.ToString
    End Function

End Class

''' <summary>
''' Provides the result of a get operation on an enum type for sending through
''' a serialization boundary.
''' </summary>
Public Class EnumResult(Of T)
    Inherits ResultBase

    ''' <summary>
    ''' Private, so only the Result text is exposed publicly.
    ''' </summary>
    Private Property Value As T

    Public ReadOnly Property Result() As String
        Get
            ' For an enum T this gives the member name, or the number when the value matches
            ' no member.
            Return Me.Value.ToString
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal value As T)
        Me.Value = value
    End Sub

    Public Sub New(ByVal value As T, ByVal failMessage As String)
        Me.Value = value
        Me.FailMessage = failMessage
    End Sub

    Public Sub New(ByVal value As T, ByVal ex As Exception)
        MyBase.New(ex)
        Me.Value = value
    End Sub

    Public Overrides Function ToString() As String
        Return $"{ Me.Value.ToString}" & MyBase.ToString
    End Function

End Class

''' <summary>
''' Represents the result from a void method call.
''' </summary>
Public Class VoidResult
    Inherits ResultBase

    Public Sub New()

    End Sub

    Public Sub New(ByVal failMessage As String)
        Me.FailMessage = failMessage
    End Sub


    ''' <summary>
    ''' Sets only the message; ExceptionTypeName stays Nothing here, unlike the base
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal ex As Exception)
        Me.ExceptionMessage = ex?.Message
    End Sub

    Public Overrides Function ToString() As String
        Return MyBase.ToString
    End Function
End Class

''' <summary>
''' Represents the result of an object call.
''' </summary>
Public Class ObjectResult(Of T)
    Inherits ResultBase

    Public Property Result As T

    Public Sub New()

    End Sub

    Public Sub New(ByVal result As T)
        Me.Result = result
    End Sub


    Public Sub New(ByVal result As T, ByVal failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub


    Public Sub New(ByVal ex As Exception)
        Me.ExceptionMessage = ex?.Message
    End Sub

    Public Sub New(ByVal result As T, ByVal ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    Public Overrides Function ToString() As String
        Dim s As String = MyBase.ToString
        ' The base text is trimmed of its leading space and joined with " : ". Example: Result
        ' "Ready" with FailMessage "Busy" gives "Ready : Busy".
        Return $"{ If(Me.Result IsNot Nothing, Me.Result, "")}" + If(s > "", " : " & s.Trim, "")
    End Function

End Class

''' <summary>
''' Result is typed as this same base class, so a status can carry another status object.
''' </summary>
Public MustInherit Class ApplicationStatusBase
    Inherits ObjectResult(Of ApplicationStatusBase)


    Public Property LocalTime As DateTime

    Public Property UtcTime As DateTime

    ''' <summary>
    ''' The constructors do not call this, so callers must call it to stamp the times. Each
    ''' clock is read separately.
    ''' </summary>
    Public Sub InitialiseProperties()
        Me.LocalTime = DateTime.Now
        Me.UtcTime = DateTime.UtcNow
    End Sub

    Public Sub New()

    End Sub

    Public Sub New(ByVal ex As Exception)
        Me.ExceptionMessage = ex?.Message
    End Sub
    Public Sub New(ByVal ex As Exception, ByVal failMessage As String)
        Me.ExceptionMessage = ex?.Message
        Me.FailMessage = failMessage
    End Sub


End Class
