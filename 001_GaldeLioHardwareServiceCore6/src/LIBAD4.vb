Imports System.Runtime.InteropServices

Namespace LIBAD4

    ''' <summary>
    ''' The calls BmcmUsbPioDevice makes into bmcm's native libad4 driver library.
    ''' </summary>
    Public NotInheritable Class LIBAD
        ''' <summary>
        ''' The name has no file extension, so the runtime's native library probing adds the one for
        ''' the platform.
        ''' </summary>
        Private Const LibName As String = "libad4"

        ''' <summary>
        ''' Only this import sets SetLastError, so errno is meaningful only after ad_open. The name
        ''' is marshalled as an ANSI string.
        ''' </summary>
        <DllImport(LibName, SetLastError:=True, CharSet:=CharSet.Ansi)>
        Public Shared Function ad_open(name As String) As Integer
        End Function

        <DllImport(LibName)>
        Public Shared Function ad_close(adh As Integer) As Integer
        End Function

        ''' <summary>
        ''' The value read from the channel is returned through data, and the Integer result is the
        ''' call's status code.
        ''' </summary>
        <DllImport(LibName)>
        Public Shared Function ad_discrete_in(adh As Integer, cha As Integer, range As UInteger, ByRef data As UInteger) As Integer
        End Function

        <DllImport(LibName)>
        Public Shared Function ad_discrete_out(adh As Integer, cha As Integer, range As UInteger, data As UInteger) As Integer
        End Function

        <DllImport(LibName)>
        Public Shared Function ad_set_line_direction(adh As Integer, cha As Integer, mask As UInteger) As Integer
        End Function

        ''' <summary>The error code of the last failed ad_open.</summary>
        Public Shared ReadOnly Property errno As Integer
            Get
                ' GetLastWin32Error returns the error saved by the most recent SetLastError call
                ' on the current thread. It must therefore be read on the thread that called
                ' ad_open, before that thread makes another such call.
                Return Marshal.GetLastWin32Error()
            End Get
        End Property
    End Class

End Namespace
