Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports System.Linq

''' <summary>
''' Provides helper functions for working with enums
''' </summary>
''' <remarks></remarks>
Public Module EnumFunctions

    ''' <summary>
    ''' Gets the first attribute of a given type
    ''' </summary>
    ''' <typeparam name="T">Attribute to search for</typeparam>
    ''' <param name="EnumConstant">Enum to inspect</param>
    ''' <returns>The first attribute or Nothing</returns>
    ''' <remarks></remarks>
    Public Function GetFirstAttribute(Of T As Attribute)(ByVal enumConstant As [Enum]) As T
        ' GetField finds nothing when the value has no single named member, such as an undefined
        ' number or a combined flags value. Its ToString is then a number or a comma list, and
        ' each helper falls back.
        Dim fi As System.Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then Return Nothing
        ' Inherit is False, so only attributes on this field count.
        Dim attributes As Attribute() = fi.GetCustomAttributes(GetType(T), False)

        If attributes.Length > 0 Then
            Return CType(attributes(0), T)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets the Description attribute of an enum value
    ''' Returns its ToString if it is not defined
    ''' </summary>
    ''' <param name="EnumConstant">Enum to inspect</param>
    ''' <returns>The Description or ToString</returns>
    ''' <remarks></remarks>
    Public Function GetEnumDescription(ByVal enumConstant As [Enum]) As String
        Dim fi As System.Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        ' Undefined values give an empty caption, not their ToString.
        If fi Is Nothing Then Return ""
        Dim attributes() As System.ComponentModel.DescriptionAttribute = CType(fi.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())

        If attributes.Length > 0 Then
            Return attributes(0).Description

        Else
            Return enumConstant.ToString()

        End If
    End Function

    ''' <summary>
    ''' Get the EnumOrder attribute of an enum value
    ''' Returns its integer value if it is not defined
    ''' </summary>
    ''' <param name="EnumConstant">Enum to inspect</param>
    ''' <returns>The Int32 value</returns>
    ''' <remarks></remarks>
    Public Function GetEnumOrder(ByVal enumConstant As [Enum]) As Integer
        Dim fi As System.Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        ' Undefined values get -1, which sorts ahead of every non-negative order.
        If fi Is Nothing Then Return -1
        Dim attributes() As EnumOrderAttribute = CType(fi.GetCustomAttributes(GetType(EnumOrderAttribute), False), EnumOrderAttribute())

        If attributes.Length > 0 Then
            Return attributes(0).Order
        Else
            ' Without EnumOrder, the numeric value is the order. Convert.ToInt32 throws
            ' OverflowException for Long or UInteger values outside the Int32 range.
            Return System.Convert.ToInt32(enumConstant)
        End If
    End Function

    ''' <summary>
    ''' EnumOrder Attribute class - put on Enum fields to allow the EnumComboItems to be sorted
    ''' in numerical order rather than alphabetical order by name
    ''' </summary>
    ''' <remarks></remarks>
    <System.AttributeUsage(System.AttributeTargets.Field, AllowMultiple:=False)> _
    Public Class EnumOrderAttribute
        Inherits System.Attribute

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Order is 0 when the attribute is used without setting it, so it ties with a member whose
        ''' value is 0 and has no attribute.
        ''' </summary>
        Public Property Order() As Integer
            Get
                Return _Order
            End Get
            Set(ByVal value As Integer)
                _Order = value
            End Set
        End Property
        Private _Order As Integer
    End Class

    Public Function EnumDescription(ByVal value As [Enum]) As String
        Return GetEnumDescription(value)
    End Function

    Public Function FirstAttribute(Of T As Attribute)(ByVal value As [Enum]) As T
        Return GetFirstAttribute(Of T)(value)
    End Function

    ''' <summary>
    ''' Retrieves the EnumValueType attribute from an enum constant.
    ''' </summary>
    ''' <param name="EnumConstant">Enum constant to detect.</param>
    ''' <returns>Type of the EnumValueType attribute put on the enum.</returns>
    ''' <remarks>Returns Nothing if the attribute isn't found.</remarks>
    Public Function GetEnumValueType(ByVal enumConstant As [Enum]) As System.Type
        Dim fi As System.Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then Return Nothing
        Dim attributes() As EnumValueTypeAttribute = CType(fi.GetCustomAttributes(GetType(EnumValueTypeAttribute), False), EnumValueTypeAttribute())

        If attributes.Length > 0 Then
            Return attributes(0).ValueType
        Else
            Return Nothing
        End If
    End Function

    Public Function EnumValueType(ByVal value As [Enum]) As System.Type
        Return GetEnumValueType(value)
    End Function


    <System.AttributeUsage(System.AttributeTargets.Field, AllowMultiple:=False)> _
    Public Class EnumValueTypeAttribute
        Inherits System.Attribute

        ''' <summary>
        ''' This form leaves ValueType Nothing, which callers cannot tell apart from a missing
        ''' attribute.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal t As System.Type)
            Me.ValueType = t
        End Sub

        Public Property ValueType() As System.Type
            Get
                Return _ValueType
            End Get
            Set(ByVal value As System.Type)
                _ValueType = value
            End Set
        End Property
        Private _ValueType As System.Type
    End Class

End Module
