' Stand-in for Xceed's WPF Toolkit licence holder (Xceed.Wpf.Toolkit.Licenser): keeps the key the
' application gives it. No Xceed control is used, so nothing reads it.
Namespace Xceed.Wpf.Toolkit

    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class

End Namespace
