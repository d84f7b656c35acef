''' <summary>
''' Opens the configuration dialog, then the patch bay dialog, modally, the way the configuration
''' tool does. Both read the server's port from the profile's HardwareService6.xml: the profile is
''' /profile=NAME on the command line (default profile1).
''' </summary>
Module Program
    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        GaldeLio.Common6.___BRDebug.ShowError = Sub(message) MessageBox.Show(message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Using f As New frmConfiguration
            Console.WriteLine($"Configuration: {f.ShowDialog()}")
        End Using
        Using f As New frmPatchBay
            Console.WriteLine($"Patch bay: {f.ShowDialog()}")
        End Using
    End Sub
End Module
