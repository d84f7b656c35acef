' Lets a WPF tree pick an item template per item: HWDeviceViewModel nodes are drawn with
' DeviceTemplate and everything else with FolderTemplate.
Imports System.Windows
Imports System.Windows.Controls

Namespace HWConfig6
''' <summary>
''' Used to select the correct item template for the tree
''' </summary>
''' <remarks></remarks>
Public Class DeviceTreeTemplateSelector
    Inherits DataTemplateSelector

    Private _FolderTemplate As DataTemplate

    Public Property FolderTemplate As DataTemplate
        Get
            Return _FolderTemplate
        End Get
        Set(value As DataTemplate)
            _FolderTemplate = value
        End Set
    End Property

    Private _DeviceTemplate As DataTemplate

    Public Property DeviceTemplate As DataTemplate
        Get
            Return _DeviceTemplate
        End Get
        Set(value As DataTemplate)
            _DeviceTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Any item that is not an HWDeviceViewModel, including Nothing or a DeviceClass, gets
    ''' FolderTemplate. Either template is Nothing until assigned.
    ''' </summary>
    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
        If TypeOf item Is HWDeviceViewModel Then
            Return DeviceTemplate
        Else
            Return FolderTemplate
        End If
    End Function
End Class
End Namespace
