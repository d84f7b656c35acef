' Reads and writes a patch bay, a list of links that each join a line on one device to a line on
' another, as XML, checks each link against the devices it names, and renders a link as script
' text built from constant fragments with placeholder tokens. LoadFromXElement parses every link,
' resolves its references against the supplied device list to set its Status, logs the outcome and
' keeps the link either way; ToXElement writes the same element names back. The result classes
' pair a returned value with an optional failure message, exception message and exception type
' name, and their ToString overrides join these into one line.
Imports System.Globalization
Imports System.Text

''' <summary>
''' Serializable Patch Bay class
''' </summary>
<Runtime.Serialization.DataContract()>
Public Class PatchBay

    <Runtime.Serialization.DataMember()>
    Public Property Links As List(Of PatchBayLink)

    Public Sub New()
        Links = New List(Of PatchBayLink)
    End Sub

    ''' <summary>
    ''' Links is cleared before anything else, so a Nothing element yields False and an empty list.
    ''' True means parsing finished, even if some links failed validation; an exception is logged
    ''' and gives False, possibly with only some links loaded.
    ''' </summary>
    Public Function LoadFromXElement(element As XElement, devices As List(Of DeviceBase)) As Boolean

        ___BRDebug.EnterMethod()

        Dim success As Boolean = False

        Try
            Links.Clear()

            If element Is Nothing Then
                Return success
            End If

            Dim foundLinks As New List(Of PatchBayLink)
            ' Descendants matches at any depth, so a "link" under any "links" element below the
            ' given element is read.
            Dim linksElements = element.Descendants("links").Descendants("link")

            If linksElements IsNot Nothing Then
                For Each linkElement In linksElements
                    Dim thisLink As New PatchBayLink
                    Dim thisDevice1 As DeviceBase = Nothing
                    Dim thisDevice2 As DeviceBase = Nothing
                    Dim thisLine1 As Line = Nothing
                    Dim thisLine2 As Line = Nothing

                    Dim childElement = linkElement.Descendants("direction").ElementAtOrDefault(0)
                    Dim newDirection As PatchBayLink.DirectionEnum

                    ' Val takes the leading number of the text, so "3" becomes 3 and parses as
                    ' OneWayPulse, matching the integer that ToXElement writes; with no direction
                    ' element the constructor default OneWay stays.
                    If (childElement IsNot Nothing AndAlso [Enum].TryParse(CStr(Val(childElement.Value)), newDirection)) Then
                        thisLink.Direction = newDirection
                    End If

                    childElement = linkElement.Descendants("device1").ElementAtOrDefault(0)

                    If childElement IsNot Nothing Then
                        ' A missing element leaves the constructor's -1; a present one goes
                        ' through Val and CInt, so "4" gives 4.
                        thisLink.Device1Reference = CInt(Val(childElement.Value))
                    End If

                    childElement = linkElement.Descendants("line1").ElementAtOrDefault(0)

                    If childElement IsNot Nothing Then
                        thisLink.Line1Reference = CInt(Val(childElement.Value))
                    End If

                    childElement = linkElement.Descendants("device2").ElementAtOrDefault(0)

                    If childElement IsNot Nothing Then
                        thisLink.Device2Reference = CInt(Val(childElement.Value))
                    End If

                    childElement = linkElement.Descendants("line2").ElementAtOrDefault(0)

                    If childElement IsNot Nothing Then
                        thisLink.Line2Reference = CInt(Val(childElement.Value))
                    End If

                    ' The third arguments here match the defaults the constructor sets, Always and
                    ' -1.
                    thisLink.ActivationType = ReadSettingFromXml(linkElement, "activationType", PatchBayLink.ActivationTypeEnum.Always)
                    thisLink.ActivationDeviceIndex = ReadSettingFromXml(linkElement, "activationDevice", -1)
                    thisLink.ActivationLineNumber = ReadSettingFromXml(linkElement, "activationLine", -1)

                    ' The first device with a matching DeviceReference wins; Nothing entries are
                    ' skipped, and no match leaves Nothing, which later makes the link invalid.
                    thisDevice1 = devices.Where(Function(dev) (dev IsNot Nothing AndAlso dev.DeviceReference = thisLink.Device1Reference)).FirstOrDefault()
                    thisDevice2 = devices.Where(Function(dev) (dev IsNot Nothing AndAlso dev.DeviceReference = thisLink.Device2Reference)).FirstOrDefault()

                    If thisDevice1 IsNot Nothing Then
                        ' Lines are matched by LineIndex and are looked up only when the device
                        ' was found, so an unknown device also leaves its line Nothing.
                        thisLine1 = thisDevice1.Lines.Where(Function(l) (l.LineIndex = thisLink.Line1Reference)).FirstOrDefault()
                    End If

                    If thisDevice2 IsNot Nothing Then
                        thisLine2 = thisDevice2.Lines.Where(Function(l) (l.LineIndex = thisLink.Line2Reference)).FirstOrDefault()
                    End If

                    ' IsValid records its verdict in the link's Status, and the descriptions in
                    ' the success message are only read once it has confirmed all four objects
                    ' exist.
                    If thisLink.IsValid(thisDevice1, thisLine1, thisDevice2, thisLine2) Then
                        ___BRDebug.Append($"Added Patch Bay link {thisDevice1.Description} {thisLine1.Description}  to {thisDevice2.Description} {thisLine2.Description} ({thisLink.Direction.ToString})", ModDebug.DebugMode.Configuration)
                    Else
                        ___BRDebug.Append($"Failed to add Patch Bay link {thisLink.Device1Reference} to {thisLink.Device2Reference}", ModDebug.DebugMode.Configuration)
                    End If

                    ' Invalid links are still added, so ToXElement writes them out again with
                    ' their references, and a later load re-checks them.
                    Links.Add(thisLink)
                Next
            End If

            success = True

        Catch ex As Exception
            ___BRDebug.AppendException(ex)
        Finally
            ___BRDebug.ExitMethod()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Element names match those LoadFromXElement reads. Status and Guid are not written, so after
    ''' reloading, Status comes from IsValid again and each link gets a new Guid.
    ''' </summary>
    Public Function ToXElement() As XElement
        Dim element As New XElement("patchBay")

        element.Add(New XElement("links",
                                 From thisLink In Links Select New XElement("link",
                                     New XElement("device1", thisLink.Device1Reference),
                                     New XElement("line1", thisLink.Line1Reference),
                                     New XElement("device2", thisLink.Device2Reference),
                                     New XElement("line2", thisLink.Line2Reference),
                                     New XElement("direction", CInt(thisLink.Direction)),
                                     New XElement("activationType", thisLink.ActivationType),
                                     New XElement("activationDevice", thisLink.ActivationDeviceIndex),
                                     New XElement("activationLine", thisLink.ActivationLineNumber))))

        Return element
    End Function

