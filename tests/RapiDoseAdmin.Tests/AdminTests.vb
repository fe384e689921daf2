Imports Microsoft.Win32
Imports RapiDoseAdmin
Imports Xunit

''' <summary>
''' The admin program's jobs under Mono's file-backed registry; message boxes are answered by a
''' timer on the calling thread, as a user would press OK.
''' </summary>
Public Class AdminTests
    ''' <summary>
    ''' Created in the constructor because autostart entries are written under this key, and the
    ''' removal check opens it expecting it to exist.
    ''' </summary>
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    Public Sub New()
        Registry.LocalMachine.CreateSubKey(RunKey).Close()
    End Sub

    Private Shared Function RunMain(ParamArray args() As String) As Integer
        ' Ticks only while a message loop runs on this thread, as it does while a modal box is
        ' shown, and then closes every open form.
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    ' ToList copies OpenForms first, because closing a form
                                    ' removes it from the collection being enumerated.
                                    For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                        f.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            Return ModuleMain.Main(args)
        Finally
            ' Disposed in Finally, so the timer stops closing forms once Main returns, even if
            ' Main throws.
            closer.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub RegisterThenRemoveAutostart()
        Dim path = "C:\Program Files\Foo\foo.exe"
        Assert.Equal(0, RunMain("RegisterAutostart", "FooTest", path))
        Assert.True(Startup.CheckAutostart("FooTest", path))
        ' CheckAutostart is true only when the stored path matches the given one.
        Assert.False(Startup.CheckAutostart("FooTest", "C:\other.exe"))
        Assert.Equal(0, RunMain("RemoveAutostart", "FooTest"))
        Assert.False(Startup.CheckAutostart("FooTest", path))
        Assert.Null(Registry.LocalMachine.OpenSubKey(RunKey).GetValue("FooTest"))
    End Sub

    <Fact>
    Public Sub MainChecksItsArguments()
        ' Exit code 1 for an unknown command, and 2 when the command lacks its name or path.
        Assert.Equal(1, RunMain("Unknown", "x"))
        Assert.Equal(2, RunMain("RegisterAutostart"))
        Assert.Equal(2, RunMain("RegisterAutostart", "FooTest"))
    End Sub
End Class
