Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ApplicationSettings() As Global.RapiDoseGUI.ApplicationSettings
            Get
                Return CType(Me("ApplicationSettings"), Global.RapiDoseGUI.ApplicationSettings)
            End Get
            Set
                Me("ApplicationSettings") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ProgramSettings_StartupModeMaximized() As Boolean
            Get
                Return CType(Me("ProgramSettings_StartupModeMaximized"), Boolean)
            End Get
            Set
                Me("ProgramSettings_StartupModeMaximized") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property ProgramSettings_StartupHeight() As Double
            Get
                Return CType(Me("ProgramSettings_StartupHeight"), Double)
            End Get
            Set
                Me("ProgramSettings_StartupHeight") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property ProgramSettings_StartupWidth() As Double
            Get
                Return CType(Me("ProgramSettings_StartupWidth"), Double)
            End Get
            Set
                Me("ProgramSettings_StartupWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property ProgramSettings_StartupLeft() As Double
            Get
                Return CType(Me("ProgramSettings_StartupLeft"), Double)
            End Get
            Set
                Me("ProgramSettings_StartupLeft") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property ProgramSettings_StartupTop() As Double
            Get
                Return CType(Me("ProgramSettings_StartupTop"), Double)
            End Get
            Set
                Me("ProgramSettings_StartupTop") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("RapiDoseGUI\AutoSave")>  _
        Public Property ProgramSettings_PathAutoSave() As String
            Get
                Return CType(Me("ProgramSettings_PathAutoSave"), String)
            End Get
            Set
                Me("ProgramSettings_PathAutoSave") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute(".rdsession")>  _
        Public Property ProgramSettings_ExtensionSession() As String
            Get
                Return CType(Me("ProgramSettings_ExtensionSession"), String)
            End Get
            Set
                Me("ProgramSettings_ExtensionSession") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute(".xml")>  _
        Public Property ProgramSettings_ExtensionProfile() As String
            Get
                Return CType(Me("ProgramSettings_ExtensionProfile"), String)
            End Get
            Set
                Me("ProgramSettings_ExtensionProfile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ProgramSettings_SavePath() As String
            Get
                Return CType(Me("ProgramSettings_SavePath"), String)
            End Get
            Set
                Me("ProgramSettings_SavePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ProgramSettings_Setup_DeletedLicensesGuid() As Global.System.Collections.ArrayList
            Get
                Return CType(Me("ProgramSettings_Setup_DeletedLicensesGuid"), Global.System.Collections.ArrayList)
            End Get
            Set
                Me("ProgramSettings_Setup_DeletedLicensesGuid") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LicenseSettings_KnownSerials() As String
            Get
                Return CType(Me("LicenseSettings_KnownSerials"), String)
            End Get
            Set
                Me("LicenseSettings_KnownSerials") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property UserSetData_kV() As String
            Get
                Return CType(Me("UserSetData_kV"), String)
            End Get
            Set
                Me("UserSetData_kV") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property UserSetData_mA() As String
            Get
                Return CType(Me("UserSetData_mA"), String)
            End Get
            Set
                Me("UserSetData_mA") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property UserSetData_mAs() As String
            Get
                Return CType(Me("UserSetData_mAs"), String)
            End Get
            Set
                Me("UserSetData_mAs") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property UserSetData_Time() As String
            Get
                Return CType(Me("UserSetData_Time"), String)
            End Get
            Set
                Me("UserSetData_Time") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property UserSetData_SSD() As String
            Get
                Return CType(Me("UserSetData_SSD"), String)
            End Get
            Set
                Me("UserSetData_SSD") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property UserSetData_Location() As String
            Get
                Return CType(Me("UserSetData_Location"), String)
            End Get
            Set
                Me("UserSetData_Location") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property UserSetData_Comment() As String
            Get
                Return CType(Me("UserSetData_Comment"), String)
            End Get
            Set
                Me("UserSetData_Comment") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property MeasurementExport_ExportAll() As Boolean
            Get
                Return CType(Me("MeasurementExport_ExportAll"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ExportAll") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_ExportSelected() As Boolean
            Get
                Return CType(Me("MeasurementExport_ExportSelected"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ExportSelected") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property MeasurementExport_ExportData() As Boolean
            Get
                Return CType(Me("MeasurementExport_ExportData"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ExportData") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property MeasurementExport_ExportHeader() As Boolean
            Get
                Return CType(Me("MeasurementExport_ExportHeader"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ExportHeader") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_ExportWave() As Boolean
            Get
                Return CType(Me("MeasurementExport_ExportWave"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ExportWave") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property MeasurementExport_ExportFormatCurrent() As Boolean
            Get
                Return CType(Me("MeasurementExport_ExportFormatCurrent"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ExportFormatCurrent") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_ExportFormatEng() As Boolean
            Get
                Return CType(Me("MeasurementExport_ExportFormatEng"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ExportFormatEng") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_ItemsAll() As Boolean
            Get
                Return CType(Me("MeasurementExport_ItemsAll"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ItemsAll") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_ItemsView() As Boolean
            Get
                Return CType(Me("MeasurementExport_ItemsView"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ItemsView") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property MeasurementExport_ItemsCurrent() As Boolean
            Get
                Return CType(Me("MeasurementExport_ItemsCurrent"), Boolean)
            End Get
            Set
                Me("MeasurementExport_ItemsCurrent") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property MeasurementExport_FormatScaleNone() As Boolean
            Get
                Return CType(Me("MeasurementExport_FormatScaleNone"), Boolean)
            End Get
            Set
                Me("MeasurementExport_FormatScaleNone") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_FormatScaleKilo() As Boolean
            Get
                Return CType(Me("MeasurementExport_FormatScaleKilo"), Boolean)
            End Get
            Set
                Me("MeasurementExport_FormatScaleKilo") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_FormatScaleMilli() As Boolean
            Get
                Return CType(Me("MeasurementExport_FormatScaleMilli"), Boolean)
            End Get
            Set
                Me("MeasurementExport_FormatScaleMilli") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_FormatScaleMicro() As Boolean
            Get
                Return CType(Me("MeasurementExport_FormatScaleMicro"), Boolean)
            End Get
            Set
                Me("MeasurementExport_FormatScaleMicro") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property MeasurementExport_FormatTimeSecond() As Boolean
            Get
                Return CType(Me("MeasurementExport_FormatTimeSecond"), Boolean)
            End Get
            Set
                Me("MeasurementExport_FormatTimeSecond") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_FormatTimeMillisecond() As Boolean
            Get
                Return CType(Me("MeasurementExport_FormatTimeMillisecond"), Boolean)
            End Get
            Set
                Me("MeasurementExport_FormatTimeMillisecond") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_FormatTimeHour() As Boolean
            Get
                Return CType(Me("MeasurementExport_FormatTimeHour"), Boolean)
            End Get
            Set
                Me("MeasurementExport_FormatTimeHour") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property MeasurementExport_FormatUnitGray() As Boolean
            Get
                Return CType(Me("MeasurementExport_FormatUnitGray"), Boolean)
            End Get
            Set
                Me("MeasurementExport_FormatUnitGray") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MeasurementExport_FormatUnitRoentgen() As Boolean
            Get
                Return CType(Me("MeasurementExport_FormatUnitRoentgen"), Boolean)
            End Get
            Set
                Me("MeasurementExport_FormatUnitRoentgen") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Public ReadOnly Property Settings() As My.MySettings
            Get
                Return My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
