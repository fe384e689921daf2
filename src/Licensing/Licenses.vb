Imports System.Xml
Imports System.IO

Public Class Licenses
    Implements IDisposable

    ''' <summary>
    ''' Load uses this extension to find license files in a directory. CopyLicenseFileToLicensePath
    ''' and CheckForSetupGeneratedFile use it to name the randomly named copies they create.
    ''' </summary>
    Public Const LicenseFileExtension As String = ".rdlicense"
	''' <summary>
	''' CheckForSetupGeneratedFile compares each file name, without its extension and
	''' case-sensitively, to this value to decide whether to move the file.
	''' </summary>
	Public Const LicenseInstalledBySetupFileNameWithoutExtension As String = "LicenseInstalledBySetup"
	''' <summary>
	''' Only Load fills this list. It holds licenses whose file signature verified, that are not
	''' marked deleted and that survived the redundancy pass. Expired licenses stay here, with
	''' "Expired. " appended to their message. DeleteLicense moves entries from here into
	''' _badLicenses.
	''' </summary>
	Private _goodLicenses As AbstractLicenseCollection
	Private _badLicenses As AbstractLicenseCollection
    Private _licensee As Licensee
	''' <summary>
	''' Holds plain-text serials. The constructor reads them from My.Settings.KnownMultimeters and
	''' SaveKnownMultiMeterSerials writes them back. SoftwareLicenseIsAvailable matches licenses
	''' that need presence binding against this list.
	''' </summary>
	Private _knownMultimeterSerials As List(Of String)

    ''' <summary>
    ''' Shared by every instance and by the shared Load overloads. Changes live only in memory until
    ''' SaveDeletedLicensesGUIDs writes the whole list to settings.
    ''' </summary>
    Private Shared _deletedLicenseGUIDs As List(Of Guid)
    Friend Shared ReadOnly Property deletedLicenseGUIDs() As List(Of Guid)
        Get
            ' The list is loaded lazily on the first read. Later reads return the same list
            ' object, so the in-place Add and Remove calls elsewhere are seen by every caller.
            If _deletedLicenseGUIDs Is Nothing Then
                _deletedLicenseGUIDs = GetDeletedLicenseGUIDs()
            End If
            Return _deletedLicenseGUIDs
        End Get
    End Property


    Public ReadOnly Property KnownMultiMeterSerials As ObjectModel.ReadOnlyCollection(Of String)
        Get
			' Each call wraps the live list in a new read-only view, so a caller's view reflects
			' later additions but cannot change the list.
			Return New ObjectModel.ReadOnlyCollection(Of String)(_knownMultimeterSerials)
        End Get
    End Property

    Public ReadOnly Property GoodLicenses() As ObjectModel.ReadOnlyCollection(Of AbstractLicense)
        Get
            Return New ObjectModel.ReadOnlyCollection(Of AbstractLicense)(_goodLicenses)
        End Get
    End Property

    ''' <summary>
    ''' Collects good mammo kV coefficient licenses whose multimeter entries cover stickSerial by
    ''' super wildcard, by asterisk pattern or by exact serial. A license is added once per matching
    ''' entry. If it lists the stick both exactly and through a wildcard, it appears twice.
    ''' </summary>
    Public ReadOnly Property KVCoefficientLicenses(ByVal stickSerial As String) As ObjectModel.ReadOnlyCollection(Of MammoKVCoefficientSetLicense)
        Get
            Dim result As New List(Of MammoKVCoefficientSetLicense)
            Dim license As AbstractLicense
            Dim mammoLicense As MammoKVCoefficientSetLicense
            Dim meterLicense As MultiMeterLicense

            For Each license In GoodLicenses
                mammoLicense = TryCast(license, MammoKVCoefficientSetLicense)

                If mammoLicense IsNot Nothing Then

                    For Each meterLicense In mammoLicense.AvailableForMultiMeter
                        If meterLicense.IsSuperWildCardMultiMeter Or AbstractLicense.CheckAsteriskSerial(meterLicense, stickSerial) Or stickSerial = meterLicense.Serial Then
                            result.Add(DirectCast(license, MammoKVCoefficientSetLicense))
                        End If
                    Next

                End If
            Next

            Return New ObjectModel.ReadOnlyCollection(Of MammoKVCoefficientSetLicense)(result)

        End Get
    End Property

    Public ReadOnly Property BadLicenses() As ObjectModel.ReadOnlyCollection(Of AbstractLicense)
        Get
            Return New ObjectModel.ReadOnlyCollection(Of AbstractLicense)(_badLicenses)
        End Get
    End Property

	''' <summary>
	''' Gets the first non-expired Licensee. If no such license is available, a dummy Licensee is returned instead.
	''' </summary>
	Public ReadOnly Property Licensee() As Licensee
		Get
			' The result is cached after the first call. DeleteLicense does not reset it, so a
			' licensee found here stays after its license is deleted.
			If _licensee Is Nothing Then
				' The loop keeps each non-null licensee it meets and stops at the first unexpired
				' one. Example: with A (expired, licensee X) followed by B (unexpired, licensee
				' Y), it returns Y. If both are expired, it returns the licensee of the last one
				' scanned.
				For Each i As AbstractLicense In GoodLicenses
					If Not i.Licensee Is Nothing Then
						_licensee = i.Licensee
						If i.IsNotExpired Then
							Exit For
						End If
					End If
				Next
			End If
			If _licensee Is Nothing Then
                ' This placeholder means the property never returns Nothing.
                _licensee = New Licensee With {.Name = "NoLicense", .Organisation = "NoLicense", .CustomerID = ""}
			End If
			Return _licensee
		End Get
	End Property

    ''' <summary>
    ''' The constructor is private, so instances come only from Load. The settings upgrade runs
    ''' before KnownMultimeters is read, so serials stored under an earlier settings version are
    ''' migrated first.
    ''' </summary>
    Private Sub New(ByVal goodLicenses As AbstractLicenseCollection, ByVal badLicenses As AbstractLicenseCollection)
        _goodLicenses = goodLicenses
        _badLicenses = badLicenses
        DoSettingsUpdate()
        LoadKnownMultiMeterSerials()
    End Sub

	''' <summary>
	''' A serial already in the list (exact, case-sensitive match) is ignored without saving. A new
	''' serial is persisted at once.
	''' </summary>
	Public Sub AddMultimeterToKnownList(ByVal multimeterSerial As String)
		If Not _knownMultimeterSerials.Contains(multimeterSerial) Then
			_knownMultimeterSerials.Add(multimeterSerial)
			SaveKnownMultiMeterSerials()
		End If
	End Sub

	<Obsolete()>
	Public Sub AddEncryptedMultimeterSerialsOfVersion1(ByVal encryptedMultimeterSerials As String)
		If String.IsNullOrEmpty(encryptedMultimeterSerials) Then
			Exit Sub
		End If

		For Each serial As String In DecryptSerialsOfVersion1(encryptedMultimeterSerials)
			If Not _knownMultimeterSerials.Contains(serial) Then
				_knownMultimeterSerials.Add(serial)
			End If
		Next
	End Sub

	<Obsolete()>
	Public Sub AddDeletedLicensesGUIDs(ByVal deletedLicensesGUIDs As Collections.ArrayList)
		If deletedLicensesGUIDs Is Nothing Then
			Exit Sub
		End If

		For Each id As Object In deletedLicensesGUIDs
			If Not deletedLicenseGUIDs.Contains(id) Then
				deletedLicenseGUIDs.Add(id)
			End If
		Next
    End Sub

    Public Sub DeleteLicense(ByVal license As AbstractLicense)
        ' These two fixed IDs are refused before anything is recorded or saved.
        If license.InternalID = New Guid("744f1ce7-01be-43f5-b451-3cfc578ac0a0") Or license.InternalID = New Guid("bf55a577-78a1-41d4-ade5-83f3a30a989c") Then
            Throw New Exception("This license cannot be deleted for technical reasons (License is too old).")
        End If

        ' The ID is recorded even when the license is not in _goodLicenses, so any later Load puts
        ' that license in the bad list.
        If Not deletedLicenseGUIDs.Contains(license.InternalID) Then
            deletedLicenseGUIDs.Add(license.InternalID)
        End If
        ' Only a license currently in the good list is moved. Its message is replaced here, while
        ' Load appends "Deleted License. " to the existing text.
        If _goodLicenses.Remove(license) Then
            license.SignaturCheckMessage = "Deleted License."
            _badLicenses.Add(license)
        End If
        ' The list is saved on every call, even when nothing changed.
        SaveDeletedLicensesGUIDs()
    End Sub

    Public Shared Function Load() As Licenses
        ' Uses the directory from settings, or the default that GetLicensePath creates.
        Return Load(GetLicensePath)
    End Function

    Public Shared Function Load(ByVal path As String) As Licenses
        If Not Directory.Exists(path) Then
            Throw New FileNotFoundException("Path doesn't exist: " & path)
        End If
        ' Passes the shared deleted-ID list so licenses marked deleted end up in the bad list.
        Return Load(path, deletedLicenseGUIDs)
    End Function

    Private Shared Function GetDeletedLicenseGUIDs() As List(Of Guid)
        Dim result As New List(Of Guid)
        ' Settings keep the IDs as an ArrayList, and each element is converted to Guid as it is
        ' added.
        If My.Settings.DeletedLicensesGUIDs Is Nothing Then Return result
        For Each id As Object In My.Settings.DeletedLicensesGUIDs
            result.Add(id)
        Next
        Return result
    End Function

    Private Shared Function Load(ByVal Path As String, ByVal deletedLicensesIDs As List(Of Guid)) As Licenses
        ' Only files directly in the directory with the license extension are read. Subdirectories
        ' are not searched.
        Return Load(IO.Directory.GetFiles(Path, "*" & LicenseFileExtension).ToList, deletedLicensesIDs)
    End Function

    Public Shared Function GetLicensePath() As String
        ' A stored path that no longer exists is cleared, so the default directory is rebuilt
        ' below.
        If Not String.IsNullOrEmpty(My.Settings.PathToLicenseFile) AndAlso Not Directory.Exists(My.Settings.PathToLicenseFile.Trim) Then
            My.Settings.PathToLicenseFile = ""
        End If

        If My.Settings.PathToLicenseFile.Trim = "" Then
            Dim result As String = ""
            Try
                ' Builds ApplicationData\CompanyName\ProductName\Licenses under the user's
                ' profile, creating each level. CreateDirectory does nothing for a level that
                ' already exists.
                Dim CommonAppDataPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), My.Application.Info.CompanyName)
                Directory.CreateDirectory(CommonAppDataPath)

                Dim LocalAppDataPath As String = IO.Path.Combine(CommonAppDataPath, My.Application.Info.ProductName)
                Directory.CreateDirectory(LocalAppDataPath)

                result = IO.Path.Combine(LocalAppDataPath, "Licenses")
                Directory.CreateDirectory(result)
            Catch ex As Exception
                ' If creation fails, result stays empty and that empty path is stored and
                ' returned. Load(path) then throws FileNotFoundException because
                ' Directory.Exists("") is false.
                MsgBox("Error while creating License-Directory: " & ex.Message)
            End Try
            ' Storing the path lets the next call return it directly without creating directories
            ' again.
            My.Settings.PathToLicenseFile = result
            Return result
        Else
            Return My.Settings.PathToLicenseFile
        End If
    End Function

	''' <summary>
	''' RemoveDeletedLicenseGUID also uses this overload, passing a one-element list.
	''' </summary>
	Public Shared Function Load(ByVal files As List(Of String)) As Licenses
		Return Load(files, deletedLicenseGUIDs)
	End Function

	''' <summary>
	''' Verifies the embedded public key, then sorts each license from every file into the good or
	''' bad list. It then moves redundant good licenses to the bad list and sorts both lists. A
	''' missing file or a key mismatch throws. Any other per-file error becomes a LicenseErroneous
	''' entry.
	''' </summary>
	Private Shared Function Load(ByVal files As List(Of String), ByVal deletedLicensesIDs As List(Of Guid)) As Licenses
		Dim goodLicenses As New AbstractLicenseCollection
		Dim badLicences As New AbstractLicenseCollection

        'Check any license files that their modulus is equal to the public key.
        'If not, it may be that someone just wrote a new license files with his own private key and public key (and thus modulus)
        Dim publicResources As Xml.XmlDocument = New Xml.XmlDocument
        publicResources.LoadXml(My.Resources.PubKey)

        Dim publicKeyXmlDoc As New Xml.XmlDocument
        publicKeyXmlDoc.LoadXml(PubKey.PublicKey.ToString)

        ' A mismatch between the resource key and the PubKey key aborts the whole load before any
        ' license file is read.
        If publicResources.InnerXml <> publicKeyXmlDoc.InnerXml Then
            Throw New Exception("Signature Module was probably manipulated.")
        End If

        For Each fi As String In files
			' A missing file throws out of Load. Parse and signature errors for a file are caught
			' below instead.
			If Not File.Exists(fi) Then Throw New FileNotFoundException("File doesn't exist: " & fi)
			' Files of 10 bytes or less are skipped silently. This is how the empty placeholder
			' left by CheckForSetupGeneratedFile is ignored on later loads.
			If My.Computer.FileSystem.GetFileInfo(fi).Length > 10 Then
				' fi is passed ByRef. If the setup file is moved, the rest of this iteration
				' parses and verifies the renamed copy.
				CheckForSetupGeneratedFile(fi)
				Try
					' The file is read twice, once as license objects and once as XML for the
					' signature check. Any exception from either read lands in the Catch below.
					Dim licensesFromXmlFile As List(Of AbstractLicense) = LicenseSerializer.FromXmlFile(fi)

					Dim xnodDoc As XmlDocument = New XmlDocument
					xnodDoc.Load(fi)

                    ' One signature result decides the fate of every license in the file.
                    If XmlDocumentSigning.VerifyXmlDocument(xnodDoc, publicResources) = True Then
                        For Each singleLicenseObj As AbstractLicense In licensesFromXmlFile
                            ' The deleted-ID check comes before duplicate handling. A deleted
                            ' license goes to the bad list only if no equal license is already in
                            ' either list.
                            If (Not deletedLicensesIDs Is Nothing) AndAlso deletedLicensesIDs.Contains(singleLicenseObj.InternalID) Then  'License deleted
                                singleLicenseObj.SignaturCheckMessage &= "Deleted License. "
                                If Not AbstractLicenseCollection.Contains(goodLicenses, singleLicenseObj) AndAlso
                                    Not AbstractLicenseCollection.Contains(badLicences, singleLicenseObj) Then
                                    badLicences.Add(singleLicenseObj)
                                End If
                            ElseIf Not AbstractLicenseCollection.Contains(goodLicenses, singleLicenseObj) Then
                                ' Both branches add the license. Expiry only changes its message,
                                ' so expired licenses still count as good here.
                                If singleLicenseObj.IsNotExpired Then
                                    goodLicenses.Add(singleLicenseObj)
                                Else
                                    singleLicenseObj.SignaturCheckMessage &= "Expired. "
                                    goodLicenses.Add(singleLicenseObj)
                                End If
                            Else
                                ' For a duplicate, the copy that LicenseIsLongerValid prefers
                                ' keeps the slot. The other copy is dropped and appears in neither
                                ' list.
                                Dim indexOfLicenseThatAlreadyExist As Integer = AbstractLicenseCollection.GetFirstIndex(goodLicenses, singleLicenseObj)
                                If Not (singleLicenseObj.IsNotExpired) Then
                                    singleLicenseObj.SignaturCheckMessage &= "Expired. "
                                End If
                                If AbstractLicenseCollection.LicenseIsLongerValid(singleLicenseObj, goodLicenses(indexOfLicenseThatAlreadyExist)) Then
                                    goodLicenses(indexOfLicenseThatAlreadyExist) = singleLicenseObj
                                End If
                            End If
                        Next
                    Else
                        'Not valid sig
                        For Each shitobject As AbstractLicense In licensesFromXmlFile
                            If (Not deletedLicensesIDs Is Nothing) AndAlso deletedLicensesIDs.Contains(shitobject.InternalID) Then  'License deleted
                                ' Here the message is assigned rather than appended, so any
                                ' earlier text on the object is replaced.
                                shitobject.SignaturCheckMessage = "Deleted License. "
                                If Not AbstractLicenseCollection.Contains(goodLicenses, shitobject) AndAlso
                                    Not AbstractLicenseCollection.Contains(badLicences, shitobject) Then
                                    badLicences.Add(shitobject)
                                End If
                            Else
                                shitobject.SignaturCheckMessage = "Signatur Check Failed. "
                                If Not AbstractLicenseCollection.Contains(goodLicenses, shitobject) AndAlso
                                    Not AbstractLicenseCollection.Contains(badLicences, shitobject) Then
                                    badLicences.Add(shitobject)
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' The error entry names the file and the exception message, and the loop moves
                    ' on to the next file.
                    badLicences.Add(New LicenseErroneous With {.SignaturCheckMessage = "License File " & fi & " generated an error: " & ex.Message & " "})
                End Try
            End If
		Next
		' The redundancy pass below keeps the entry at the higher index and removes matching
		' entries before it. This sort sets which entry sits higher.
		goodLicenses.SortByExpiration()


		' For each i from the end, every earlier entry j that Compare matches is appended
		' "Redundant License. " and moved to the bad list. Removing j shifts the kept license down
		' one place, so i is decremented to follow it.
		For i As Integer = goodLicenses.Count - 1 To 0 Step -1
			Dim longerValiLicense As AbstractLicense = goodLicenses.Item(i)
			For j As Integer = i - 1 To 0 Step -1
				' Stops the inner scan once removals have left j past the end of the list.
				If goodLicenses.Count - 1 < j Then
					Exit For
				End If
				Dim ShorterUsedLicense As AbstractLicense = goodLicenses.Item(j)
				If longerValiLicense.Compare(ShorterUsedLicense) Then
                    If ShorterUsedLicense.SignaturCheckMessage Is Nothing OrElse ShorterUsedLicense.SignaturCheckMessage = "" Then
                        ShorterUsedLicense.SignaturCheckMessage = "Redundant License. "
                    Else
                        ShorterUsedLicense.SignaturCheckMessage &= "Redundant License. "
                    End If
                    badLicences.Add(ShorterUsedLicense)
                    goodLicenses.RemoveAt(j)
                    i = i - 1
                End If
            Next
        Next

        ' After sorting and reversing, both lists come out in the reverse of
        ' SortByExpirationAndIdentifier's order.
        goodLicenses.SortByExpirationAndIdentifier()
        goodLicenses.Reverse()

        badLicences.SortByExpirationAndIdentifier()
        badLicences.Reverse()

        ' The constructor also runs the one-time settings upgrade and loads the known multimeter
        ' serials.
        Return New Licenses(goodLicenses, badLicences)
    End Function

    ''' <summary>
    ''' Every source file is checked for existence before any copying, so one missing file aborts
    ''' with nothing copied. A later signature failure, however, leaves the files already copied in
    ''' place.
    ''' </summary>
    Public Shared Sub CopyLicenseFileToLicensePath(ByVal originFilenames As List(Of String))
        For Each fi As String In originFilenames
            If Not File.Exists(fi) Then
                Throw New FileNotFoundException("File doesn't exist: " & fi)
            End If
        Next

        Dim licensePath As String = GetLicensePath()

        'Check any license files that their modulus is equal to the public key.
        'If not, it may be that someone just wrote a new license files with his own private key and public key (and thus modulus)
        Dim publicResources As Xml.XmlDocument = New Xml.XmlDocument
        publicResources.LoadXml(My.Resources.PubKey)
        For Each originFilename As String In originFilenames
            Try
                Dim xnodDoc As XmlDocument = New XmlDocument
                xnodDoc.Load(originFilename)

                If XmlDocumentSigning.VerifyXmlDocument(xnodDoc, publicResources) Then
                    ' The random name keeps existing license files from being overwritten.
                    ' File.Copy without overwrite would throw if the name already existed.
                    Dim targetFilename As String = IO.Path.Combine(licensePath, Path.GetRandomFileName & LicenseFileExtension)
                    File.Copy(originFilename, targetFilename)
                    ' Reinstalling a license the user deleted clears its IDs from the deleted
                    ' list, so the next Load treats it as good.
                    RemoveDeletedLicenseGUID(targetFilename)
                Else
                    Throw New XmlSignatureIsNotValidException("Signature of file is not valid: " & originFilename)
                End If
			Catch ex As XmlSignatureIsNotValidException
				' Signature failures keep their own exception type. All other errors are wrapped
				' with the source file and the target path.
				Throw New XmlSignatureIsNotValidException(ex.Message)
			Catch ex As Exception
				Throw New Exception("Error occoured while saving license file (" & originFilename & " to path :" & licensePath & "): " & ex.Message)
			End Try
		Next
	End Sub

	''' <summary>
	''' Runs the single file through the full Load pipeline. Deleted licenses land in the bad list
	''' there, so both lists are searched for IDs to remove. If this file were the setup file, it
	''' has already been renamed, so the nested CheckForSetupGeneratedFile exits at once.
	''' </summary>
	Private Shared Sub RemoveDeletedLicenseGUID(ByVal fileName As String)
		Dim li As New List(Of String)
		li.Add(fileName)
		Dim CheckedLicences As Licenses = Load(li)
		For Each abLic As AbstractLicense In CheckedLicences.BadLicenses
			If deletedLicenseGUIDs.Contains(abLic.InternalID) Then
				deletedLicenseGUIDs.Remove(abLic.InternalID)
			End If
		Next

		For Each abLic As AbstractLicense In CheckedLicences.GoodLicenses
			If deletedLicenseGUIDs.Contains(abLic.InternalID) Then
				deletedLicenseGUIDs.Remove(abLic.InternalID)
			End If
		Next

		SaveDeletedLicensesGUIDs()
	End Sub

	Private Sub DoSettingsUpdate()
		' My.Settings.Upgrade pulls values from the settings of a previous application version.
		' Saving the IsUpdated flag right away makes the upgrade run once per settings store.
		If Not My.Settings.IsUpdated Then
			My.Settings.Upgrade()
			My.Settings.IsUpdated = True
			My.Settings.Save()
		End If
	End Sub

	Private Sub LoadKnownMultiMeterSerials()
		' A stored list whose first element is not "V2" throws NotSupportedException, which makes
		' the constructor, and so Load, fail.
		_knownMultimeterSerials = DecryptSerialsOfVersion2(My.Settings.KnownMultimeters)
	End Sub

	Private Sub SaveKnownMultiMeterSerials()
		' The whole list is written each time, replacing the stored collection.
		My.Settings.KnownMultimeters = EncryptSerials(_knownMultimeterSerials)
		My.Settings.Save()
	End Sub

    Private Shared Sub SaveDeletedLicensesGUIDs()
        ' The stored collection is replaced with a fresh ArrayList copy of the shared list, so
        ' removals are persisted too.
        My.Settings.DeletedLicensesGUIDs = New Collections.ArrayList
        My.Settings.DeletedLicensesGUIDs.AddRange(deletedLicenseGUIDs)
        My.Settings.Save()
    End Sub

	''' <summary>
	''' Checks if the given file is the file LicenseInstalledBySetup.rdlicense written by the setup. If so, the file is moved
	''' to a new file with a random file name and an empty file with the original name is left behind.
	''' </summary>
	Private Shared Sub CheckForSetupGeneratedFile(ByRef fileName As String)
		' Example: a 2 KB ...\LicenseInstalledBySetup.rdlicense is moved to ...\<random>.rdlicense
		' and an empty file is recreated under the old name. Any exception is swallowed, so if the
		' move fails, fileName is unchanged and the caller reads the original file.
		If IO.Path.GetFileNameWithoutExtension(fileName) <> LicenseInstalledBySetupFileNameWithoutExtension Then
			Exit Sub
		End If

		Try
			If File.Exists(fileName) AndAlso My.Computer.FileSystem.GetFileInfo(fileName).Length > 10 Then
				Dim fileNewName As String = IO.Path.Combine(IO.Path.GetDirectoryName(fileName), IO.Path.GetRandomFileName & LicenseFileExtension)
				File.Move(fileName, fileNewName)
				Dim fs As FileStream = File.Create(fileName)
				fs.Close()
				fs.Dispose()
				fileName = fileNewName
				' Clears deleted marks so a license installed by setup counts as good even if the
				' user deleted it earlier.
				RemoveDeletedLicenseGUID(fileName)
			End If
		Catch ex As Exception
		End Try
	End Sub

#Region "Check licenses"
	''' <returns>LicenseValid = a valid software license was found for the multimeter
	''' LicenseExpired = a matching software license was found but it is expired
	''' LicenseValidButNotForCurrentMultiMeter = a software license for the version was found but not for the multimeter
	''' Otherwise the state of a new LicenseCheckResult is returned</returns>
	Public Function SoftwareLicenseIsAvailable(ByVal VersionNumber As Integer, ByVal CurrentMultiMeterSerial As String) As LicenseCheckResult
		' If no matching license is found, the returned state is whatever a new LicenseCheckResult
		' holds by default.
		Dim result As New LicenseCheckResult
		Dim IdentifierFound As Boolean = False
		Dim ExpiredLicenseFound As Boolean = False

		For Each lic As AbstractLicense In _goodLicenses
			' Only objects whose exact type is SoftwareLicense are considered, not subclasses.
			' Their Serial must parse as a number, which is compared with VersionNumber. Example:
			' Serial "3" matches version 3, while "3.5" never matches an integer version.
			If lic.GetType Is GetType(SoftwareLicense) AndAlso Not lic.Serial Is Nothing Then
				Dim buffer As String = lic.Serial
				Dim tmpVersionNumber As Double = 0.0
				If Double.TryParse(buffer, tmpVersionNumber) Then
					If CDbl(lic.Serial) = VersionNumber Then
						IdentifierFound = True
						' Without presence binding, the license's meter list must contain the
						' currently attached serial. With it, the list is matched against every
						' serial in _knownMultimeterSerials.
						If lic.GetType.IsSubclassOf(GetType(AbstractLicenseBasedOnMultimeter)) AndAlso
					  Not CType(lic, AbstractLicenseBasedOnMultimeter).NeedsPresenceBinding() Then
							Console.WriteLine(lic.Identifier & " don't needs presence binding! (Check SW)")
							If MultiMeterLicense.LicenseListContainsSerial(CType(lic, AbstractLicenseBasedOnMultimeter).AvailableForMultiMeter, CurrentMultiMeterSerial) Then
								If lic.IsNotExpired Then
									result.LicenseState = LicenseCheckResult.States.LicenseValid
									result.LicenseValid = True
                                    Console.WriteLine("SW License valid (Check SW)")
                                    Return result
								Else
									' An expired match does not stop the scan, so a later
									' unexpired match still returns LicenseValid.
									ExpiredLicenseFound = True
								End If
							End If
						Else
							Console.WriteLine(lic.Identifier & " needs presence binding! (Check SW)")
							If MultiMeterLicense.LicenseListContainsSerial(CType(lic, AbstractLicenseBasedOnMultimeter).AvailableForMultiMeter, _knownMultimeterSerials) Then
								If lic.IsNotExpired Then
									result.LicenseState = LicenseCheckResult.States.LicenseValid
									result.LicenseValid = True
                                    Console.WriteLine("SW License valid (Check SW)")
                                    Return result
								Else
									ExpiredLicenseFound = True
								End If
							End If
						End If
					End If
				End If
			End If
		Next

		' An expired match outranks a version-only match when neither produced a valid license.
		If ExpiredLicenseFound Then
			result.LicenseState = LicenseCheckResult.States.LicenseExpired
			result.LicenseValid = False
        ElseIf IdentifierFound Then
            result.LicenseState = LicenseCheckResult.States.LicenseValidButNotForCurrentMultiMeter
			result.LicenseValid = False
        End If

        Console.WriteLine("SW License not valid (Check SW)")
        Return result

    End Function

    ''' <param name="CurrentMultiMeterSerial">Serial of the attached Multimeter for which the available license on should be verified.</param>
    ''' <returns>LicenseInvalid = no matching multimeter license was found
    ''' LicenseExpired = a matching multimeter license was found but it is expired
    ''' LicenseValidButNotForCurrentMultiMeter = a multimeter license was found but not for the current multimeter
    ''' Otherwise the result of the first valid multimeter license</returns>
    Public Function MultiMeterLicenseIsAvailable(ByVal CurrentMultiMeterSerial As String) As LicenseCheckResult
        Dim result As New LicenseCheckResult
        Dim IdentifierFound As Boolean = False

        Dim singleMultiMeterLicExpired As Boolean = False   'If at least one multimeter license is expired, it must be set to true

        For Each lic As AbstractLicense In _goodLicenses
            ' Only the exact types MultiMeterLicense and SuperWildCardMultiMeterLicense are
            ' checked. Both branches differ only in their log text. The first valid result from
            ' CheckLicense is returned unchanged.
            If lic.GetType Is GetType(MultiMeterLicense) Then
                Console.WriteLine(lic.Identifier & " MultiMeter License - no wildcard! (Check MM)")
                result = lic.CheckLicense(CurrentMultiMeterSerial, Nothing, 0, "")
                If result.LicenseValid Then
                    Return result
                ElseIf result.LicenseState = LicenseCheckResult.States.LicenseExpired Or result.LicenseState = LicenseCheckResult.States.LicenseExpired Then
                    singleMultiMeterLicExpired = True
                End If
                If result.LicenseState = LicenseCheckResult.States.LicenseValidButNotForCurrentMultiMeter Then
                    IdentifierFound = True
                End If
            ElseIf lic.GetType Is GetType(SuperWildCardMultiMeterLicense) Then
                Console.WriteLine(lic.Identifier & " MultiMeter License - Wildcard! (Check MM)")
                result = lic.CheckLicense(CurrentMultiMeterSerial, Nothing, 0, "")
                If result.LicenseValid Then
                    Return result
                ElseIf result.LicenseState = LicenseCheckResult.States.LicenseExpired Or result.LicenseState = LicenseCheckResult.States.LicenseExpired Then
                    singleMultiMeterLicExpired = True
                End If
                If result.LicenseState = LicenseCheckResult.States.LicenseValidButNotForCurrentMultiMeter Then
                    IdentifierFound = True
                End If
            End If
        Next

        ' Priority when nothing is valid: expired, then valid-but-not-for-this-meter, then
        ' LicenseInvalid. Fresh result objects are returned, not the last license's result.
        If singleMultiMeterLicExpired Then
            Dim result2 As New LicenseCheckResult
            result2.LicenseState = LicenseCheckResult.States.LicenseExpired
            result2.LicenseValid = False
            Return result2
        ElseIf IdentifierFound Then
            Dim result2 As New LicenseCheckResult
            result2.LicenseState = LicenseCheckResult.States.LicenseValidButNotForCurrentMultiMeter
            result2.LicenseValid = False
            Return result2
        End If
        Dim result3 As New LicenseCheckResult
        result3.LicenseState = LicenseCheckResult.States.LicenseInvalid
        result3.LicenseValid = False
        Return result3
    End Function
