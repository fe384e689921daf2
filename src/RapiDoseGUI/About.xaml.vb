' Builds the About window's content: assembly versions, details of the currently connected meter,
' serials the license has seen before, and an update link. The constructor fills each panel in a
' fixed order. Each builder clears its panel but keeps its XAML heading, adds one TextBlock per
' line, and copies every line into _text, which Ctrl+C places on the clipboard. BuildUpdateLink
' uses the serial list returned by BuildPreviousConnectedMultimeterInfo, so it has to run after
' that method.
Imports System.Reflection
Imports RapiDoseFoundation
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports RapiDoseGUI.HelperClasses
Imports MultiMeterConnector
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports Licensing

Partial Public Class About
    ''' <summary>
    ''' This stays Nothing unless the engine passed in is exactly a MultiMeterEngine; when it is
    ''' Nothing, BuildConnectedMultimeterInfo leaves its panel as designed.
    ''' </summary>
    Private ReadOnly _engine As MultiMeterEngine
    Private ReadOnly _license As Licenses
    ''' <summary>
    ''' Plain-text copy of every info line, added in build order with a "---heading---" line before
    ''' each section, for the Ctrl+C handler.
    ''' </summary>
    Private ReadOnly _text As New System.Text.StringBuilder

    Private Sub HandleRequestNavigate(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Only an exact Hyperlink sender is accepted, because the next line reads NavigateUri
        ' through late binding on an Object.
        If Not sender.GetType() Is GetType(Hyperlink) Then
            Exit Sub
        End If
        
        Dim navigateUri As String = sender.NavigateUri.ToString()

        Dim pro As New ProcessStartInfo(navigateUri)
        System.Diagnostics.Process.Start(pro)
        ' Marks the event handled so it does not bubble further once the link has been opened.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Collects versions in this order: this GUI assembly, the admin assembly, then the
    ''' foundation's own lists. The ByRef argument receives the GUI assembly. Dictionary.Add throws
    ''' on a repeated name, so keys must be unique across all four sources.
    ''' </summary>
    Public Shared Function GetVersionInfo(ByRef gui As Assembly) As Dictionary(Of String, VersionInfo)
        Dim versionInfos As New Dictionary(Of String, VersionInfo)

        Dim asm = System.Reflection.Assembly.GetAssembly(GetType(About))
        ' Each entry pairs the file's version resource with the assembly version; the caller shows
        ' the first and uses the second as a tooltip.
        versionInfos.Add(asm.GetName.Name, New VersionInfo(FileVersionInfo.GetVersionInfo(asm.Location), asm.GetName.Version))

        gui = asm

        asm = Assembly.GetAssembly(GetType(RapiDoseAdmin.Startup))
        versionInfos.Add(asm.GetName.Name, New VersionInfo(FileVersionInfo.GetVersionInfo(asm.Location), asm.GetName.Version))

        For Each kvp In RapiDoseFoundation.Version.GetVersionInfos
            versionInfos.Add(kvp.Key, kvp.Value)
        Next

        For Each kvp In RapiDoseFoundation.Version.GetMultiMeterVersionInfos
            versionInfos.Add(kvp.Key, kvp.Value)
        Next

        Return versionInfos
    End Function

    Public Sub New(ByVal measurementEngine As IRapiDoseEngine, ByVal license As Licenses)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' The check is an exact type match, not an inheritance check, so subclasses of
        ' MultiMeterEngine are not used here.
        If measurementEngine IsNot Nothing AndAlso measurementEngine.GetType Is GetType(MultiMeterEngine) Then
            _engine = CType(measurementEngine, MultiMeterEngine)
        End If

        _license = license

        ' The order of these calls sets the section order in _text and therefore in the clipboard
        ' copy.
        BuildApplicationInfo()
        BuildConnectedMultimeterInfo()
        Dim previousConnectedMultimeterSerials As IEnumerable(Of String) = BuildPreviousConnectedMultimeterInfo()
        BuildUpdateLink(previousConnectedMultimeterSerials)
    End Sub

    Private Sub BuildUpdateLink(ByVal serials As IEnumerable(Of String))
        Dim builder As New RapiDoseGUI.HelperClasses.TalbeliaUpdater.UrlBuilder("rapidoseGUI")
        ' With no known serials, the Integer 0 is converted to the string "0" and passed to the
        ' URL builder.
        Dim serial As String = If(serials.Count > 0, serials.First, 0)
        Dim url As Uri = builder.BuildUrl(serial, _license.Licensee.CustomerID)
        HyperLinkUpdate.NavigateUri = url
    End Sub

    Private Function BuildPreviousConnectedMultimeterInfo() As IEnumerable(Of String)
        Dim list As New List(Of String)

        If _license IsNot Nothing AndAlso _license.KnownMultiMeterSerials IsNot Nothing AndAlso _
            _license.KnownMultiMeterSerials.Count > 0 Then

            ' The heading element is taken before Clear so it can be put back as the first child;
            ' the other XAML children are dropped.
            Dim heading As TextBlock = StackPanelInfoUSBuptonow_Heading
            StackPanelInfoUSBuptonow.Children.Clear()
            StackPanelInfoUSBuptonow.Children.Add(heading)
            _text.AppendLine("---" & heading.Text & "---")

            Dim info As TextBlock
            For Each serial As String In _license.KnownMultiMeterSerials
                ' Serials are trimmed for the update URL but shown untrimmed in the panel.
                list.Add(serial.Trim)
                info = New TextBlock
                info.Text = "Serial " & serial
                _text.AppendLine(info.Text)
                StackPanelInfoUSBuptonow.Children.Add(info)
            Next
        End If

        Return New ReadOnlyCollection(Of String)(list)
    End Function

    Private Sub BuildConnectedMultimeterInfo()
        ' If any link from engine down to Detector is missing, the section is skipped and nothing
        ' is added to _text.
        If _engine Is Nothing OrElse _
            _engine.MultiMeter Is Nothing OrElse _
            _engine.MultiMeter.Configuration Is Nothing OrElse _
            _engine.MultiMeter.Configuration.Detector Is Nothing Then

            Exit Sub
        End If

        Dim info As TextBlock

        Dim heading As TextBlock = StackPanelInfoUSB_Heading
        StackPanelInfoUSB.Children.Clear()
        StackPanelInfoUSB.Children.Add(heading)
        _text.AppendLine("---" & heading.Text & "---")

        Dim config As MultiMeterConnector.Configuration = _engine.MultiMeter.Configuration

        info = New TextBlock
        info.Text = "Firmware Version " & config.Detector.FirmwareMajorVersion & "." & config.Detector.FirmwareMinorVersion
        _text.AppendLine(info.Text)
        StackPanelInfoUSB.Children.Add(info)

        info = New TextBlock
        info.Text = "Serial " & config.Detector.Serial
        _text.AppendLine(info.Text)
        StackPanelInfoUSB.Children.Add(info)

        info = New TextBlock
        info.Text = "Firmware CRC " & config.Detector.FirmwareCRC
        _text.AppendLine(info.Text)
        StackPanelInfoUSB.Children.Add(info)

        info = New TextBlock
        ' Date.MinValue is treated as no calibration recorded.
        If config.Detector.CalibrationDate = Date.MinValue Then
            info.Text = "Calibration Date n.a."
        Else
            ' Concatenating a Date formats it with the current culture.
            info.Text = "Calibration Date " & config.Detector.CalibrationDate
        End If
        _text.AppendLine(info.Text)
        StackPanelInfoUSB.Children.Add(info)

        info = New TextBlock
        info.Text = "Calibration CRC " & config.Detector.CalibrationCRC
        _text.AppendLine(info.Text)
        StackPanelInfoUSB.Children.Add(info)

        info = New TextBlock
        info.Text = "Driver Version " & config.Detector.UsbDriverVersion & " / " & config.Detector.UsbDllVersion
        _text.AppendLine(info.Text)
        StackPanelInfoUSB.Children.Add(info)

        info = New TextBlock
        info.Text = "Configuration ID " & config.Detector.ConfigID
        _text.AppendLine(info.Text)
        StackPanelInfoUSB.Children.Add(info)

    End Sub


    Private Sub BuildApplicationInfo()
        Dim gui As Assembly = Nothing

        RunYear.Text = My.Application.Info.Copyright
        Dim heading As TextBlock = StackPanelInfoApplication_Heading
        ' The link element is saved before Clear so it can be appended after all the version
        ' lines.
        Dim link As TextBlock = StackPanelInfoApplication_Link
        StackPanelInfoApplication.Children.Clear()
        StackPanelInfoApplication.Children.Add(heading)
        _text.AppendLine("---" & heading.Text & "---")

        For Each kvp In GetVersionInfo(gui)
            Dim info As New TextBlock
            info.Text = String.Format("{0}: {1}.{2}.{3}.{4}", _
                                      kvp.Key.Trim, _
                                      kvp.Value.FileInfo.FileMajorPart, _
                                      kvp.Value.FileInfo.FileMinorPart, _
                                      kvp.Value.FileInfo.FileBuildPart, _
                                      kvp.Value.FileInfo.FilePrivatePart)
            info.ToolTip = "Build Version: " + kvp.Value.BuildVersion.ToString
            StackPanelInfoApplication.Children.Add(info)
            _text.AppendLine(info.Text)
        Next

        StackPanelInfoApplication.Children.Add(link)
    End Sub

    Private Sub AboutPreviewKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyUp
        ' Modifiers must equal Control alone, so Ctrl+Shift+C does not copy.
        If System.Windows.Input.Keyboard.Modifiers = System.Windows.Input.ModifierKeys.Control And e.Key = System.Windows.Input.Key.C Then
            Clipboard.SetText(_text.ToString)
            e.Handled = True
        End If
    End Sub

    Private Sub ImageInfoMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ImageInfo.MouseDown
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            ' DragMove is only allowed while the left button is down; it lets the user drag the
            ' window by the image.
            Me.DragMove()
        End If
    End Sub

End Class
