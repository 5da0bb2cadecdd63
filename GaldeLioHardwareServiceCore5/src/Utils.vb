' Reads metadata attached to enum constants through reflection: description text, a sort order and
' a value type, each taken from the constant's field. EnumComboItem uses the description as its
' caption and the order for sorting. A list of items therefore sorts by EnumOrder when that
' attribute is set, and by numeric value when it is not.
Imports System.ComponentModel
Imports System.Reflection
Imports Automation.BDaq

Public Module EnumFunctions

    <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)> _
    Public Class EnumOrderAttribute
        Inherits Attribute
        Public Property Order() As Integer
    End Class
    <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)> _
    Public Class EnumValueTypeAttribute
        Inherits Attribute
        Public Property ValueType() As Type

        Public Sub New()
        End Sub

        Public Sub New(ByVal t As Type)
            ValueType = t
        End Sub

    End Class

    ''' <summary>
    ''' The field is found by the constant's ToString name. A value with no named member, such as 5
    ''' on an enum without a member 5, yields "5", matches no field and returns Nothing.
    ''' </summary>
    Public Function GetFirstAttribute(Of T As Attribute)(ByVal enumConstant As [Enum]) As T
        Dim fi As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())

        If fi Is Nothing Then Return Nothing

        Dim a As Type = GetType(T)
        Dim attributes As Attribute() = DirectCast(fi.GetCustomAttributes(a, False), Attribute())

        If attributes.Length > 0 Then
            Return DirectCast(attributes(0), T)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Falls back to the constant's name when it has no DescriptionAttribute, and returns an empty
    ''' string when no field matches.
    ''' </summary>
    Function GetEnumDescription(ByVal enumConstant As [Enum]) As String
        Dim fi As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())

        If fi Is Nothing Then Return ""

        Dim attributes As DescriptionAttribute() = DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())

        If attributes.Length > 0 Then
            Return attributes(0).Description
        Else
            Return enumConstant.ToString()
        End If
    End Function
    ''' <summary>
    ''' Without an EnumOrder attribute the order is the constant's underlying integer, and an
    ''' unnamed value gets -1.
    ''' </summary>
    Public Function GetEnumOrder(ByVal enumConstant As [Enum]) As Integer
        Dim fi As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then
            Return -1
        End If

        Dim attributes As EnumOrderAttribute() = DirectCast(fi.GetCustomAttributes(GetType(EnumOrderAttribute), False), EnumOrderAttribute())

        If attributes.Length > 0 Then
            Return attributes(0).Order
        Else
            Return Convert.ToInt32(enumConstant)
        End If
    End Function

    Public Function EnumDescription(ByVal value As [Enum]) As String
        Return GetEnumDescription(value)
    End Function
    Public Function FirstAttribute(Of T As Attribute)(ByVal value As [Enum]) As T
        Return GetFirstAttribute(Of T)(value)
    End Function
    ''' <summary>
    ''' Returns Nothing both when no field matches and when the field carries no
    ''' EnumValueTypeAttribute.
    ''' </summary>
    Public Function GetEnumValueType(ByVal enumConstant As [Enum]) As Type
        Dim fi As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then
            Return Nothing
        End If

        Dim attributes As EnumValueTypeAttribute() = DirectCast(fi.GetCustomAttributes(GetType(EnumValueTypeAttribute), False), EnumValueTypeAttribute())

        If attributes.Length > 0 Then
            Return attributes(0).ValueType
        Else
            Return Nothing
        End If
    End Function
    Public Function EnumValueType(ByVal value As [Enum]) As Type
        Return GetEnumValueType(value)
    End Function

End Module
Public Class EnumComboItem
    Implements IComparable(Of EnumComboItem)

    Private ReadOnly _Caption As String = ""
    Public ReadOnly Property Caption() As String
        Get
            Return _Caption
        End Get
    End Property
    Private ReadOnly _EnumValue As [Enum]
    Public ReadOnly Property EnumValue() As [Enum]
        Get
            Return _EnumValue
        End Get
    End Property
    Private _SortOrder As Integer
    Public ReadOnly Property SortOrder() As Integer
        Get
            Return _SortOrder
        End Get
    End Property

    ''' <summary>
    ''' The caption and sort order are computed once here and never change afterwards.
    ''' </summary>
    Public Sub New(newType As [Enum])
        _EnumValue = newType
        _Caption = GetEnumDescription(EnumValue)
        _SortOrder = GetEnumOrder(EnumValue)
    End Sub
    Public Overrides Function ToString() As String
        Return _Caption
    End Function

    ''' <summary>
    ''' Sorts ascending by SortOrder, and items with equal orders compare as 0.
    ''' </summary>
    Public Function CompareTo(ByVal other As EnumComboItem) As Integer Implements System.IComparable(Of EnumComboItem).CompareTo
        If other.SortOrder < _SortOrder Then
            Return 1
        ElseIf other.SortOrder > _SortOrder Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class
