Imports Licensing
Imports Licensing.kVData
Imports Xunit
Imports States = Licensing.LicenseCheckResult.States

''' <summary>
''' The signature verifier, the licence objects' own checks and the coefficient file format.
''' </summary>
Public Class LicenseObjectTests
    <Fact>
    Public Sub VerifierAcceptsGoodSignatureOnly()
        Dim key As New RSACryptoServiceProvider(1024)
        Dim pub As New XmlDocument
        ' ToXmlString(False) exports only the public part, which is all verification needs.
        pub.LoadXml(key.ToXmlString(False))
        Dim doc = LicensesTests.Sign(key, New MultiMeterLicense With {.Serial = "AB12"})
        Assert.True(XmlDocumentSigning.VerifyXmlDocument(doc, pub))

        ' Changing one signed value after signing must make the digest check fail.
        doc.GetElementsByTagName("Serial")(0).InnerText = "AB13"
        Assert.False(XmlDocumentSigning.VerifyXmlDocument(doc, pub))
        Dim other As New XmlDocument
        other.LoadXml(New RSACryptoServiceProvider(1024).ToXmlString(False))
        ' A signature from one key must not verify against another key's public part; Sign with no
        ' licences signs an empty list.
        Assert.False(XmlDocumentSigning.VerifyXmlDocument(LicensesTests.Sign(key), other))
        ' A document with no signature element yields False instead of an exception.
        doc.LoadXml("<ArrayOfAbstractLicense/>")
        Assert.False(XmlDocumentSigning.VerifyXmlDocument(doc, pub))
    End Sub

    <Fact>
    Public Sub MeterLicenseMatchesExactOrAsteriskSerialAndExpires()
        ' A trailing asterisk matches any rest of the serial, including none: AB12 and, below, AB1
        ' match, A does not.
        Dim lic As New MultiMeterLicense With {.Serial = "AB1*"}
        Assert.Equal(States.LicenseValid, lic.CheckLicense("AB12", Nothing, 0, "").LicenseState)
        Assert.Equal(States.LicenseValidButNotForCurrentMultiMeter, lic.CheckLicense("A", Nothing, 0, "").LicenseState)
        ' The test puts the expiry cutoff between 23 and 25 hours after LicenseExpiration.
        lic.LicenseExpiration = Now.AddHours(-23)
        Assert.True(lic.IsNotExpired)
        lic.LicenseExpiration = Now.AddHours(-25)
        Dim result = lic.CheckLicense("AB1", Nothing, 0, "")
        Assert.Equal(States.LicenseExpired, result.LicenseState)
        Assert.False(result.LicenseValid)
        ' Expiry and a wrong meter combine into a state of their own.
        Assert.Equal(States.LicenseExpiredAndNotForCurrentMultiMeter, lic.CheckLicense("X", Nothing, 0, "").LicenseState)
        ' Date.MinValue counts as not expired.
        lic.LicenseExpiration = Date.MinValue
        Assert.True(lic.IsNotExpired)
    End Sub

    <Fact>
    Public Sub BoundLicensesFollowTheirMetersAndTags()
        ' The number becomes the serial as text; 26 is refused with ArgumentException.
        Dim sw = LicenseFactory.GetSoftwareLicense(Nothing, 3)
        Assert.Equal("3", sw.Serial)
        sw.AvailableForMultiMeter.Add(New MultiMeterLicense With {.Serial = "AB12"})
        Assert.True(sw.CheckLicense("AB12", Nothing, 0, "").LicenseValid)
        ' The second argument lists the meters present; with presence binding the bound meter AB12
        ' must be the current one, without it being present in that list is enough.
        Assert.Equal(States.LicenseInvalid, sw.CheckLicense("AB13", New List(Of String) From {"AB12"}, 0, "").LicenseState)
        sw.NeedsPresenceBinding = False
        Assert.True(sw.CheckLicense("AB13", New List(Of String) From {"AB12"}, 0, "").LicenseValid)
        ' The super wildcard meter licence makes the check pass even for an empty serial and an
        ' empty meter list.
        sw.AvailableForMultiMeter(0) = LicenseFactory.GetSuperWildCardMultiMeterLicense(Nothing)
        Assert.True(sw.CheckLicense("", New List(Of String), 0, "").LicenseValid)
        Assert.Throws(Of ArgumentException)(Function() LicenseFactory.GetSoftwareLicense(Nothing, 26))

        Dim feature As New FeatureLicense("F", "Tag", True)
        feature.AvailableForMultiMeter.Add(New MultiMeterLicense With {.Serial = "*"})
        ' Feature checks also compare the last argument with the licence tag.
        Assert.True(feature.CheckLicense("X", Nothing, 0, "Tag").LicenseValid)
        Assert.Equal(States.LicenseInvalid, feature.CheckLicense("X", Nothing, 0, "Other").LicenseState)
    End Sub

    <Fact>
    Public Sub KVSyncRoundTripsThroughItsFile()
        Dim file = IO.Path.GetTempFileName
        Dim sync As New KVSync With {.Anode = AnodeFilterID.Mo, .Filter = AnodeFilterID.Rh, .CoefficientName = "C"}
        ' Indices are zero-based: row 2, column 5 lands in CoeffLine3.value6, and E(6) in
        ' CoeffLine1.value7.
        sync.A1(2, 5) = 1.5
        sync.E(6) = 2.5
        sync.Serialize(file)
        Assert.Contains("<Anode>Mo</Anode>", IO.File.ReadAllText(file))
        Dim back = KVSync.DeSerialize(file)
        Assert.Equal(AnodeFilterID.Rh, back.Filter)
        ' The anode Mo appears as AnodeID 1 in SimpleParameters.
        Assert.Equal(1, back.SimpleParameters.AnodeID)
        Assert.Equal(1.5, back.A1.CoeffLine3.value6)
        Assert.Equal(2.5, back.E.CoeffLine1.value7)
        ' Assert.Throws needs the exact type Exception, so an index of 7 in either position must
        ' throw a plain Exception.
        Assert.Throws(Of Exception)(Function() back.A1(7, 0))
        Assert.Throws(Of Exception)(Function() back.B1(0, 7))
    End Sub
End Class
