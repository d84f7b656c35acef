' Carries a HardwareConfiguration as event data; Config is reachable only within this assembly.
Imports GaldeLio.Common6

Public NotInheritable Class HardwareConfigEventArgs
    Inherits EventArgs

    Public Sub New(ByRef clsConfig As HardwareConfiguration)
        Config = clsConfig
    End Sub

    Protected Friend Config As HardwareConfiguration

End Class
