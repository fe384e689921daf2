Namespace HelperClasses.TalbeliaUpdater

    ''' <summary>
    ''' Each character is encoded according to its position in the string, so the output is always
    ''' as long as the input.
    ''' </summary>
    Friend NotInheritable Class NumberEncryptor

        Private Sub New()
            ' no instances, only shared members
        End Sub

        'we don't encrypt the star-index, therefore, the star ascii =42 is excluded from the cript process
        Public Shared Function Encrypt(ByVal input As String) As String
            Dim asciiCode As Integer
            Dim result As String = ""
            ' Characters other than 0-9, A-Z and a-z all map to id 0 and so encode alike. '*' is
            ' passed through unchanged.
            For i As Integer = 0 To input.Count - 1
                asciiCode = Asc(input(i))
                asciiCode = EncryptSingleChar(asciiCode, i)
                'astcii int to string 
                result = result & Chr(asciiCode)
            Next
            Return result
        End Function

        ' Only numbers and lower case chars are valid input for this function.
        Private Shared Function EncryptSingleChar(ByVal asciiCode As Integer, ByVal index As Integer) As Integer

            ' Example: '5' at index 0 gets id 6, then (6 + 34) Mod 63 = 40, and 40 + 39 = 79, so
            ' the output is 'O'.
            If asciiCode = 42 Then '42='*'-symbol=ascii code
                'do nothing, asciiCode = asciiCode
            Else
                'move char id to be in the right side for hash table
                Dim n As Long = MoveCharacterPosition(asciiCode)
                'innercryption: hashing
                n = HashCharacter(index, n)
                'move char id back to ascii code list
                asciiCode = RemoveCharacterPosition(n)
            End If
            'return char after encryption
            Return asciiCode
        End Function

        'hashes the character with the index in input string, hash key is the index
        Private Shared Function HashCharacter(ByVal index As Integer, ByVal n As Long) As Long
            'table size=63
            Return ((((n + (34 * (index + 1))) Mod 63)))
        End Function
        'move char position from ascii code (0x30-0x39, 0x41-0x5A, 0x61-0x7A) to id list
        Private Shared Function MoveCharacterPosition(ByVal asciiCode As Integer) As Long

            ' Ids are digits 1-10, upper case 11-36, lower case 37-62 and anything else 0. These
            ' 63 ids match the Mod 63 shift.
            If (asciiCode < 123) And (asciiCode > 96) Then
                Return asciiCode - 60
            ElseIf (asciiCode < 91) And (asciiCode > 64) Then
                Return asciiCode - 54
            ElseIf (asciiCode < 58) And (asciiCode > 47) Then
                Return asciiCode - 47
            Else
                Return 0
            End If
        End Function
        'mode char position from hash table to ascii code
        Private Shared Function RemoveCharacterPosition(ByVal n As Long) As Integer

            ' The output table is ordered differently from the input one: 0-25 become lower case,
            ' 26-51 upper case, 52-61 digits, and 62 becomes '-'.
            If (n < 26) Then
                Return n + 97
            ElseIf (n < 52) Then
                Return n + 39
            ElseIf (n < 62) Then
                Return n - 4
            Else
                Return 45
            End If
        End Function
    End Class

End Namespace
