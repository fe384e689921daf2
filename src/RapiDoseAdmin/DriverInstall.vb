Imports System.Reflection
Imports System.IO

''' <summary>
''' Runs SetupDriver.exe from the USBDriver folder next to this assembly and blocks the calling
''' thread until that setup process exits.
''' </summary>
Public Class DriverInstall
    Public Shared Sub StartInstall()
        Dim exe As Assembly
        Dim setupPath As String

        'look for our executable
        exe = Assembly.GetAssembly(GetType(DriverInstall))
        ' The setup is looked up relative to this assembly's own folder, not the current working
        ' directory.
        setupPath = System.IO.Path.GetDirectoryName(exe.Location)

        If Directory.Exists(setupPath) Then

            'now look for the setup driver
            setupPath = Path.Combine(setupPath, "USBDriver")
            setupPath = Path.Combine(setupPath, "SetupDriver.exe")
            If (File.Exists(setupPath)) Then

                'start the driver setup
                Dim prc As System.Diagnostics.Process
                prc = System.Diagnostics.Process.Start(setupPath)
                'wait for the setup to finish
                While Not prc.HasExited
                    ' Polls every half second, so the wait ends at most about 500 ms after setup
                    ' exits.
                    System.Threading.Thread.Sleep(500)
                End While
                'check result
                If prc.ExitCode <> 0 Then
                    'not successfully installed
                End If
                prc.Dispose()

            Else

                MsgBox("Path " & setupPath & " doesnot exist; Driver cannot be installed.")

            End If

        Else

            MsgBox("Path " & setupPath & " doesnot exist; Driver cannot be installed.")

        End If
    End Sub
End Class