End Class

''' <summary>
''' Serializable Patchbay Link class.
''' </summary>
<Runtime.Serialization.DataContract()>
Public Class PatchBayLink

    ''' <summary>
    ''' Set only by IsValid: Invalid on any failed check, OK when all pass.
    ''' </summary>
    Enum StatusEnum
        OK
        Invalid
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so TwoWay through OneWayInverted are 2 to 5; these integers are what
    ''' the direction XML element holds.
    ''' </summary>
    Enum DirectionEnum
        <ComponentModel.Description("One Way")>
        OneWay = 1
        <ComponentModel.Description("Two Way")>
        TwoWay
        <ComponentModel.Description("One Way Pulse")>
        OneWayPulse
        <ComponentModel.Description("One Way Toggle")>
        OneWayToggle
        <ComponentModel.Description("One Way With Inversion")>
        OneWayInverted
    End Enum

    Enum ActivationTypeEnum
        Always
        Constrained
    End Enum

    ''' <summary>
    ''' Excluded from the data contract and from the XML, so it only identifies the instance in
    ''' memory; the constructor assigns a new one.
    ''' </summary>
    <Runtime.Serialization.IgnoreDataMember>
    Public Property Guid As Guid
    <Runtime.Serialization.DataMember()>
    Public Property Device1Reference As Integer
    <Runtime.Serialization.DataMember()>
    Public Property Device2Reference As Integer
    <Runtime.Serialization.DataMember()>
    Public Property Line1Reference As Integer
    <Runtime.Serialization.DataMember()>
    Public Property Line2Reference As Integer
    <Runtime.Serialization.DataMember()>
    Public Property Status As StatusEnum
    <Runtime.Serialization.DataMember()>
    Public Property Direction As DirectionEnum
    <Runtime.Serialization.DataMember()>
    Public Property ActivationType As ActivationTypeEnum
    <Runtime.Serialization.DataMember()>
    Public Property ActivationDeviceIndex As Integer
    <Runtime.Serialization.DataMember()>
    Public Property ActivationLineNumber As Integer

    ''' <summary>
    ''' NOWDATE and NOWTIME are replaced by ToScript with the current local date and time.
    ''' </summary>
    Private Const PreambleScript As String =
"// Patch Bay Link Script" & vbCrLf &
"//" & vbCrLf &
"// Generated on NOWDATE at NOWTIME" & vbCrLf &
"//" & vbCrLf

    ''' <summary>
    ''' Like every fragment below, this starts with a character that ToScript removes with
    ''' Substring(1). The early return stops the rest of main when the activation line, found by
    ''' ACTIDEVICEREF and ACTILINEREF, is not Set.
    ''' </summary>
    Private Const ConstrainCheckScript As String =
