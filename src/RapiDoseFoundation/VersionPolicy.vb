Imports System.Reflection

''' <summary>
''' Pairs the file version read from the file on disk with the assembly's own version number, since
''' the two can differ.
''' </summary>
Public Class VersionInfo
    Public FileInfo As FileVersionInfo
    Public BuildVersion As System.Version

    Public Sub New(ByVal fileInfo As FileVersionInfo, ByVal buildVersion As System.Version)
        Me.FileInfo = fileInfo
        Me.BuildVersion = buildVersion
    End Sub

End Class
''' <summary>
''' Get the version infos. When a new assembly with its own version number is added, it should be added in this class.
''' </summary>
Public Class Version


    ''' <summary>
    ''' Reads out all versions and returns a dictionary
    ''' </summary>
    Public Shared Function GetVersionInfos() As Dictionary(Of String, VersionInfo)
        Dim assy As Assembly
        Dim returnVal As New Dictionary(Of String, VersionInfo)

        assy = Assembly.GetAssembly(GetType(EngineConnector))
        ' Keys are assembly simple names, so Add throws if two of these types ever live in the
        ' same assembly.
        returnVal.Add(assy.GetName.Name, New VersionInfo(FileVersionInfo.GetVersionInfo(assy.Location), assy.GetName.Version))

        assy = Assembly.GetAssembly(GetType(MultiMeterConnector.MultiMeter))
        returnVal.Add(assy.GetName.Name, New VersionInfo(FileVersionInfo.GetVersionInfo(assy.Location), assy.GetName.Version))

        assy = Assembly.GetAssembly(GetType(Licensing.LicenseFactory))
        returnVal.Add(assy.GetName.Name, New VersionInfo(FileVersionInfo.GetVersionInfo(assy.Location), assy.GetName.Version))

        Return returnVal
    End Function
    ''' <summary>
    ''' Get version of MagicMax.Net.dll
    ''' </summary>
    Public Shared Function GetMultiMeterVersionInfos() As Dictionary(Of String, VersionInfo)
        Dim assy As Assembly
        Dim returnVal As New Dictionary(Of String, VersionInfo)

        ' The driver assembly comes from what MultiMeter exposes rather than from a type lookup,
        ' so it reflects whichever driver it actually loaded.
        assy = MultiMeterConnector.MultiMeter.CyriVanDllAssembly
        returnVal.Add(assy.GetName.Name, New VersionInfo(FileVersionInfo.GetVersionInfo(assy.Location), assy.GetName.Version))

        Return returnVal
    End Function
End Class
