''' <summary>
''' This class holds an enum element and a description for it. It takes description from
''' Description attribute and assigns specified caption to the enum item
''' </summary>
Public Class EnumComboItem
    Implements IComparable(Of EnumComboItem)

    Private ReadOnly _Caption As String = ""
    Private ReadOnly _EnumValue As [Enum]
    Private _SortOrder As Integer

    Public ReadOnly Property Caption() As String
        Get
            Return _Caption
        End Get
    End Property

    Public ReadOnly Property EnumValue() As System.Enum
        Get
            Return _EnumValue
        End Get
    End Property

    Public ReadOnly Property SortOrder() As Integer
        Get
            Return _SortOrder
        End Get
    End Property

    'Initializes new comboxItem with DescriptionAttribute value of the given enum
    Public Sub New(ByVal newType As [Enum])
        ' Caption and sort order are read once here and never change afterwards.
        _EnumValue = newType
        _Caption = GetEnumDescription(EnumValue)

        _SortOrder = GetEnumOrder(EnumValue)
    End Sub

    Public Overrides Function ToString() As String
        Return _Caption
    End Function

    Public Function CompareTo(ByVal other As EnumComboItem) As Integer Implements System.IComparable(Of EnumComboItem).CompareTo
        ' Sorts ascending by SortOrder. Equal orders compare as 0, and List.Sort does not keep
        ' such items in their original order. A Nothing other throws.
        If other.SortOrder < _SortOrder Then
            Return 1
        ElseIf other.SortOrder > _SortOrder Then
            Return -1
        Else
            'Ensure the same enum value isn't entered twice
            Return 0
        End If
    End Function
End Class
