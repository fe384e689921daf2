''' <summary>
''' A list of licences with the matching and ordering rules that Licenses uses while loading.
''' Licences match by AbstractLicense.Compare; an expiration of Date.MinValue counts as no expiry.
''' </summary>
Public Class AbstractLicenseCollection
    Inherits List(Of AbstractLicense)

    Public Shared Overloads Function Contains(ByVal licenses As AbstractLicenseCollection, ByVal license As AbstractLicense) As Boolean
        Return GetFirstIndex(licenses, license) >= 0
    End Function

    ''' <summary>
    ''' Index of the first entry that license Compares equal to, or -1.
    ''' </summary>
    Public Shared Function GetFirstIndex(ByVal licenses As AbstractLicenseCollection, ByVal license As AbstractLicense) As Integer
        Return licenses.FindIndex(Function(l) license.Compare(l))
    End Function

    Public Shared Function LicenseIsLongerValid(ByVal license As AbstractLicense, ByVal compareTo As AbstractLicense) As Boolean
        Return Expiration(license) > Expiration(compareTo)
    End Function

    ''' <summary>
    ''' Shortest valid first.
    ''' </summary>
    Public Sub SortByExpiration()
        Dim ordered = Me.OrderBy(Function(l) Expiration(l)).ToList
        Me.Clear()
        Me.AddRange(ordered)
    End Sub

    ''' <summary>
    ''' Shortest valid first, equal expirations by Identifier.
    ''' </summary>
    Public Sub SortByExpirationAndIdentifier()
        Dim ordered = Me.OrderBy(Function(l) Expiration(l)).ThenBy(Function(l) IdentifierOf(l), StringComparer.Ordinal).ToList
        Me.Clear()
        Me.AddRange(ordered)
    End Sub

    Private Shared Function Expiration(ByVal license As AbstractLicense) As Date
        If license.LicenseExpiration = Date.MinValue Then Return Date.MaxValue
        Return license.LicenseExpiration
    End Function

    ''' <summary>
    ''' A licence read from a file whose class sets no identifier in its parameterless constructor
    ''' sorts as an empty identifier.
    ''' </summary>
    Private Shared Function IdentifierOf(ByVal license As AbstractLicense) As String
        Try
            Return license.Identifier
        Catch ex As NotImplementedException
            Return ""
        End Try
    End Function
End Class
