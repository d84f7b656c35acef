' Stand-in for P.I. Engineering's PIEHidDotNet library (X-keys USB HID access), which no registry
' serves. It enumerates one attached X-keys USB GPIO unit. The unit takes the commands its callers
' send (byte 1 the command, then its values): it keeps the written reports, answers "get data now"
' (&HB1) with a report of its inputs through the data callback and refuses writes (404) while closed
' or busy. Only a test's own call changes its inputs (SetInputs), its busy state or the attached units.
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
        Public Const GetDataNow As Byte = &HB1

        ''' <summary>The attached units; one USB GPIO unit (PID &amp;H54A) unless a test adds more.</summary>
        Public Shared ReadOnly Attached As New List(Of PIEDevice) From {New PIEDevice}

        Public Property Pid As Integer = &H54A
        Public Property Vid As Integer = &H5F3
        Public Property HidUsage As Integer = 1
        Public Property HidUsagePage As Integer = &HC
        Public Property Path As String = "stub-xkeys-0"
        Public Property Version As Integer = 1
        Public Property WriteLength As Integer = 36
        Public Property ReadLength As Integer = 33
        ''' <summary>The reports written to the unit, oldest first.</summary>
        Public ReadOnly Property Written As New List(Of Byte())
        ''' <summary>While set, the unit refuses writes as busy.</summary>
        Public Property Busy As Boolean
        Private _DataHandler As PIEDataHandler
        Private _IsOpen As Boolean
        Private _Inputs As Integer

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
            If Not _IsOpen OrElse Busy Then Return 404
            SyncLock Written
                Written.Add(CType(data.Clone(), Byte()))
            End SyncLock
            If data(1) = GetDataNow Then SendReport()
            Return 0
        End Function

        ''' <summary>Sets the input bits (bit 0 of byte 3 upwards) as a test's own call; the unit reports them.</summary>
        Public Sub SetInputs(bits As Integer)
            _Inputs = bits
            SendReport()
        End Sub

        ''' <summary>Delivers a report of the inputs on another thread, as the library's reader does.</summary>
        Private Sub SendReport()
            Dim handler = _DataHandler
            If handler Is Nothing Then Return
            Dim report(ReadLength - 1) As Byte
            report(3) = CByte(_Inputs And &HFF)
            report(4) = CByte((_Inputs >> 8) And &HFF)
            Threading.ThreadPool.QueueUserWorkItem(Sub() handler.HandlePIEHidData(report, Me))
        End Sub
    End Class

End Namespace
