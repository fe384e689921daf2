''' <summary>
''' Reads a licence file: the licences as a List(Of AbstractLicense) written by XmlSerializer, the
''' root carrying one enveloped XML signature, which the serializer skips.
''' </summary>
Public NotInheritable Class LicenseSerializer
    Friend Shared ReadOnly Serializer As New Xml.Serialization.XmlSerializer(GetType(List(Of AbstractLicense)), New Type() {
        GetType(MultiMeterLicense), GetType(SuperWildCardMultiMeterLicense), GetType(SoftwareLicense),
        GetType(FeatureLicense), GetType(DetectorLicense), GetType(MammoKVCoefficientSetLicense), GetType(LicenseErroneous)})

    Private Sub New()
    End Sub

    Public Shared Function FromXmlFile(ByVal fileName As String) As List(Of AbstractLicense)
        Using reader As New IO.StreamReader(fileName)
            Return DirectCast(Serializer.Deserialize(reader), List(Of AbstractLicense))
        End Using
    End Function
End Class
