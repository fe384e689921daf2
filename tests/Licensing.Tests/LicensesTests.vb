Imports Licensing
Imports Xunit

''' <summary>
''' Licenses as the GUI uses it, on a temporary licence folder. Every file is signed with a key the
''' test makes, never the product key, so each one must be refused.
''' </summary>
Public Class LicensesTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own empty folder, deleted with
    ''' its contents in Dispose.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName
    ''' <summary>
    ''' One shared settings object; the constructor points PathToLicenseFile at the test folder, so
    ''' every Licenses call reads there.
    ''' </summary>
    Private Shared ReadOnly Settings As Global.Licensing.My.MySettings = Global.Licensing.My.MySettings.Default

    Public Sub New()
        Settings.PathToLicenseFile = _dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    Friend Shared Function Sign(key As RSA, ParamArray lics() As AbstractLicense) As XmlDocument
        Dim doc As New XmlDocument
        ' The writer must be closed before signing, since the serialized list only lands in the
        ' document when it is.
        Using w = doc.CreateNavigator.AppendChild
            LicenseSerializer.Serializer.Serialize(w, lics.ToList)
        End Using
        Dim s As New SignedXml(doc) With {.SigningKey = key}
        Dim r As New Reference("")
        ' Reference "" covers the whole document and the enveloped transform leaves out the
        ' Signature element, which is appended to the root afterwards.
        r.AddTransform(New XmlDsigEnvelopedSignatureTransform)
        s.AddReference(r)
        s.ComputeSignature()
        doc.DocumentElement.AppendChild(doc.ImportNode(s.GetXml, True))
        Return doc
    End Function

    Private Function SaveFile(doc As XmlDocument, Optional name As String = Nothing) As String
        ' A random name is used unless one is given; the licence extension is always added.
        Dim file = Path.Combine(_dir, If(name, Path.GetRandomFileName) & Licenses.LicenseFileExtension)
        doc.Save(file)
        Return file
    End Function

    Private Shared Function MeterLicense(serial As String) As MultiMeterLicense
        Return New MultiMeterLicense With {.Serial = serial, .Licensee = New Licensee With {.Name = "N"}}
    End Function

    <Fact>
    Public Sub LoadListsForeignSignedUnreadableAndDuplicateFilesAsBad()
        Dim lic = MeterLicense("AB12")
        Dim doc = Sign(New RSACryptoServiceProvider(1024), lic)
        ' Saving the same document twice makes a duplicate with the same InternalID.
        SaveFile(doc) : SaveFile(doc)
        File.WriteAllText(Path.Combine(_dir, "x.rdlicense"), "<broken licence file>")
        File.WriteAllText(Path.Combine(_dir, "empty.rdlicense"), "")

        Dim loaded = Licenses.Load()
        Assert.Empty(loaded.GoodLicenses)
        ' The four files yield two bad entries: the duplicates appear once, and a single
        ' LicenseErroneous entry comes from the broken and empty files.
        Assert.Equal(2, loaded.BadLicenses.Count)
        Dim bad = loaded.BadLicenses.Single(Function(l) l.InternalID = lic.InternalID)
        Assert.Equal("Signatur Check Failed.", bad.SignaturCheckMessage.Trim)
        Assert.IsType(Of LicenseErroneous)(loaded.BadLicenses.Single(Function(l) l IsNot bad))
        ' With no good licence the meter and software checks fail and the licensee falls back to
        ' NoLicense.
        Assert.Equal(LicenseCheckResult.States.LicenseInvalid, loaded.MultiMeterLicenseIsAvailable("AB12").LicenseState)
        Assert.False(loaded.SoftwareLicenseIsAvailable(1, "AB12").LicenseValid)
        Assert.Equal("NoLicense", loaded.Licensee.Name)
    End Sub

    <Fact>
    Public Sub ImportRefusesForeignSignatureAndCopiesNothing()
        Dim origin = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Sign(New RSACryptoServiceProvider(1024), MeterLicense("AB12")).Save(origin)
        ' The signature is checked before copying, so the licence folder stays empty.
        Assert.Throws(Of XmlSignatureIsNotValidException)(Sub() Licenses.CopyLicenseFileToLicensePath(New List(Of String) From {origin}))
        Assert.Empty(Directory.GetFiles(_dir))
    End Sub

    <Fact>
    Public Sub SetupFileIsMovedAndLeftEmpty()
        Dim lic = MeterLicense("AB12")
        ' After loading, the setup-named file is left at zero length and one more file is in the
        ' folder, so its content has moved.
        Dim setupFile = SaveFile(Sign(New RSACryptoServiceProvider(1024), lic), Licenses.LicenseInstalledBySetupFileNameWithoutExtension)
        Dim loaded = Licenses.Load(_dir)
        Assert.Equal(lic.InternalID, loaded.BadLicenses.Single.InternalID)
        Assert.Equal(0, New FileInfo(setupFile).Length)
        Assert.Equal(2, Directory.GetFiles(_dir).Length)
    End Sub

    <Fact>
    Public Sub DeletedLicenseIsRememberedAndListedAsDeleted()
        Dim lic = MeterLicense("AB12")
        SaveFile(Sign(New RSACryptoServiceProvider(1024), lic))
        Dim loaded = Licenses.Load(_dir)
        loaded.DeleteLicense(loaded.BadLicenses.Single)
        ' Reload reads the stored settings again, so the deleted ID must have been saved, not just
        ' held in memory.
        Settings.Reload()
        Assert.Contains(CObj(lic.InternalID), Settings.DeletedLicensesGUIDs.Cast(Of Object))
        ' A later load still lists the licence, now marked as deleted.
        Assert.Equal("Deleted License.", Licenses.Load(_dir).BadLicenses.Single.SignaturCheckMessage.Trim)
    End Sub

    <Fact>
    Public Sub LicensePathFallsBackToApplicationData()
        ' A configured folder that does not exist falls back to a Licenses folder under
        ' ApplicationData, which is created and written back to the setting.
        Settings.PathToLicenseFile = Path.Combine(_dir, "missing")
        Dim result = Licenses.GetLicensePath
        Assert.EndsWith(Path.DirectorySeparatorChar & "Licenses", result)
        Assert.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), result)
        Assert.True(Directory.Exists(result))
        Assert.Equal(result, Settings.PathToLicenseFile)
    End Sub

    <Fact>
    Public Sub KnownMetersAreStoredScrambledAndSurviveRestart()
        ' A random serial keeps entries stored by earlier runs from satisfying the check.
        Dim serial = "KM" & Path.GetRandomFileName.Replace(".", "")
        Licenses.Load(_dir).AddMultimeterToKnownList(serial)
        ' The stored list starts with the entry V2 and never holds the serial in plain form; after
        ' Reload the serial is read back from it.
        Assert.Equal("V2", Settings.KnownMultimeters(0))
        Assert.DoesNotContain(serial, Settings.KnownMultimeters.Cast(Of String))
        Settings.Reload()
        Dim loaded = Licenses.Load(_dir)
        Assert.Contains(serial, loaded.KnownMultiMeterSerials)
#Disable Warning BC40008
        ' The version-1 method is obsolete, hence the suppressed warning BC40008; its result is
        ' checked through KnownMultiMeterSerials.
        loaded.AddEncryptedMultimeterSerialsOfVersion1("I6|NO67|JR|")
#Enable Warning BC40008
        Assert.Contains("AB12", loaded.KnownMultiMeterSerials)
        Assert.Contains("WE", loaded.KnownMultiMeterSerials)
    End Sub
End Class
