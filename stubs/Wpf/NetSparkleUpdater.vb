' Stand-in for NetSparkleUpdater 2.x (SparkleUpdater and the types the applications build it
' with). It contacts nothing: every check answers that no update is available, and a check that
' the user asked for says so in a message box.
Imports System.ComponentModel
Imports System.Windows.Media

Namespace NetSparkleUpdater

    Public Class UpdateInfo
        Public Sub New(status As Enums.UpdateStatus)
            Me.Status = status
        End Sub
        Public ReadOnly Property Status As Enums.UpdateStatus
    End Class

    Public Interface ISignatureVerifier
        ReadOnly Property SecurityMode As Enums.SecurityMode
    End Interface

    Public Class SparkleUpdater
        Implements IDisposable

        ' The update feature never starts an update, so these are never raised.
        Public Event PreparingToExit As CancelEventHandler
        Public Event PreparingToExitAsync As CancelEventHandler
        Public Event CloseApplicationAsync As Action

        Public Sub New(appcastUrl As String, signatureVerifier As ISignatureVerifier)
            Me.AppcastUrl = appcastUrl
            Me.SignatureVerifier = signatureVerifier
        End Sub

        Public ReadOnly Property AppcastUrl As String
        Public ReadOnly Property SignatureVerifier As ISignatureVerifier
        Public Property Configuration As Configurations.RegistryConfiguration
        Public Property UIFactory As UI.WPF.UIFactory
        Public Property ShowsUIOnMainThread As Boolean
        Public Property SecurityProtocolType As System.Net.SecurityProtocolType

        Public Function CheckForUpdatesQuietly(Optional ignoreSkippedVersions As Boolean = False) As Task(Of UpdateInfo)
            ' Answers without reading AppcastUrl or contacting anything, whereas NetSparkle
            ' downloads the appcast and compares its versions with the running one.
            Return Task.FromResult(New UpdateInfo(Enums.UpdateStatus.UpdateNotAvailable))
        End Function

        Public Function CheckForUpdatesAtUserRequest(Optional ignoreSkippedVersions As Boolean = False) As Task(Of UpdateInfo)
            MessageBox.Show("You are running the latest version: no update is available.", "Check for updates", MessageBoxButton.OK, MessageBoxImage.Information)
            Return CheckForUpdatesQuietly(ignoreSkippedVersions)
        End Function

        ''' <summary>Only called when an update is available, which never happens here.</summary>
        Public Sub ShowUpdateNeededUI(Optional isUpdateAlreadyDownloaded As Boolean = False)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace NetSparkleUpdater.Enums
    Public Enum UpdateStatus
        UpdateAvailable
        UpdateNotAvailable
        UserSkipped
        CouldNotDetermine
    End Enum

    Public Enum SecurityMode
        Unsafe
        UseIfPossible
        Strict
    End Enum
End Namespace

Namespace NetSparkleUpdater.SignatureVerifiers
    Public Class DSAChecker
        Implements ISignatureVerifier

        ''' <summary>
        ''' Both key arguments are ignored and nothing is verified, whereas NetSparkle's DSAChecker
        ''' loads the public key to check the signatures of downloads.
        ''' </summary>
        Public Sub New(mode As Enums.SecurityMode, Optional publicKey As String = Nothing, Optional publicKeyFile As String = "NetSparkle_DSA.pub")
            SecurityMode = mode
        End Sub

        Public ReadOnly Property SecurityMode As Enums.SecurityMode Implements ISignatureVerifier.SecurityMode
    End Class
End Namespace

Namespace NetSparkleUpdater.AssemblyAccessors
    Public Class AssemblyReflectionAccessor
        Public Sub New(assemblyName As String)
            Me.AssemblyName = assemblyName
        End Sub
        Public ReadOnly Property AssemblyName As String
    End Class
End Namespace

Namespace NetSparkleUpdater.Configurations
    ''' <summary>Where the updater would keep its state; BuildRegistryPath names the key.</summary>
    Public Class RegistryConfiguration
        Public Sub New(accessor As AssemblyAccessors.AssemblyReflectionAccessor)
            Me.Accessor = accessor
        End Sub
        Public ReadOnly Property Accessor As AssemblyAccessors.AssemblyReflectionAccessor
        ''' <summary>
        ''' A fixed key that ignores the accessor, while NetSparkle's own builds the path from the
        ''' assembly's company and product names.
        ''' </summary>
        Public Overridable Function BuildRegistryPath() As String
            Return "Software\NetSparkle"
        End Function
    End Class
End Namespace

Namespace NetSparkleUpdater.UI.WPF
    Public Class UIFactory
        Public Sub New(applicationIcon As ImageSource)
            Me.ApplicationIcon = applicationIcon
        End Sub
        Public ReadOnly Property ApplicationIcon As ImageSource
        Public Property ProcessWindowAfterInit As Action(Of Window, UIFactory)
    End Class

    Public NotInheritable Class IconUtilities
        Public Shared Function ToImageSource(icon As System.Drawing.Icon) As ImageSource
            Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
        End Function
    End Class
End Namespace
