' Dispatches a command-line request to add or remove a startup entry, shows the outcome in a
' message box and returns an exit code. Main reads the command word from the first argument,
' compares it with the command texts held in the Application class, and passes the remaining
' arguments to Startup. The Application class also exposes the name and file location of the
' assembly that holds ModuleMain.
Option Strict On
Public Class [Application]
    Public Shared ReadOnly Property ApplicationName() As String
        Get
            ' Takes the name from the assembly that defines ModuleMain, which is the short
            ' assembly name without version or file extension.
            Return System.Reflection.Assembly.GetAssembly(GetType(ModuleMain)).GetName().Name
        End Get
    End Property

    Public Shared ReadOnly Property ApplicationFullPath() As String
        Get
            Return System.Reflection.Assembly.GetAssembly(GetType(ModuleMain)).Location
        End Get
    End Property

    ''' <summary>
    ''' Main compares args(0) with this exact text to choose registration, so a caller must pass the
    ''' same word.
    ''' </summary>
    Public Shared ReadOnly Property RegisterAutostartCommand() As String
        Get
            Return "RegisterAutostart"
        End Get
    End Property

    Public Shared ReadOnly Property RemoveAutostartCommand() As String
        Get
            Return "RemoveAutostart"
        End Get
    End Property

End Class

''' <summary>
''' Returns 0 after a handled command, 1 for an unknown command and 2 when too few arguments
''' are given.
''' </summary>
Module ModuleMain

    Function Main(ByVal args() As String) As Integer
        ' At least two arguments are needed, the command word and an entry name; one argument or
        ' none ends with code 2.
        If args.Count > 1 Then
            Select Case args(0)
                Case [Application].RegisterAutostartCommand
                    'add to registry

                    If args.Count < 3 Then
                        MsgBox("Cannot be called directly.")
                        Return 2
                    End If

                    ' args(1) becomes the Run value name and args(2) its data, the command Windows
                    ' starts at logon.
                    Startup.RegisterAutostart(args(1), args(2))

                    MsgBox(args(1) & " added to autostart.")

                ' Removal only needs the name in args(1); any further arguments are ignored.
                Case [Application].RemoveAutostartCommand
                    'remove from registry

                    Startup.RemoveAutostart(args(1))

                    MsgBox(args(1) & " removed from autostart.")
                Case Else
                    Dim text As String
                    text = ""
                    ' Lists each argument after its index with no separator, e.g. {"x","y"} gives
                    ' "0: x1: y".
                    For n As Integer = 0 To args.Count - 1
                        text &= n & ": " & args(n)
                    Next
                    MsgBox("Cannot be called directly. Args: " & vbNewLine & text)
                    Return 1
            End Select
        Else
            MsgBox("Cannot be called directly.")
            Return 2
        End If
        ' Reached only after a known command finishes without an exception.
        Return 0
    End Function

End Module