vbCrLf &
"    //Read the state of the Constrain line, and return if it is not set." & vbCrLf &
"    if (Hardware.ReadLine(ACTIDEVICEREF, ACTILINEREF) != HardwareLineStateEnum.Set)" & vbCrLf &
"    {" & vbCrLf &
"        return;" & vbCrLf &
"    }" & vbCrLf

    Private Const DeviceAndLineCheckScript1Way As String =
vbCrLf &
"    if (Context.DeviceReference != DEVICE1REF)" & vbCrLf &
"    {" & vbCrLf &
"        return;" & vbCrLf &
"    }" & vbCrLf &
vbCrLf &
"    if (Context.LineNumber != LINE1REF)" & vbCrLf &
"    {" & vbCrLf &
"        return;" & vbCrLf &
"    }" & vbCrLf

    ''' <summary>
    ''' Used when both ends are on the same device, so one device comparison is enough and either
    ''' line number passes.
    ''' </summary>
    Private Const DeviceAndLineCheckScript2Way1Device As String =
vbCrLf &
"    if ((Context.DeviceReference != DEVICE1REF))" & vbCrLf &
"    {" & vbCrLf &
"        return;" & vbCrLf &
"    }" & vbCrLf &
vbCrLf &
"    if ((Context.LineNumber != LINE1REF) && (Context.LineNumber != LINE2REF))" & vbCrLf &
"    {" & vbCrLf &
"        return;" & vbCrLf &
"    }" & vbCrLf

    Private Const DeviceAndLineCheckScript2Way2Devices As String =
vbCrLf &
"    if ((Context.DeviceReference != DEVICE1REF) && (Context.DeviceReference != DEVICE2REF))" & vbCrLf &
"    {" & vbCrLf &
"        return;" & vbCrLf &
"    }" & vbCrLf &
vbCrLf &
"    if ((Context.LineNumber != LINE1REF) && (Context.LineNumber != LINE2REF))" & vbCrLf &
"    {" & vbCrLf &
"        return;" & vbCrLf &
"    }" & vbCrLf

    Private Const OneWayScriptBody As String =
"    " & vbCrLf &
"    Hardware.WriteLine(DEVICE2REF, LINE2REF, Context.State);" & vbCrLf

    Private Const OneWayToggleScriptBody As String =
"    " & vbCrLf &
"    if (Context.State != HardwareLineStateEnum.Set)" & vbCrLf &
"    {" & vbCrLf &
"        return;" & vbCrLf &
"    }" & vbCrLf &
vbCrLf &
"    var existingState = Hardware.ReadLine(DEVICE2REF, LINE2REF);" & vbCrLf &
vbCrLf &
"    if (existingState == HardwareLineStateEnum.Set)" & vbCrLf &
"    {" & vbCrLf &
"        Hardware.WriteLine(DEVICE2REF, LINE2REF, HardwareLineStateEnum.Clear);" & vbCrLf &
"    }" & vbCrLf &
"    else" & vbCrLf &
"    {" & vbCrLf &
"        Hardware.WriteLine(DEVICE2REF, LINE2REF, HardwareLineStateEnum.Set);" & vbCrLf &
"    }" & vbCrLf

    ''' <summary>
    ''' Reacts only to Set events and pulses the destination instead of copying the state.
    ''' </summary>
    Private Const OneWayPulseScriptBody As String =
vbCrLf &
"    if (Context.State != HardwareLineStateEnum.Set)" & vbCrLf &
"    {" & vbCrLf &
"        return;" & vbCrLf &
"    }" & vbCrLf &
vbCrLf &
"    Hardware.PulseLine(DEVICE2REF, LINE2REF, 1);" & vbCrLf

    Private Const TwoWayScriptBody As String =
vbCrLf &
"    var destDevice;" & vbCrLf &
"    var destLine;" & vbCrLf &
vbCrLf &
"    if ((Context.DeviceReference == DEVICE1REF) && (Context.LineNumber == LINE1REF))" & vbCrLf &
"    {" & vbCrLf &
"        destDevice = DEVICE2REF;" & vbCrLf &
"        destLine = LINE2REF;" & vbCrLf &
"    }" & vbCrLf &
"    else if ((Context.DeviceReference == DEVICE2REF) && (Context.LineNumber == LINE2REF))" & vbCrLf &
"    {" & vbCrLf &
"        destDevice = DEVICE1REF;" & vbCrLf &
"        destLine = LINE1REF;        " & vbCrLf &
"    }" & vbCrLf &
vbCrLf &
"    Hardware.WriteLine(destDevice, destLine, Context.State);" & vbCrLf

    ''' <summary>
    ''' Writes the opposite state to the destination; states other than Set and Clear write nothing.
    ''' </summary>
    Private Const OneWayInvertedScriptBody As String =
