''' <summary>
''' Holds one script's text along with the device and line it belongs to and whether it is a device
''' or a line script; the constructor fixes every value, and nothing is checked, so either reference
''' may be Nothing.
''' </summary>
Public Class ServerScriptInfo

    Public Enum ScriptTypeEnum
        Device
        Line
    End Enum

    Private _Script As String
    Public ReadOnly Property Script As String
        Get
            Return _Script
        End Get
    End Property

    Private _Device As DeviceBase
    Public ReadOnly Property Device As DeviceBase
        Get
            Return _Device
        End Get
    End Property

    Private _Line As Line
    Public ReadOnly Property Line As Line
        Get
            Return _Line
        End Get
    End Property

    Private _ScriptType As ScriptTypeEnum
    Public ReadOnly Property ScriptType As ScriptTypeEnum
        Get
            Return _ScriptType
        End Get
    End Property

    Public Sub New(scriptText As String, hwDevice As DeviceBase, hwLine As Line, type As ScriptTypeEnum)
        _Script = scriptText
        _Device = hwDevice
        _Line = hwLine
        _ScriptType = type
    End Sub

End Class
