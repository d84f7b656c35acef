Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GaldeLio.HWConfig6.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Class HWConfigResources
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GaldeLio.HWConfig6.HWConfigResources", GetType(HWConfigResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Public Shared ReadOnly Property AboutHardwareServiceText() As String
            Get
                Return ResourceManager.GetString("AboutHardwareServiceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActivationHeaderText() As String
            Get
                Return ResourceManager.GetString("ActivationHeaderText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActivationTypeText() As String
            Get
                Return ResourceManager.GetString("ActivationTypeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveLowExplanationToolTipText() As String
            Get
                Return ResourceManager.GetString("ActiveLowExplanationToolTipText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddKMTronicDeviceText() As String
            Get
                Return ResourceManager.GetString("AddKMTronicDeviceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddNewPatchBayLinkText() As String
            Get
                Return ResourceManager.GetString("AddNewPatchBayLinkText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddReceiveFromAEQVirtualGPODeviceText() As String
            Get
                Return ResourceManager.GetString("AddReceiveFromAEQVirtualGPODeviceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddScriptEllipsisText() As String
            Get
                Return ResourceManager.GetString("AddScriptEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddSendToAEQVirtualGPIDeviceText() As String
            Get
                Return ResourceManager.GetString("AddSendToAEQVirtualGPIDeviceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddSerialPortDeviceText() As String
            Get
                Return ResourceManager.GetString("AddSerialPortDeviceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddVirtualNetworkDeviceText() As String
            Get
                Return ResourceManager.GetString("AddVirtualNetworkDeviceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AdvancedTextMatchingText() As String
            Get
                Return ResourceManager.GetString("AdvancedTextMatchingText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AdvantechDAQNaviDevicesText() As String
            Get
                Return ResourceManager.GetString("AdvantechDAQNaviDevicesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlwaysActivateThisLinkText() As String
            Get
                Return ResourceManager.GetString("AlwaysActivateThisLinkText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlwaysUseLineCommandsText() As String
            Get
                Return ResourceManager.GetString("AlwaysUseLineCommandsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BmcmPrefixWithAtSignText() As String
            Get
                Return ResourceManager.GetString("BmcmPrefixWithAtSignText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BMCMUSBPIODevicesText() As String
            Get
                Return ResourceManager.GetString("BMCMUSBPIODevicesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CommandModeColonText() As String
            Get
                Return ResourceManager.GetString("CommandModeColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CommandTerminatorColonText() As String
            Get
                Return ResourceManager.GetString("CommandTerminatorColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ComPortColonText() As String
            Get
                Return ResourceManager.GetString("ComPortColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ConnectViaTcpText() As String
            Get
                Return ResourceManager.GetString("ConnectViaTcpText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ConstrainActivationText() As String
            Get
                Return ResourceManager.GetString("ConstrainActivationText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ConstrainedActivationDeviceRequiredText() As String
            Get
                Return ResourceManager.GetString("ConstrainedActivationDeviceRequiredText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ConstrainedActivationLineRequiredText() As String
            Get
                Return ResourceManager.GetString("ConstrainedActivationLineRequiredText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteDevicePromptText() As String
            Get
                Return ResourceManager.GetString("DeleteDevicePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteDeviceText() As String
            Get
                Return ResourceManager.GetString("DeleteDeviceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Device1ColonText() As String
            Get
                Return ResourceManager.GetString("Device1ColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Device1Text() As String
            Get
                Return ResourceManager.GetString("Device1Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Device2ColonText() As String
            Get
                Return ResourceManager.GetString("Device2ColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Device2Text() As String
            Get
                Return ResourceManager.GetString("Device2Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeviceChangedScriptText() As String
            Get
                Return ResourceManager.GetString("DeviceChangedScriptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeviceColonText() As String
            Get
                Return ResourceManager.GetString("DeviceColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeviceConfigurationConnectionsText() As String
            Get
                Return ResourceManager.GetString("DeviceConfigurationConnectionsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeviceDescriptionColonText() As String
            Get
                Return ResourceManager.GetString("DeviceDescriptionColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeviceReferenceColonText() As String
            Get
                Return ResourceManager.GetString("DeviceReferenceColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeviceText() As String
            Get
                Return ResourceManager.GetString("DeviceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeviceTypeColonText() As String
            Get
                Return ResourceManager.GetString("DeviceTypeColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DirectionColonText() As String
            Get
                Return ResourceManager.GetString("DirectionColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DirectionHeaderText() As String
            Get
                Return ResourceManager.GetString("DirectionHeaderText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EachLineOwnStringsText() As String
            Get
                Return ResourceManager.GetString("EachLineOwnStringsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditScriptEllipsisText() As String
            Get
                Return ResourceManager.GetString("EditScriptEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditScriptText() As String
            Get
                Return ResourceManager.GetString("EditScriptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EnableThisDeviceText() As String
            Get
                Return ResourceManager.GetString("EnableThisDeviceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EncodeText() As String
            Get
                Return ResourceManager.GetString("EncodeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrCannotConstrainToLinkLineText() As String
            Get
                Return ResourceManager.GetString("ErrCannotConstrainToLinkLineText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrConfigFileWrongFormatText() As String
            Get
                Return ResourceManager.GetString("ErrConfigFileWrongFormatText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrCouldNotReadtcpPortFromConfigurationFileText() As String
            Get
                Return ResourceManager.GetString("ErrCouldNotReadtcpPortFromConfigurationFileText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrDeviceDescriptionRequiredText() As String
            Get
                Return ResourceManager.GetString("ErrDeviceDescriptionRequiredText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrLineOffHasNoPlaceHolderText() As String
            Get
                Return ResourceManager.GetString("ErrLineOffHasNoPlaceHolderText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrLineOnHasNoPlaceHolderText() As String
            Get
                Return ResourceManager.GetString("ErrLineOnHasNoPlaceHolderText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrLoadingCommandEditorText() As String
            Get
                Return ResourceManager.GetString("ErrLoadingCommandEditorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrLoadingThePresetFileText() As String
            Get
                Return ResourceManager.GetString("ErrLoadingThePresetFileText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrNoPatchLineToItselfText() As String
            Get
                Return ResourceManager.GetString("ErrNoPatchLineToItselfText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrNoTwoWayLinkOnInputLineText() As String
            Get
                Return ResourceManager.GetString("ErrNoTwoWayLinkOnInputLineText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrOnlyOneAeqGpoAllowedText() As String
            Get
                Return ResourceManager.GetString("ErrOnlyOneAeqGpoAllowedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrQueryingHardwareServiceText() As String
            Get
                Return ResourceManager.GetString("ErrQueryingHardwareServiceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrSavingHardwareConfigText() As String
            Get
                Return ResourceManager.GetString("ErrSavingHardwareConfigText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrSavingPatchBayLinkText() As String
            Get
                Return ResourceManager.GetString("ErrSavingPatchBayLinkText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrSavingPatchBayText() As String
            Get
                Return ResourceManager.GetString("ErrSavingPatchBayText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrSavingThePresetFileText() As String
            Get
                Return ResourceManager.GetString("ErrSavingThePresetFileText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrStartingHardwareServiceText() As String
            Get
                Return ResourceManager.GetString("ErrStartingHardwareServiceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrStoppingHardwareServiceText() As String
            Get
                Return ResourceManager.GetString("ErrStoppingHardwareServiceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrTCPandUDPportsTheSameText() As String
            Get
                Return ResourceManager.GetString("ErrTCPandUDPportsTheSameText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrTcpPortInvalidValueText() As String
            Get
                Return ResourceManager.GetString("ErrTcpPortInvalidValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrTcpPortOutOfRangeText() As String
            Get
                Return ResourceManager.GetString("ErrTcpPortOutOfRangeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrTcpPortsNotUniqueText() As String
            Get
                Return ResourceManager.GetString("ErrTcpPortsNotUniqueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrUdpPortsNotUniqueText() As String
            Get
                Return ResourceManager.GetString("ErrUdpPortsNotUniqueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrUpdatingPatchBayColonText() As String
            Get
                Return ResourceManager.GetString("ErrUpdatingPatchBayColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrValidatingPatchBayLinkText() As String
            Get
                Return ResourceManager.GetString("ErrValidatingPatchBayLinkText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property GenerateScriptText() As String
            Get
                Return ResourceManager.GetString("GenerateScriptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property GlobalLineChangeScriptText() As String
            Get
                Return ResourceManager.GetString("GlobalLineChangeScriptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property HardwareDevicesText() As String
            Get
                Return ResourceManager.GetString("HardwareDevicesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InputLCaseText() As String
            Get
                Return ResourceManager.GetString("InputLCaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InputPCaseText() As String
            Get
                Return ResourceManager.GetString("InputPCaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InsertEncodedTextText() As String
            Get
                Return ResourceManager.GetString("InsertEncodedTextText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InvertActiveLowQuestionText() As String
            Get
                Return ResourceManager.GetString("InvertActiveLowQuestionText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property JoystickDevicesText() As String
            Get
                Return ResourceManager.GetString("JoystickDevicesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KMTronicRelayDevicesText() As String
            Get
                Return ResourceManager.GetString("KMTronicRelayDevicesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Line1ColonText() As String
            Get
                Return ResourceManager.GetString("Line1ColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Line1HeaderText() As String
            Get
                Return ResourceManager.GetString("Line1HeaderText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Line2ColonText() As String
            Get
                Return ResourceManager.GetString("Line2ColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Line2HeaderText() As String
            Get
                Return ResourceManager.GetString("Line2HeaderText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LineColonText() As String
            Get
                Return ResourceManager.GetString("LineColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LineOffExpressionColonText() As String
            Get
                Return ResourceManager.GetString("LineOffExpressionColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LineOnExpressionColonText() As String
            Get
                Return ResourceManager.GetString("LineOnExpressionColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LinesConfigurationText() As String
            Get
                Return ResourceManager.GetString("LinesConfigurationText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LineText() As String
            Get
                Return ResourceManager.GetString("LineText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ListenOnTcpPortColonText() As String
            Get
                Return ResourceManager.GetString("ListenOnTcpPortColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ListenOnUdpPortColonText() As String
            Get
                Return ResourceManager.GetString("ListenOnUdpPortColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoadConfigFromFileToolTipText() As String
            Get
                Return ResourceManager.GetString("LoadConfigFromFileToolTipText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoadPresetText() As String
            Get
                Return ResourceManager.GetString("LoadPresetText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NeverUseLineCommandsText() As String
            Get
                Return ResourceManager.GetString("NeverUseLineCommandsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OffCommandText() As String
            Get
                Return ResourceManager.GetString("OffCommandText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OnCommandText() As String
            Get
                Return ResourceManager.GetString("OnCommandText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OutputLCaseText() As String
            Get
                Return ResourceManager.GetString("OutputLCaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OutputPCaseText() As String
            Get
                Return ResourceManager.GetString("OutputPCaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PatchBayText() As String
            Get
                Return ResourceManager.GetString("PatchBayText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PortColonText() As String
            Get
                Return ResourceManager.GetString("PortColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PortSettingsColonText() As String
            Get
                Return ResourceManager.GetString("PortSettingsColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PresetFileDeviceTypeUnrecognisedText() As String
            Get
                Return ResourceManager.GetString("PresetFileDeviceTypeUnrecognisedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PresetFileIsMalformedText() As String
            Get
                Return ResourceManager.GetString("PresetFileIsMalformedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PresetFileWrongDeviceTypeText() As String
            Get
                Return ResourceManager.GetString("PresetFileWrongDeviceTypeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PromptDeletePatchBayLinkText() As String
            Get
                Return ResourceManager.GetString("PromptDeletePatchBayLinkText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PromptDownloadWebView2Text() As String
            Get
                Return ResourceManager.GetString("PromptDownloadWebView2Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReceiveFromAEQVirtualGPOText() As String
            Get
                Return ResourceManager.GetString("ReceiveFromAEQVirtualGPOText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReceiveOnlyText() As String
            Get
                Return ResourceManager.GetString("ReceiveOnlyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RunAtLineLevelText() As String
            Get
                Return ResourceManager.GetString("RunAtLineLevelText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RunAtServiceLevelText() As String
            Get
                Return ResourceManager.GetString("RunAtServiceLevelText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RunScriptAfterStartupColonText() As String
            Get
                Return ResourceManager.GetString("RunScriptAfterStartupColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RunScriptOnAnyLineChangeColonText() As String
            Get
                Return ResourceManager.GetString("RunScriptOnAnyLineChangeColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RunScriptOnScriptLineChangeText() As String
            Get
                Return ResourceManager.GetString("RunScriptOnScriptLineChangeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SaveConfigToFileToolTipText() As String
            Get
                Return ResourceManager.GetString("SaveConfigToFileToolTipText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SavePresetFileText() As String
            Get
                Return ResourceManager.GetString("SavePresetFileText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SavePresetText() As String
            Get
                Return ResourceManager.GetString("SavePresetText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SelectDevice1Text() As String
            Get
                Return ResourceManager.GetString("SelectDevice1Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SelectDevice2Text() As String
            Get
                Return ResourceManager.GetString("SelectDevice2Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SelectLine1Text() As String
            Get
                Return ResourceManager.GetString("SelectLine1Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SelectLine2Text() As String
            Get
                Return ResourceManager.GetString("SelectLine2Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SelectPresetFileText() As String
            Get
                Return ResourceManager.GetString("SelectPresetFileText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendCommandOnConnectedColonText() As String
            Get
                Return ResourceManager.GetString("SendCommandOnConnectedColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendOnlyText() As String
            Get
                Return ResourceManager.GetString("SendOnlyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendToAEQVirtualGPIText() As String
            Get
                Return ResourceManager.GetString("SendToAEQVirtualGPIText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendViaUdpColonText() As String
            Get
                Return ResourceManager.GetString("SendViaUdpColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SerialNumberColonText() As String
            Get
                Return ResourceManager.GetString("SerialNumberColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SerialNumberDeviceIndexColonText() As String
            Get
                Return ResourceManager.GetString("SerialNumberDeviceIndexColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SerialPortDevicesText() As String
            Get
                Return ResourceManager.GetString("SerialPortDevicesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ServiceCannotStartWithIgnoreServiceCommandLineText() As String
            Get
                Return ResourceManager.GetString("ServiceCannotStartWithIgnoreServiceCommandLineText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ServiceConfigurationText() As String
            Get
                Return ResourceManager.GetString("ServiceConfigurationText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ServiceStartupScriptText() As String
            Get
                Return ResourceManager.GetString("ServiceStartupScriptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ServiceStartupText() As String
            Get
                Return ResourceManager.GetString("ServiceStartupText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SingleCommandText() As String
            Get
                Return ResourceManager.GetString("SingleCommandText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StartHardwareServiceText() As String
            Get
                Return ResourceManager.GetString("StartHardwareServiceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StopHardwareServiceText() As String
            Get
                Return ResourceManager.GetString("StopHardwareServiceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TimesText() As String
            Get
                Return ResourceManager.GetString("TimesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ToEncodeLineFeedText() As String
            Get
                Return ResourceManager.GetString("ToEncodeLineFeedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UdpPortComputerColonText() As String
            Get
                Return ResourceManager.GetString("UdpPortComputerColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UdpPortDeviceColonText() As String
            Get
                Return ResourceManager.GetString("UdpPortDeviceColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UseComPortColonText() As String
            Get
                Return ResourceManager.GetString("UseComPortColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UseLineCommandsSpecificTimesColonText() As String
            Get
                Return ResourceManager.GetString("UseLineCommandsSpecificTimesColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property VirtualNetworkDevicesText() As String
            Get
                Return ResourceManager.GetString("VirtualNetworkDevicesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WaitForDevicesColonText() As String
            Get
                Return ResourceManager.GetString("WaitForDevicesColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property XKeysDevicesText() As String
            Get
                Return ResourceManager.GetString("XKeysDevicesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property YourProfileHasBeenExportedToMessageText() As String
            Get
                Return ResourceManager.GetString("YourProfileHasBeenExportedToMessageText", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
