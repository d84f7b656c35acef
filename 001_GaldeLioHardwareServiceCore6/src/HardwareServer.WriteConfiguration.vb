' Saves the hardware server's settings as an XML file. WriteConfiguration builds one XElement tree
' from three sources: the server's own fields (TCP port, latency and UDP bind address), the passed
' configuration's script and startup options, and every non-null device with its non-null lines,
' followed by the patch bay. Any existing file is first copied to a timestamped backup, then
' overwritten. The result is True only when the final write succeeds; a failed backup is logged
' and the write still proceeds.
Imports System.Diagnostics.CodeAnalysis
Imports GaldeLio.Common6
Imports System.ServiceModel
Imports System.Xml
Imports Serilog
Imports System.IO
Imports System.Text
Imports System.Web.Http
Imports Owin

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

    ''' <summary>
    ''' Written as the tcpPort element's text.
    ''' </summary>
    Private _TcpPort As UShort

#Region "Config File Writing Function"

    ''' <summary>
    ''' Returns False if config is Nothing, if the parent directory can't be created, or if the
    ''' write fails. Every exit path calls ExitMethod to pair with EnterMethod.
    ''' </summary>
    Private Function WriteConfiguration(ByVal config As HardwareConfiguration, ByRef Path As String) As Boolean

        EnterMethod()

        If config Is Nothing Then
            ExitMethod("Config is nothing")
            Return False
        End If

        Try
            ' Does nothing when the folder already exists. On failure, returns before any XML is
            ' built, so no file is touched.
            IO.Directory.CreateDirectory(My.Computer.FileSystem.GetParentPath(Path))
        Catch ex As Exception
            ExitMethod("Create directory failed : " & ex.Message)
            Return False
        End Try

        Dim xml As New XElement("galdeLio.HardwareService6")

        xml.Add(New XElement("tcpPort",
                    _TcpPort.ToString))

        xml.Add(New XElement("latency",
                    _Latency.ToString))

        ' A Nothing bind address is stored as an empty element.
        xml.Add(New XElement("udpBindAddress",
                    If(_UdpBindAddress, "")))

        xml.Add(New XElement("enableStartupScript",
                    config.EnableStartupCompleteScript))

        ' CDATA keeps script text containing < or & readable without escaping. A Nothing script
        ' becomes empty.
        xml.Add(New XElement("startupScript",
                    New XCData(If(config.StartupCompleteScript, ""))))

        xml.Add(New XElement("enableGlobalLineChangeScript",
                    config.EnableGlobalLineChangeScript))

        xml.Add(New XElement("globalLineChangeScript",
                                    New XCData(If(config.GlobalLineChangeScript, ""))))

        ' CStr produces "True" or "False", whereas Booleans passed straight to XElement are
        ' written lowercase.
        xml.Add(New XElement("alwaysRunGlobalLineChangeScript",
                                    New XCData(CStr(config.AlwaysRunGlobalLineChangeScript))))

        xml.Add(New XElement("useStartupWait",
                    config.UseStartupWait))
        xml.Add(New XElement("startupWait",
                    config.StartupWaitSeconds))

        ' Enums are stored as integers. Each device inserts its own extra parameters via
        ' GetAdditionalParametersXml between availability and hardwareLines.
        xml.Add(New XElement("devices", From dev As DeviceBase In config.Devices
                                        Where dev IsNot Nothing
                                        Select New XElement("device",
                                            New XElement("deviceType", CInt(dev.Type)),
                                            New XElement("deviceHandle", dev.DeviceHandle),
                                            New XElement("deviceReference", dev.DeviceReference),
                                            New XElement("description", New XCData(dev.Description)),
                                            New XElement("availability", CInt(dev.Availability)),
                                            dev.GetAdditionalParametersXml(),
                                            New XElement("hardwareLines", From line As Line In dev.Lines
                                                                          Where line IsNot Nothing
                                                                          Select New XElement("hardwareLine",
                                                                              New XElement("lineIndex", line.LineIndex),
                                                                              New XElement("lineType", CInt(line.LineType)),
                                                                              New XElement("colour", line.Color),
                                                                              New XElement("activeLow", Int(line.ActiveLow)),
                                                                              New XElement("description", New XCData(line.Description)),
                                                                              New XElement("runScript", line.RunScript),
                                                                              New XElement("script", New XCData(If(line.Script, ""))))))))

        ' The patch bay serializes itself into a single child element.
        xml.Add(_PatchBay.ToXElement())

        ' XElement.ToString emits no XML declaration, so one is prepended by hand.
        Dim preamble As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"

        Try
            If My.Computer.FileSystem.FileExists(Path) Then

                ' For example, "cfg.xml" becomes "cfg.xml.<yyyy-MM-dd-HH-mm-ss>-backup". Second
                ' precision means two saves within the same second share one name.
                Dim backup As String = Path & "." & Date.Now.ToString("yyyy-MM-dd-HH-mm-ss") + "-backup"

                ' CopyFile without an overwrite flag throws if the target exists, so a same-second
                ' backup is removed first.
                If My.Computer.FileSystem.FileExists(backup) Then My.Computer.FileSystem.DeleteFile(backup)

                My.Computer.FileSystem.CopyFile(Path, backup)

            End If
        Catch ex As Exception
            ' Only logged. Losing the backup doesn't block saving the new configuration.
            Append("Error creating backup of last config : " & ex.Message, DebugMode.Info, DebugIndent.None)
        End Try

        Try
            Append("Writing config to " & Path, DebugMode.Info, DebugIndent.None)
            ' Replaces the whole file. Encoding.UTF8 writes a byte order mark before the
            ' declaration.
            File.WriteAllText(Path,
                              preamble & Environment.NewLine & xml.ToString(),
                              Encoding.UTF8)

            ' Assigning to the function name sets the return value, and execution continues to
            ' ExitMethod.
            WriteConfiguration = True

        Catch ex As Exception
            Append("Write configuration failed : " & ex.Message, DebugMode.Info, DebugIndent.None)
            WriteConfiguration = False
        End Try

        ExitMethod()

    End Function

#End Region

End Class
