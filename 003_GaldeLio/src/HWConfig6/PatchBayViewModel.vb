' Backs a patch bay editor. GetPatchBay fetches the configuration and the hardware device list
' from a server and wraps each link in a PatchBayLinkViewModel. The add, edit and delete commands
' change that list through modal PatchBayLinkWindow dialogs, and SavePatchBay sends PatchBay back
' to the same server. Two collections are kept in step: the view models in Links and the model
' links in PatchBay.Links, so adding and deleting touch both. GetPatchBay must run, and return OK,
' before the commands or SavePatchBay are used, because they rely on the server and the device
' list it stores.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.Windows
Imports Newtonsoft.Json
Imports GaldeLio.HardwareServiceCore6

Namespace HWConfig6
Public Class PatchBayViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region " Constructors "
    Private _Parent As Window
    ''' <summary>
    ''' Supplies the device list handed to each link view model; it is assigned only when
    ''' GetPatchBay gets an OK result, and stays Nothing until then.
    ''' </summary>
    Private _HardwareConfig As HardwareConfiguration
    ''' <summary>
    ''' Remembered by GetPatchBay so that SavePatchBay writes to the same server the configuration
    ''' was read from.
    ''' </summary>
    Private _Server As IHardwareServer
    Private _ConfigVm As HWConfigViewModel

    Sub New(ByVal configVm As HWConfigViewModel, ByVal parent As Window)
        _ConfigVm = configVm
        _Parent = parent
    End Sub

#End Region

#Region " Properties "

    Private _Links As New ObservableCollection(Of PatchBayLinkViewModel)
    Public Property Links() As ObservableCollection(Of PatchBayLinkViewModel)
        Get
            Return _Links
        End Get
        Private Set(ByVal value As ObservableCollection(Of PatchBayLinkViewModel))
            If _Links Is Nothing OrElse Not _Links.Equals(value) Then
                _Links = value
                NotifyPropertyChanged("Links")

            End If
        End Set
    End Property

    Private _SelectedItem As PatchBayLinkViewModel
    Public Property SelectedItem() As PatchBayLinkViewModel
        Get
            Return _SelectedItem
        End Get
        Set(ByVal value As PatchBayLinkViewModel)
            ' When the current value is Nothing the assignment always runs, even for Nothing
            ' again; otherwise it runs only when Equals reports a different item.
            If _SelectedItem Is Nothing OrElse Not _SelectedItem.Equals(value) Then
                _SelectedItem = value
                NotifyPropertyChanged("SelectedItem")
                ' Re-evaluates the commands' CanExecute so Edit and Delete enable or disable as a
                ' row is selected or cleared.
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)

            End If
        End Set
    End Property

    Private _PatchBay As PatchBay
    Public Property PatchBay() As PatchBay
        Get
            Return _PatchBay
        End Get
        Private Set(ByVal value As PatchBay)
            If _PatchBay Is Nothing OrElse Not _PatchBay.Equals(value) Then
                _PatchBay = value
                NotifyPropertyChanged("PatchBay")

            End If
        End Set
    End Property

#End Region

#Region " Get/Set Patch Bay "

    Public Sub GetPatchBay(ByVal server As IHardwareServer)
        _Server = server

        ' The list is emptied before the server call, so a failed fetch leaves no links shown.
        Links.Clear()

        Dim retVal As HardwareReturnCodeEnum = server.GetPatchBayConfiguration(PatchBay)

        ' Links are built only on OK. On any other code, _HardwareConfig keeps its previous
        ' value.
        If retVal = HardwareReturnCodeEnum.OK Then
            _HardwareConfig = server.QueryHardware3


            ' PatchBay is read after the call, so on OK this loop relies on the call having set
            ' PatchBay.
            For Each link As PatchBayLink In PatchBay.Links
                Dim linkVm As New PatchBayLinkViewModel(link, _HardwareConfig.Devices, _Parent)
                Links.Add(linkVm)
            Next
        End If
    End Sub

    Public Sub SavePatchBay()
        ___BRDebug.EnterMethod()
        Try
            ' Needs GetPatchBay to have run first, since _Server is only set there.
            Dim retVal As HardwareReturnCodeEnum = _Server.SetPatchBayConfiguration(PatchBay)

            If retVal <> HardwareReturnCodeEnum.OK Then
                ' A non-OK code becomes an exception whose message ends with the code's integer
                ' value, so the caller can see what the server returned.
                Throw New Exception(My.Resources.HWConfigResources.ErrUpdatingPatchBayColonText & CType(retVal, Integer))
            End If
        Finally
            ' Sits in Finally so the exit is logged whether the save succeeds or throws.
            ___BRDebug.ExitMethod()
        End Try
    End Sub

