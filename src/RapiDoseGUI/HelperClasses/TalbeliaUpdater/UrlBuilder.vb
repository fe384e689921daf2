' Builds the update download address for an application from a serial number and a customer order
' number. Each number passes through NumberEncryptor.Encrypt and is placed in the query string as
' s and nb, next to the application name. The one-argument overload supplies a default order
' number.
Imports System.Globalization

Namespace HelperClasses.TalbeliaUpdater

    ''' <summary>
    ''' Builds the Uris 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class UrlBuilder

        Private Const DefaultCustomerOrderNumber As String = "99999"

        Private Const UpdateBaseUrl As String = "https://updates.example/download.asp"

        Private ReadOnly _applicationName As String
        Friend ReadOnly Property ApplicationName() As String
            Get
                Return _applicationName
            End Get
        End Property

        Public Sub New(ByVal applicationName As String)
            ' A Nothing name and an empty name both throw ArgumentNullException.
            If String.IsNullOrEmpty(applicationName) Then Throw New ArgumentNullException("applicationName")

            _applicationName = applicationName
        End Sub

        Public Function BuildUrl(ByVal serialNumber As String, ByVal customerOrderNumber As String) As Uri
            serialNumber = NumberEncryptor.Encrypt(serialNumber)
            customerOrderNumber = NumberEncryptor.Encrypt(customerOrderNumber)

            ' Formatted with the current culture. The Uri constructor throws UriFormatException if
            ' the text is not a valid absolute address.
            Return New Uri(String.Format(CultureInfo.CurrentCulture, "{0}?name={1}&nb={2}&s={3}", UpdateBaseUrl, _applicationName, customerOrderNumber, serialNumber))
        End Function

        Public Function BuildUrl(ByVal serialNumber As String) As Uri
            Return BuildUrl(serialNumber, DefaultCustomerOrderNumber)
        End Function

    End Class
End Namespace
