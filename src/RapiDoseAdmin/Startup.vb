' Adds, removes and checks named values under the machine-wide Run key, whose entries Windows
' starts at logon. The Friend register and remove methods and the public check pass straight to
' private helpers, and each helper opens the key, acts on one value and closes the key in a
' Finally block. Add and remove open the key for writing, show a message box on failure and
' rethrow, while the check opens it read-only and turns any failure into False.
Option Strict On
Imports Microsoft.Win32

Public Class Startup
    Private Shared Sub AddCurrentKey(ByVal name As String, ByVal path As String)
        Dim key As RegistryKey
        ' Writable access is needed for SetValue; writing under HKLM usually requires
        ' administrator rights.
        key = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
        Try
            'add key
            key.SetValue(name, path)
        Catch ex As Exception
            MsgBox("An error occoured while adding the startup entry: " & ex.Message)
            ' Rethrowing after the message lets the failure reach the caller, so Main skips its
            ' success message.
            Throw
        Finally
            key.Close()
        End Try
    End Sub

    Private Shared Sub RemoveCurrentKey(ByVal name As String)
        Dim key As RegistryKey
        key = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
        ' DeleteValue is called with False so that a name which is not present is ignored instead
        ' of raising an error.
        Try
            'remove key
            key.DeleteValue(name, False)
        Catch ex As Exception
            MsgBox("An error occoured while removing the startup entry: " & ex.Message)
            Throw
        Finally
            key.Close()
        End Try
    End Sub

    Friend Shared Sub RegisterAutostart(ByVal AssemblyName As String, ByVal AssemblyLocation As String)
        AddCurrentKey(AssemblyName, AssemblyLocation)
    End Sub

    Friend Shared Sub RemoveAutostart(ByVal AssemblyName As String)
        RemoveCurrentKey(AssemblyName)
    End Sub

    Private Shared Function CheckCurrentKey(ByVal name As String, ByVal path As String) As Boolean
        Dim key As RegistryKey
        key = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", False)
        Try
            'read key
            Dim value As String
            value = CStr(key.GetValue(name))
            If value <> path Then
                'entry missing or pointing elsewhere
                Return False
            End If
            'entry exists and has the correct path. Everything fine
            Return True
        Catch ex As Exception
            ' Any error, such as a missing Run key or a value that CStr cannot convert, reports
            ' the entry as absent rather than failing.
            Return False
        Finally
            ' The Nothing check covers the case where OpenSubKey found no Run key.
            If key IsNot Nothing Then key.Close()
        End Try
    End Function

    ''' <summary>
    ''' Compares the stored value with AssemblyLocation exactly as passed, so callers must use the
    ''' same path string that was registered.
    ''' </summary>
    Public Shared Function CheckAutostart(ByVal AssemblyName As String, ByVal AssemblyLocation As String) As Boolean
        Return CheckCurrentKey(AssemblyName, AssemblyLocation)
    End Function

End Class