vbCrLf &
"    if (Context.State == HardwareLineStateEnum.Set)" & vbCrLf &
"    {" & vbCrLf &
"        Hardware.WriteLine(DEVICE2REF, LINE2REF, HardwareLineStateEnum.Clear);" & vbCrLf &
"    }" & vbCrLf &
"    else if (Context.State == HardwareLineStateEnum.Clear)" & vbCrLf &
"    {" & vbCrLf &
"        Hardware.WriteLine(DEVICE2REF, LINE2REF, HardwareLineStateEnum.Set);" & vbCrLf &
"    }" & vbCrLf


    ''' <summary>
    ''' -1 marks every reference and the activation device and line as unset until loaded.
    ''' </summary>
    Public Sub New()

        Device1Reference = -1
        Device2Reference = -1
        Line1Reference = -1
        Line2Reference = -1
        Status = StatusEnum.OK
        Direction = DirectionEnum.OneWay
        ActivationType = ActivationTypeEnum.Always
        ActivationDeviceIndex = -1
        ActivationLineNumber = -1

        Guid = System.Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' Status is set to Invalid first, so each early return leaves it Invalid; only passing every
    ''' check sets it back to OK.
    ''' </summary>
    Public Function IsValid(device1 As DeviceBase, line1 As Line,
                            device2 As DeviceBase, line2 As Line) As Boolean

        Status = StatusEnum.Invalid

        If (device1 Is Nothing Or device2 Is Nothing Or line1 Is Nothing Or line2 Is Nothing) Then
            Return False
        End If

        ' Checked before the direction test, so it rejects the link for every direction.
        If line1.LineType = 0 Then
            Return False
        End If

        ' Only OneWay checks the destination alone; every other direction, including the one-way
        ' pulse, toggle and inverted kinds, requires both lines to be neither Input nor Unused.
        ' For example, a OneWayToggle whose line1 is Input fails here, while the same line as a
        ' OneWay source passes.
        If Direction = DirectionEnum.OneWay Then
            If line2.LineType = HardwareLineTypeEnum.Input Or line2.LineType = HardwareLineTypeEnum.Unused Then
                Return False
            End If
        Else
            If line1.LineType = HardwareLineTypeEnum.Input Or line1.LineType = HardwareLineTypeEnum.Unused Then
                Return False
            End If
            If line2.LineType = HardwareLineTypeEnum.Input Or line2.LineType = HardwareLineTypeEnum.Unused Then
                Return False
            End If
        End If

        Status = StatusEnum.OK

        Return True
    End Function

    ''' <summary>
    ''' Pieces are appended in the order device and line guard, then constraint guard, then
    ''' direction body. Each guard returns early, so placing the device check first means the
    ''' activation line is only read for events from this link's own source. The tokens are then
    ''' filled in and the text is wrapped with the preamble and a main function.
    ''' </summary>
    Public Function ToScript(includeDeviceAndLineCheck As Boolean) As String
        Dim thisScript As New StringBuilder

        If includeDeviceAndLineCheck Then
            If Direction = DirectionEnum.TwoWay Then
                ' With Device1Reference and Device2Reference both 3, the one-device guard is
                ' chosen and checks device 3 once, then allows either line.
                If Device1Reference <> Device2Reference Then
                    thisScript.Append(DeviceAndLineCheckScript2Way2Devices.Substring(1))
                Else
                    thisScript.Append(DeviceAndLineCheckScript2Way1Device.Substring(1))
                End If
            Else
                thisScript.Append(DeviceAndLineCheckScript1Way.Substring(1))
            End If
        End If

        If ActivationType = ActivationTypeEnum.Constrained Then
            thisScript.Append(ConstrainCheckScript.Substring(1))
        End If

        ' A Direction value outside the five members appends no body, leaving only the guards.
        Select Case Direction
            Case DirectionEnum.OneWay
                thisScript.Append(OneWayScriptBody.Substring(1))
            Case DirectionEnum.OneWayPulse
                thisScript.Append(OneWayPulseScriptBody.Substring(1))
            Case DirectionEnum.OneWayToggle
                thisScript.Append(OneWayToggleScriptBody.Substring(1))
            Case DirectionEnum.TwoWay
                thisScript.Append(TwoWayScriptBody.Substring(1))
            Case DirectionEnum.OneWayInverted
                thisScript.Append(OneWayInvertedScriptBody.Substring(1))
        End Select

        ' No token is contained in another, so the replacement order does not change the output.
        ' With Device1Reference 4 the guard reads "Context.DeviceReference != 4".
        thisScript = thisScript.Replace("DEVICE1REF", ToInvariantString(Device1Reference))
        thisScript = thisScript.Replace("LINE1REF", ToInvariantString(Line1Reference))
        thisScript = thisScript.Replace("DEVICE2REF", ToInvariantString(Device2Reference))
        thisScript = thisScript.Replace("LINE2REF", ToInvariantString(Line2Reference))
        thisScript = thisScript.Replace("ACTIDEVICEREF", ToInvariantString(ActivationDeviceIndex))
        thisScript = thisScript.Replace("ACTILINEREF", ToInvariantString(ActivationLineNumber))

        ' ToShortDateString and ToShortTimeString follow the current culture and local clock, so
        ' the preamble text differs between calls and machines.
        Dim thisPreamble As StringBuilder = New StringBuilder(PreambleScript).Replace("NOWDATE", Now.ToShortDateString()).Replace("NOWTIME", Now.ToShortTimeString())

        ' The guards, body and filled tokens become the body of a function named main, after the
        ' comment preamble.
        thisScript = New StringBuilder(thisPreamble.ToString() & "function main()" & vbCrLf & "{" & vbCrLf & thisScript.ToString() & vbCrLf & "}")

        Return thisScript.ToString()
    End Function

End Class

''' <summary>
''' Base for every result type: FailMessage describes an expected failure, while the two exception
''' properties are filled from a caught exception.
''' </summary>
Public MustInherit Class ResultBase
    Public Property ExceptionMessage As String
    Public Property FailMessage As String
    Public Property ExceptionTypeName As String

    Public Sub New()
        ' Default constructor.
    End Sub

    Public Sub New(ex As Exception)
        ' Only the message and the short type name are kept, not the exception object; a Nothing
        ' exception leaves both unset.
        ExceptionMessage = If(ex Is Nothing, Nothing, ex.Message)
        If ex IsNot Nothing Then
            ExceptionTypeName = ex?.GetType()?.Name
        End If
    End Sub

    Public Overrides Function ToString() As String
        ' VB treats a Nothing string as equal to "", so an unset message fails the > "" test and
        ' is skipped. Each present message gets a leading space; FailMessage "timeout" with no
        ' exception gives " timeout".
        Return $"{If(FailMessage > "", " " & FailMessage, "")}{If(ExceptionMessage > "", " " & ExceptionMessage, "")}"
    End Function

    ''' <summary>
    ''' Returns the same text as the base ToString but is not overridable, so callers get only the
    ''' messages without a subclass's Result.
    ''' </summary>
    Public Function FailOrExceptionMessage() As String
        Return $"{If(FailMessage > "", " " & FailMessage, "")}{If(ExceptionMessage > "", " " & ExceptionMessage, "")}"
    End Function

End Class

''' <summary>
''' Carries a Boolean outcome plus the inherited messages.
''' </summary>
Public Class BooleanResult
    Inherits ResultBase

    Public Property Result As Boolean

    Public Sub New()
        ' Default constructor.
    End Sub

    Public Sub New(result As Boolean)
        Me.Result = result
    End Sub

    Public Sub New(result As Boolean, failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub

    Public Sub New(result As Boolean, ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    ''' <summary>
    ''' An exception alone always means a False result.
    ''' </summary>
    Public Sub New(ex As Exception)
        MyBase.New(ex)
        Me.Result = False
    End Sub

    ''' <summary>
    ''' Result False with FailMessage "no device" gives "False no device".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Result.ToString(CultureInfo.InvariantCulture)}{MyBase.ToString}"
    End Function

End Class

''' <summary>
''' Carries an Integer outcome; ToString formats it with the invariant culture.
''' </summary>
Public Class IntegerResult
    Inherits ResultBase

    Public Property Result As Integer

    Public Sub New()
        ' Default constructor.
    End Sub

    Public Sub New(result As Integer)
        Me.Result = result
    End Sub

    Public Sub New(result As Integer, failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub

    Public Sub New(result As Integer, ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    Public Overrides Function ToString() As String
        Return $"{Result.ToString(CultureInfo.InvariantCulture)}{MyBase.ToString}"
    End Function

End Class

''' <summary>
''' The invariant culture keeps the decimal point as ".", so 2.5 prints "2.5" on any machine.
''' </summary>
Public Class DoubleResult
    Inherits ResultBase

    Public Property Result As Double

    Public Sub New()
        ' Default constructor.
    End Sub

    Public Sub New(result As Double)
        Me.Result = result
    End Sub

    Public Sub New(result As Double, failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub

    Public Sub New(result As Double, ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    Public Overrides Function ToString() As String
        Return $"{Result.ToString(CultureInfo.InvariantCulture)}{MyBase.ToString}"
    End Function

End Class

''' <summary>
''' Carries a String outcome; ToString prints a Nothing Result as empty text.
''' </summary>
Public Class StringResult
    Inherits ResultBase

    Public Property Result As String

    Public Sub New()
        ' Default constructor.
    End Sub

    Public Sub New(result As String)
        Me.Result = result
    End Sub

    Public Sub New(result As String, failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub

    Public Sub New(result As String, ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    Public Overrides Function ToString() As String
        Return $"{If(Result, "")}{MyBase.ToString}"
    End Function

End Class

''' <summary>
''' The value is kept privately and exposed only as its ToString text through Result.
''' </summary>
Public Class EnumResult(Of T)
    Inherits ResultBase

    Private Property Value As T

    Public ReadOnly Property Result As String
        Get
            Return Value.ToString()
        End Get
    End Property

    Public Sub New()
        ' Default constructor.
    End Sub

    Public Sub New(value As T)
        Me.Value = value
    End Sub

    Public Sub New(value As T, failMessage As String)
        Me.Value = value
        Me.FailMessage = failMessage
    End Sub

    Public Sub New(value As T, ex As Exception)
        MyBase.New(ex)
        Me.Value = value
    End Sub

    Public Overrides Function ToString() As String
        Return $"{Value.ToString()}{MyBase.ToString}"
    End Function

End Class

''' <summary>
''' Carries no value, only the inherited messages; ToString is empty when both are unset.
''' </summary>
Public Class VoidResult
    Inherits ResultBase

    Public Sub New()
        ' Default constructor.
    End Sub

    Public Sub New(failMessage As String)
        Me.FailMessage = failMessage
    End Sub

    Public Sub New(ex As Exception)
        MyBase.New(ex)
    End Sub

    Public Overrides Function ToString() As String
        Return MyBase.ToString
    End Function

End Class

''' <summary>
''' Carries a value of any type plus the inherited messages.
''' </summary>
Public Class ObjectResult(Of T)
    Inherits ResultBase

    Public Property Result As T

    Public Sub New()
        ' Default constructor.
    End Sub

    Public Sub New(result As T)
        Me.Result = result
    End Sub

    Public Sub New(result As T, failMessage As String)
        Me.Result = result
        Me.FailMessage = failMessage
    End Sub

    ''' <summary>
    ''' Result keeps the default value of T.
    ''' </summary>
    Public Sub New(ex As Exception)
        MyBase.New(ex)
    End Sub

    Public Sub New(result As T, ex As Exception)
        MyBase.New(ex)
        Me.Result = result
    End Sub

    Public Overrides Function ToString() As String
        Dim parentStr As String = MyBase.ToString
        ' The messages are trimmed and joined after " : ", so Result "abc" with FailMessage "bad"
        ' gives "abc : bad", and with no messages just "abc".
        Return $"{If(Result, "")}{If(parentStr > "", " : " & parentStr.Trim, "")}"
    End Function

End Class