#End Region

#Region " Patch Bay Link Commands "

#Region " Add Patch Bay Link "

    Private _AddPatchBayLinkCommand As New Prism.Commands.DelegateCommand(AddressOf AddPatchBayLink)
    Public ReadOnly Property AddPatchBayLinkCommand() As Prism.Commands.DelegateCommand
        Get
            Return _AddPatchBayLinkCommand
        End Get
    End Property

    Private Sub AddPatchBayLink()
        Dim linkvm As New PatchBayLinkViewModel(New PatchBayLink(), _HardwareConfig.Devices, _Parent)
        Dim win As New PatchBayLinkWindow(linkvm)

        Dim dialogres As Boolean? = win.ShowDialog

        ' A Nothing result from ShowDialog is treated as False here, so only a dialog closed with
        ' OK adds the link.
        If dialogres Then
            ' Added to both lists so the view and the model that SavePatchBay sends stay in step.
            Links.Add(linkvm)
            PatchBay.Links.Add(linkvm.PatchBayLink)
        End If
    End Sub

#End Region

#Region " Edit Patch Bay Link "

    Private _EditPatchBayLinkCommand As New Prism.Commands.DelegateCommand(AddressOf EditPatchBayLink, AddressOf CanEditPatchBayLink)
    Public ReadOnly Property EditPatchBayLinkCommand() As Prism.Commands.DelegateCommand
        Get
            Return _EditPatchBayLinkCommand
        End Get
    End Property

    Private Function CanEditPatchBayLink() As Boolean
        Return SelectedItem IsNot Nothing
    End Function

    Private Sub EditPatchBayLink()
        ' A JSON round trip makes a deep copy, so the dialog edits a separate object and a
        ' cancelled dialog leaves the selected link untouched.
        Dim par As PatchBayLink = JsonConvert.DeserializeObject(Of PatchBayLink)(JsonConvert.SerializeObject(SelectedItem.PatchBayLink))
        Dim plvm As New PatchBayLinkViewModel(par, _HardwareConfig.Devices, _Parent)
        Dim win As New PatchBayLinkWindow(plvm)
        Dim dialogres As Boolean? = win.ShowDialog

        If dialogres Then
            ' Values are copied field by field onto the existing view model, so it keeps its place
            ' and selection in Links.
            SelectedItem.Device1 = plvm.Device1
            SelectedItem.Line1 = plvm.Line1
            SelectedItem.Device2 = plvm.Device2
            SelectedItem.Line2 = plvm.Line2
            SelectedItem.ActivationType = plvm.ActivationType
            SelectedItem.Direction = plvm.Direction
            SelectedItem.ActivationDevice = plvm.ActivationDevice
            SelectedItem.ActivationLine = plvm.ActivationLine
        End If
    End Sub

#End Region

#Region " Delete Patch Bay Link "

    Private _DeletePatchBayLinkCommand As New Prism.Commands.DelegateCommand(AddressOf DeletePatchBayLink, AddressOf CanDeletePatchBayLink)
    Public ReadOnly Property DeletePatchBayLinkCommand() As Prism.Commands.DelegateCommand
        Get
            Return _DeletePatchBayLinkCommand
        End Get
    End Property

    Private Function CanDeletePatchBayLink() As Boolean
        Return SelectedItem IsNot Nothing
    End Function

    Private Sub DeletePatchBayLink()
        ' Guards direct calls; through the command, CanDeletePatchBayLink already blocks an empty
        ' selection.
        If SelectedItem Is Nothing Then Exit Sub

        If MessageBox.Show(My.Resources.HWConfigResources.PromptDeletePatchBayLinkText, ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo,
                    MessageBoxImage.Question) = MessageBoxResult.Yes Then

            ' The model entry is removed first, while SelectedItem still points at the row being
            ' deleted.
            PatchBay.Links.Remove(SelectedItem.PatchBayLink)
            Links.Remove(SelectedItem)
            ' Refreshes command states now that the list has changed.
            HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)

        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
