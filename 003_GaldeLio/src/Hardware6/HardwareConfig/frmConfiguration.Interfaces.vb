Namespace Hardware6.HardwareConfig
    Partial Public Class frmConfiguration
        Inherits System.Windows.Forms.Form
        Implements GaldeLio.HardwareServiceCore6.IHardwareCallback
        Implements IMessageFilter

    End Class
End Namespace
