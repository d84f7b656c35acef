Imports System.Runtime.Serialization

''' <summary>
''' It's a DataContract so that WCF can serialize it for data contracts
''' </summary>
''' <remarks></remarks>
<DataContract()>
<KnownType(GetType(XKeysDevice))>
<DebuggerDisplay("{Description}")>
Public MustInherit Class DeviceBase3
    Inherits DeviceBase

    ''' <summary>
    ''' Public parameterless constructor is required for serialization
    ''' </summary>
    Public Sub New()
    End Sub


End Class
