' Stand-in for P.I. Engineering's PIEHidDotNet library (X-keys USB HID access), which no registry
' serves. It enumerates one attached X-keys unit; WriteData records what was written, and a
' test's own call to SetInputData delivers key data through the data callback.
Namespace PIEHidDotNet

    Public Interface PIEDataHandler
        Sub HandlePIEHidData(data As Byte(), sourceDevice As PIEDevice)
    End Interface

    Public Interface PIEErrorHandler
        Sub HandlePIEHidError([error] As Integer, sourceDevices As PIEDevice)
    End Interface

    Public Enum DataCallbackFilterType
        SendAll = 0
        IgnoreUsage
    End Enum

    Public Class PIEDevice
        ''' <summary>The attached units; one XK-12 (PID 1029) by default.</summary>
        Public Shared ReadOnly Attached As New List(Of PIEDevice) From {New PIEDevice With {.Pid = 1029}}

        Public Property Pid As Integer
        Public Property Vid As Integer = &H5F3
        Public Property HidUsage As Integer = 1
        Public Property HidUsagePage As Integer = &HC
        Public Property Path As String = "stub-xkeys-0"
        Public Property Version As Integer = 1
        Public Property WriteLength As Integer = 36
        Public Property ReadLength As Integer = 33
        Public ReadOnly Property Written As New List(Of Byte())
        Private _DataHandler As PIEDataHandler
        Private _IsOpen As Boolean

        Public Shared Function EnumeratePIE() As PIEDevice()
            Return Attached.ToArray()
        End Function

        Public Function SetupInterface(Optional useOverlapped As Boolean = False) As Integer
            _IsOpen = True
            Return 0
        End Function

        Public Sub CloseInterface()
            _IsOpen = False
            _DataHandler = Nothing
        End Sub

        Public Sub SetDataCallback(handler As PIEDataHandler, filter As DataCallbackFilterType)
            _DataHandler = handler
        End Sub

        Public Sub SetErrorCallback(handler As PIEErrorHandler)
        End Sub

        Public Function WriteData(data As Byte()) As Integer
            If Not _IsOpen Then Return 404
            SyncLock Written
                Written.Add(CType(data.Clone(), Byte()))
            End SyncLock
            Return 0
        End Function

        ''' <summary>Delivers a report as if the unit had sent it (a test's own call).</summary>
        Public Sub SetInputData(data As Byte())
            _DataHandler?.HandlePIEHidData(data, Me)
        End Sub
    End Class

End Namespace
