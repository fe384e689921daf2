' Turns command-line arguments into the name of a file to open, kept on one shared instance.
' Either GetInstance overload creates the instance on first use and then hands an argument array
' to SetArgs, which reruns HandleArgs and overwrites FileNameToOpen on every call. The
' ReadOnlyCollection overload first rebuilds the arguments by splitting on spaces that lie outside
' quotation marks.
Imports System.Collections.ObjectModel

Public Class ArgsHandler

    ''' <summary>
    ''' Created by the first GetInstance call and reused afterwards, so a later call replaces the
    ''' arguments seen by every holder of the instance.
    ''' </summary>
    Private Shared singleInstance As ArgsHandler
    Private _args() As String
    Private _fileNameToOpen As String

    Public ReadOnly Property FileNameToOpen() As String
        Get
            Return _fileNameToOpen
        End Get
    End Property

    Public Sub SetArgs(args() As String)
        _args = args
        HandleArgs()
    End Sub

    Private Sub HandleArgs()
        _fileNameToOpen = ""
        ' A lone argument counts only if it names an existing file. Otherwise each "-open" is
        ' followed and the last one wins: {"-open", "a.txt", "-open", "b.txt"} gives "b.txt". An
        ' empty array gives "".
        If _args.Count = 1 Then
            If IO.File.Exists(_args(0)) Then
                _fileNameToOpen = _args(0)
            End If
        Else
            Dim curItem As String
            For i As Integer = 0 To _args.Count - 1 Step 1
                curItem = _args(i)
                Select Case curItem
                    Case "-open"
                        _fileNameToOpen = GetFollwingArg(i)
                End Select
            Next
        End If
    End Sub

    Private Function GetFollwingArg(ByVal currentArgIndex As Integer) As String
        ' A "-open" at the end of the array has no following item, so it yields the empty string.
        If currentArgIndex + 1 <= _args.Count - 1 And currentArgIndex >= 0 Then
            Return _args(currentArgIndex + 1)
        Else
            Return ""
        End If
    End Function

    Private Sub New()

    End Sub

    Public Shared Function GetInstance(args() As String) As ArgsHandler
        If singleInstance Is Nothing Then
            singleInstance = New ArgsHandler
        End If
        singleInstance.SetArgs(args)
        Return singleInstance
    End Function

    Public Shared Function GetInstance(commandLine As ReadOnlyCollection(Of String)) _
       As ArgsHandler

        If singleInstance Is Nothing Then
            singleInstance = New ArgsHandler
        End If

        Dim newArgs As New System.Collections.Generic.List(Of String)
        Dim curString As New Text.StringBuilder()
        Dim insideQuotes As Boolean

        For Each curArg As String In commandLine
            ' Each element is read as "element" followed by a space, so spaces inside one element
            ' stay in its token and the trailing space ends it. {"-open", "C:\My File.txt"} gives
            ' those same two tokens, with the quotation marks removed.
            For Each curChar As String In """" & curArg & """ "
                Select Case curChar
                    Case """"
                        If insideQuotes Then
                            insideQuotes = False
                        Else
                            insideQuotes = True
                        End If

                    Case " "
                        If insideQuotes = False Then
                            If Not curString.ToString.Trim = "" Then
                                newArgs.Add(curString.ToString.Trim)
                                curString.Remove(0, curString.Length)
                            End If
                        Else
                            curString.Append(curChar)
                        End If

                    Case Else
                        curString.Append(curChar)

                End Select
            Next
        Next

        If Not curString.ToString.Trim = "" Then
            newArgs.Add(curString.ToString.Trim)
        End If

        ' An unmatched quotation mark throws before SetArgs runs, so the instance keeps its
        ' previous arguments.
        If insideQuotes Then
            Throw New ArgumentException("CommandLine has odd count of quotation marks.")
        End If

        singleInstance.SetArgs(newArgs.ToArray)
        Return singleInstance
    End Function

End Class