#End Region

#Region "Encryption"
    Private Function EncryptSerials(ByVal serials As List(Of String)) As Specialized.StringCollection
        Dim encryptedSerialsStringBuilder As Text.StringBuilder
        Dim encryptedSerialStrings As New Specialized.StringCollection


        ' DecryptSerialsOfVersion2 requires this tag at index 0.
        encryptedSerialStrings.Add("V2") 'That's to identify the used encryption-version
        For Each singleSerial As String In serials
            ' Null or blank serials are dropped. Example: ["AB12", " "] becomes ["V2", "NO67"].
            If Not singleSerial Is Nothing AndAlso Not singleSerial.Trim = "" Then
                encryptedSerialsStringBuilder = New Text.StringBuilder
                encryptedSerialsStringBuilder.Append(singleSerial)
                Rot13(encryptedSerialsStringBuilder)
                encryptedSerialStrings.Add(encryptedSerialsStringBuilder.ToString)
            End If
        Next

        Return encryptedSerialStrings
    End Function

    Private Function DecryptSerialsOfVersion2(ByVal encryptedSerials As Specialized.StringCollection) As List(Of String)
        If encryptedSerials Is Nothing Then Return New List(Of String)
        If encryptedSerials.Count = 0 Then Return New List(Of String)

        ' Empty or null input yields an empty list, while an unknown tag throws.
        If encryptedSerials(0) <> "V2" Then Throw New NotSupportedException("This version of encrypted serials is not supported: " & encryptedSerials(0))

        Dim result As New List(Of String)
        Dim sb As Text.StringBuilder
        ' Starts at 1 to skip the tag. Rot13 is its own inverse, so the encoding routine also
        ' decodes.
        For i As Integer = 1 To encryptedSerials.Count - 1
            sb = New Text.StringBuilder(encryptedSerials(i))
            Rot13(sb)
            result.Add(sb.ToString)
        Next

        Return result
    End Function

    Private Function DecryptSerialsOfVersion1(ByVal EncryptedSerials As String) As List(Of String)
        Dim temp As New Text.StringBuilder(EncryptedSerials)
        Dim buffer As Text.StringBuilder = New Text.StringBuilder
        Dim result As New List(Of String)
        Dim tmpchar As Char

        Rot13(temp)

        ' After decoding, the first three characters are skipped and the rest is split on "|".
        ' Text after the last "|" is dropped. Example: "xyzAB|CD|" gives ["AB","CD"], and
        ' "xyzAB|CD" gives ["AB"].
        If temp.Length < 3 Then Return result
        For i As Integer = 3 To temp.Length - 1
            tmpchar = temp.Chars(i)
            If tmpchar <> "|" Then
                buffer.Append(tmpchar)
            Else
                result.Add(buffer.ToString)
                buffer = New System.Text.StringBuilder
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Rotates letters by 13 within their case and digits by 5 (0↔5 … 4↔9), leaving other
    ''' characters as they are. Example: "N" becomes "A" and "7" becomes "2". Applying it twice
    ''' restores the input.
    ''' </summary>
    Private Sub Rot13(ByRef input As System.Text.StringBuilder)
		Dim tmpchar As Char
		For i As Integer = 0 To input.Length - 1
			tmpchar = input.Chars(i)
			'upper case values 
			If tmpchar >= "A" And tmpchar <= "M" Then
				input.Chars(i) = Chr(Asc(tmpchar) + 13)
			ElseIf tmpchar > "M" And tmpchar <= "Z" Then
				input.Chars(i) = Chr(Asc(tmpchar) - 13)
				'Lower case values 
			ElseIf tmpchar >= "a" And tmpchar <= "m" Then
				input.Chars(i) = Chr(Asc(tmpchar) + 13)
			ElseIf tmpchar > "m" And tmpchar <= "z" Then
				input.Chars(i) = Chr(Asc(tmpchar) - 13)
				'Numbers 
			ElseIf tmpchar >= "0" And tmpchar <= "4" Then
				input.Chars(i) = Chr(Asc(tmpchar) + 5)
			ElseIf tmpchar > "4" And tmpchar <= "9" Then
				input.Chars(i) = Chr(Asc(tmpchar) - 5)
			End If
		Next
	End Sub
#End Region

	Private disposedValue As Boolean = False		' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' Disposing persists both the shared deleted IDs and the known serials, then drops the
		' license lists. GoodLicenses and BadLicenses throw afterwards because the wrapped lists
		' are Nothing.
		If Not disposedValue Then
			If disposing Then
				SaveDeletedLicensesGUIDs()
				SaveKnownMultiMeterSerials()
				_goodLicenses = Nothing
				_badLicenses = Nothing
			End If
		End If
		' The flag is set even when disposing is False, so a later Dispose(True) will not save.
		Me.disposedValue = True
	End Sub

#Region "IDisposable Support"
	' This Sub added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
