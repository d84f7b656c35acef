Namespace My
    ''' <summary>My.Application and My.Computer for the WPF monitor.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        ''' <summary>
        ''' Casts the running WPF application to the monitor's class, so its members, such as
        ''' SparkleHandler, can be reached.
        ''' </summary>
        Friend ReadOnly Property Application As HWMonitor6.Application
            Get
                Return CType(Global.System.Windows.Application.Current, HWMonitor6.Application)
            End Get
        End Property

        ''' <summary>
        ''' Created once and shared by every caller.
        ''' </summary>
        Friend ReadOnly Property Computer As New Global.Microsoft.VisualBasic.Devices.Computer
    End Module
End Namespace
