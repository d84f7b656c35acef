Imports System.Runtime.InteropServices
Imports GaldeLio.Common6

''' <summary>
''' Lists game controllers through the winmm joystick API.
''' </summary>
Module modJoystick

    Public NotInheritable Class NativeConstants
        ''' <summary>
        ''' Flags for JOYINFOEX.dwFlags that choose which fields joyGetPosEx fills.
        ''' </summary>
        Public Const JOY_RETURNBUTTONS As Integer = &H80
        Public Const JOY_RETURNPOV As Integer = &H40
        Public Const JOY_RETURNCENTERED As Integer = &H400

        ''' <summary>
        ''' POV angles are hundredths of a degree clockwise from forward: 9000 is 90 degrees,
        ''' 27000 is 270.
        ''' </summary>
        Public Const JOY_POVLEFT As Integer = 27000
        Public Const JOY_POVRIGHT As Integer = 9000
        Public Const JOY_POVFORWARD As Integer = 0
        Public Const JOY_POVBACKWARD As Integer = 18000
        Public Const JOY_POVCENTERED As String = "-1"

        ''' <summary>
        ''' Bit flags tested against the wCaps field of the JOYCAPS structures.
        ''' </summary>
        Public Const JOYCAPS_HASZ As Integer = &H1
        Public Const JOYCAPS_HASR As Integer = &H2
        Public Const JOYCAPS_HASU As Integer = &H4
        Public Const JOYCAPS_HASV As Integer = &H8
        Public Const JOYCAPS_HASPOV As Integer = &H10
        Public Const JOYCAPS_POV4DIR As Integer = &H20
        Public Const JOYCAPS_POVCTS As Integer = &H40

        'copied from Mmsystem.h'
        Public Const JOYERR_BASE As Integer = 160
        ''' <summary>
        ''' Offsets from JOYERR_BASE, giving 165, 166 and 167.
        ''' </summary>
        Public Const JOYERR_PARMS As Integer = (JOYERR_BASE + 5)
        Public Const JOYERR_NOCANDO As Integer = (JOYERR_BASE + 6)
        Public Const JOYERR_UNPLUGGED As Integer = (JOYERR_BASE + 7)
        Public Const JOYERR_NOERROR As Integer = (0)
        Public Const MMSYSERR_NODRIVER As Integer = (6) 'The driver was not installed.'
        Public Const MMSYSERR_INVALPARAM As Integer = (11) 'An invalid parameter was passed.' 
    End Class

    Public Class NativeMethods

        <DllImport("winmm.dll")>
        Public Shared Function joyGetPos(ByVal uJoyID As UInteger, ByRef pji As JOYINFO) As UInteger
        End Function

        <DllImport("winmm.dll")>
        Public Shared Function joyGetPosEx(ByVal uJoyID As UInteger, ByRef pji As JOYINFOEX) As UInteger
        End Function

        <DllImport("winmm.dll")>
        Public Shared Function joyGetNumDevs() As UInteger
        End Function

        ''' <summary>
        ''' fChanged is marshaled as a 4-byte Win32 BOOL.
        ''' </summary>
        <DllImport("winmm.dll")>
        Public Shared Function joySetCapture(hwnd As IntPtr, uJoyID As UInteger, uPeriod As UInteger, <MarshalAs(UnmanagedType.Bool)> fChanged As Boolean) As UInteger
        End Function

        <DllImport("winmm.dll")>
        Public Shared Function joyGetDevCapsA(
                                            <MarshalAs(UnmanagedType.I4)> ByVal uJoyID As UInteger,
                                            ByRef pjc As JOYCAPSA,
                                            cbjc As UInteger
        ) As UInteger
        End Function

        <DllImport("winmm.dll")>
        Public Shared Function joyGetDevCapsW(
                                           <MarshalAs(UnmanagedType.I4)> ByVal uJoyID As Integer,
                                           ByRef pjc As JOYCAPSW,
                                           cbjc As UInteger
        ) As UInteger
        End Function

        ' Joystick threshold This structure is used by the joyGetThreshold and joySetThreshold functions to convey the current joystick movement threshold.
        <DllImport("winmm.dll")>
        Public Shared Function joyGetThreshold(ByVal uJoyID As UInteger, ByRef puThreshold As UInteger) As UInteger
        End Function

        <DllImport("winmm.dll")>
        Public Shared Function joySetThreshold(ByVal uJoyID As UInteger, ByVal uThreshold As UInteger) As UInteger
        End Function

        ' The joyReleaseCapture function releases joystick capture.
        <DllImport("winmm.dll")>
        Public Shared Function joyReleaseCapture(uJoyID As UInteger) As UInteger
        End Function

    End Class

    ''' <summary>
    ''' No CharSet is given, so the ByValTStr fields marshal as ANSI; field order and types must
    ''' match the native layout or every later field reads from the wrong offset.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure JOYCAPSA
        Public wMid As UInt16
        Public wPid As UInt16
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public szPname As String
        Public wXmin As UInteger
        Public wXmax As UInteger
        Public wYmin As UInteger
        Public wYmax As UInteger
        Public wZmin As UInteger
        Public wZmax As UInteger
        Public wNumButtons As UInteger
        Public wPeriodMin As UInteger
        Public wPeriodMax As UInteger
        Public wRmin As UInteger
        Public wRmax As UInteger
        Public wUmin As UInteger
        Public wUmax As UInteger
        Public wVmin As UInteger
        Public wVmax As UInteger
        Public wCaps As UInteger
        Public wMaxAxes As UInteger
        Public wNumAxes As UInteger
        Public wMaxButtons As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public szRegKey As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szOEMVxD As String
    End Structure

    ''' <summary>
    ''' Unicode form of JOYCAPSA: its strings are 32 and 260 UTF-16 chars, so its marshaled size
    ''' differs and cbjc must be computed from this type.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure JOYCAPSW
        Public wMid As UInt16
        Public wPid As UInt16
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public szPname As String
        Public wXmin As UInteger
        Public wXmax As UInteger
        Public wYmin As UInteger
        Public wYmax As UInteger
        Public wZmin As UInteger
        Public wZmax As UInteger
        Public wNumButtons As UInteger
        Public wPeriodMin As UInteger
        Public wPeriodMax As UInteger
        Public wRmin As UInteger
        Public wRmax As UInteger
        Public wUmin As UInteger
        Public wUmax As UInteger
        Public wVmin As UInteger
        Public wVmax As UInteger
        Public wCaps As UInteger
        Public wMaxAxes As UInteger
        Public wNumAxes As UInteger
        Public wMaxButtons As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public szRegKey As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szOEMVxD As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure JOYINFO
        Public wXpos As UInteger 'X (horizontal) coordinate (low-order WORD). 
        Public wYpos As UInteger 'Y (vertical) coordinate (high-order WORD). 
        Public wZpos As UInteger 'Z (vertical) coordinate, valid only if the computer supports a z-axis. For more information, see the following Remarks section.
        Public wButtons As UInteger 'Button states. The low-order bit is the first button state and so on.
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure JOYINFOEX
        ''' <summary>
        ''' Set dwSize to Marshal.SizeOf of this structure, and dwFlags, before calling
        ''' joyGetPosEx.
        ''' </summary>
        Public dwSize As UInteger 'Size of this data structure, in bytes.
        Public dwFlags As UInteger 'Flags indicating the validity of the data in this structure.
        Public dwXpos As UInteger 'X (horizontal) coordinate (low-order WORD).
        Public dwYpos As UInteger 'Y (vertical) coordinate (high-order WORD)
        Public dwZpos As UInteger 'Z (vertical) coordinate, valid only if the computer supports a z-axis. For more information, see the following Remarks section.
        Public dwRpos As UInteger 'Rudder position or fourth joystick-axis position.
        Public dwUpos As UInteger 'Fifth joystick-axis position.
        Public dwVpos As UInteger 'Sixth joystick-axis position.
        Public dwButtons As UInteger 'Button states. The low-order bit is the first button state and so on.
        Public dwButtonNumber As UInteger 'Current state of the 32 joystick buttons. This member can return one of the following values:
        Public dwPOV As UInteger 'Point-of-view position. The return value is specified in hundredths of a degree, clockwise from North (away from the user). The centered position is represented by the low word ) 0xFFFF (-1)
        Public dwReserved1 As UInteger 'Reserved; must be zero.
        Public dwReserved2 As UInteger 'Reserved; must be zero.
    End Structure

    ''' <summary>
    ''' Returns (id, name) pairs only for ids whose capabilities query succeeds. Any exception
    ''' is logged and swallowed, so callers get whatever was found before it.
    ''' </summary>
    Public Function GetJoysticks() As List(Of Tuple(Of Integer, String))
        ___BRDebug.EnterMethod()

        ' The list is created on first use; the read of Value after the Try forces an empty
        ' list, never Nothing, when no joystick was added.
        Dim tmpLazyJoyList As New Lazy(Of List(Of Tuple(Of Integer, String)))

        Try
            ' CInt throws on a count above Integer.MaxValue; the Catch below absorbs it.
            Dim numOfJoys As Integer = CInt(NativeMethods.joyGetNumDevs())
            ___BRDebug.Append("Found " & numOfJoys & " joysticks", DebugMode.Verbose, DebugIndent.None)

            ' The ids are 0 to numOfJoys - 1.
            For i As Integer = 0 To numOfJoys - 1
                ___BRDebug.Append("Getting joy pos for joystick " & i, DebugMode.Verbose, DebugIndent.None)
                Dim joyInfo As JOYINFO
                ' 167 equals JOYERR_UNPLUGGED above; any other failure code still falls
                ' through to the capabilities query.
                Const actuallyEmpty As Integer = 167
                If (NativeMethods.joyGetPos(CUInt(i), joyInfo) = actuallyEmpty) Then
                    'did not get a joystick at this joy num
                    Continue For
                End If

                Dim joyCaps As New JOYCAPSW

                ___BRDebug.Append("Getting joy caps for joystick " & i, DebugMode.Verbose, DebugIndent.None)
                ' Only a zero result (JOYERR_NOERROR) adds the id; Marshal.SizeOf gives the
                ' marshaled size the API checks against cbjc.
                If NativeMethods.joyGetDevCapsW(i, joyCaps, CUInt(Marshal.SizeOf(joyCaps))) = 0 Then
                    ___BRDebug.Append("Joystick name is " & joyCaps.szPname, DebugMode.Verbose, DebugIndent.None)
                    tmpLazyJoyList.Value.Add(New Tuple(Of Integer, String)(i, joyCaps.szPname))
                End If
            Next
        Catch ex As Exception
            ___BRDebug.Append("Error getting joysticks: " & ex.Message, DebugMode.Verbose, DebugIndent.None)
        End Try

        Dim result As List(Of Tuple(Of Integer, String)) = tmpLazyJoyList.Value

        ___BRDebug.ExitMethod()
        Return result
    End Function
End Module
