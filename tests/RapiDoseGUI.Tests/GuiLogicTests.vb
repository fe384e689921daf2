Imports System.IO
Imports System.Xml.Serialization
Imports RapiDoseGUI.HelperClasses.TalbeliaUpdater
Imports Xunit

''' <summary>
''' The GUI's logic that runs without WPF: command line, update link and the keyed settings.
''' </summary>
Public Class GuiLogicTests

    <Fact>
    Public Sub CommandLineNamesTheSessionToOpen()
        ' A real file is used because a bare argument is accepted only if it exists, so the same
        ' name with ".missing" gives "".
        Dim file As String = Path.GetTempFileName()
        Assert.Equal(file, ArgsHandler.GetInstance({file}).FileNameToOpen)
        Assert.Equal("", ArgsHandler.GetInstance({file & ".missing"}).FileNameToOpen)
        ' After -open the next argument is taken as it is, without checking that the file exists;
        ' the preceding -x does not interfere, and -open with nothing after it gives "".
        Assert.Equal("b.x", ArgsHandler.GetInstance({"-x", "-open", "b.x"}).FileNameToOpen)
        Assert.Equal("", ArgsHandler.GetInstance({"-x", "-open"}).FileNameToOpen)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub UpdateLinkCarriesEncryptedSerialAndCustomer()
        Dim builder As New UrlBuilder("app")
        ' The serial and the customer number do not appear in the query as given; only encoded
        ' values are sent.
        Assert.Equal("https://updates.example/download.asp?name=app&nb=Ki&s=OQ*", builder.BuildUrl("5a*", "12").ToString)
        ' Without a customer argument, the link equals one built with "99999".
        Assert.Equal(builder.BuildUrl("5a*", "99999"), builder.BuildUrl("5a*"))
        ' An empty program name makes the constructor throw ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() New UrlBuilder(""))
    End Sub

    <Fact>
    Public Sub SettingsKeepTheirValueTypesAndRejectUnknownKeys()
        Dim settings As New ApplicationSettings()
        ' Each setting is keyed by its name, and each holds a value of a different type.
        settings.Add(New SingleSetting("Measure_SampleRate", 100))
        settings.Add(New SingleSetting("Program_AutoSave", True))
        settings.Add(New SingleSetting("Measure_TimeBase", "Second"))
        Dim changed As String = Nothing
        ' Changing Value raises PropertyChanged with the property name "Value".
        AddHandler settings("Measure_TimeBase").PropertyChanged, Sub(s, e) changed = e.PropertyName
        settings("Measure_TimeBase").Value = "Hour"
        Assert.Equal("Value", changed)
        ' An unknown key throws KeyNotFoundException instead of returning Nothing.
        Assert.Throws(Of KeyNotFoundException)(Function() settings("Missing"))

        ' The XML round trip must give each value back with its type: 100 as Integer, True as
        ' Boolean, and the changed "Hour" as String.
        Dim serializer As New XmlSerializer(GetType(ApplicationSettings))
        Dim text As New StringWriter()
        serializer.Serialize(text, settings)
        Dim loaded = CType(serializer.Deserialize(New StringReader(text.ToString)), ApplicationSettings)
        Assert.True(loaded.ContainsKey("Program_AutoSave"))
        Assert.Equal(100, loaded("Measure_SampleRate").Value)
        Assert.Equal(True, loaded("Program_AutoSave").Value)
        Assert.Equal("Hour", loaded("Measure_TimeBase").Value)
    End Sub
End Class
