' Reports whether the Automation.BDaq assembly can be loaded and can create an input control,
' probing system32, then SysWOW64, then the executing assembly's folder. The first folder whose
' file loads decides the result.
Imports GaldeLio.Common

Friend Class DaqTester
    Friend Shared Function IsDaqAvailable() As Boolean
        ___BRDebug.EnterMethod()
        Dim ret As Boolean = False

        Dim winDir As String = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        Dim pathptrn As New List(Of String) From {
            IO.Path.Combine(winDir, "system32\"),
            IO.Path.Combine(winDir, "SysWOW64\"),
            IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        }
        For Each path As String In pathptrn
            Dim daqDllPath = IO.Path.Combine(path, "Automation.BDaq.dll")
            ' Where the library is absent, its stand-in (stubs/) is built into Stubs.dll.
            If Not My.Computer.FileSystem.FileExists(daqDllPath) Then daqDllPath = IO.Path.Combine(path, "Stubs.dll")
            If My.Computer.FileSystem.FileExists(daqDllPath) Then

                Try
                    ' Creating an InstantDiCtrl by name shows the library works; the instance is
                    ' disposed at once and not kept.
                    Dim obj = System.Reflection.Assembly.LoadFile(daqDllPath).CreateInstance("Automation.BDaq.InstantDiCtrl")
                    If Not obj Is Nothing Then
                        ret = True
                        DirectCast(obj, IDisposable).Dispose()
                    End If
                    ' Stops at the first folder whose file loaded, even if no instance was
                    ' created; a load failure is logged and the next folder is tried.
                    Exit For
                Catch ex As Exception
                    ___BRDebug.Append(String.Format("Failed to test DAQ : {0}", ex.Message))
                End Try
            End If
        Next

        ___BRDebug.ExitMethod()
        Return ret
    End Function
End Class
