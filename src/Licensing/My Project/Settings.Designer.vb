' The part's user settings (Settings.settings): the licence folder, the deleted licences, the known
' meters and the upgrade flag. Stored by the LocalFileSettingsProvider in user.config.
Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property PathToLicenseFile() As String
            Get
                Return CType(Me("PathToLicenseFile"), String)
            End Get
            Set(ByVal value As String)
                Me("PathToLicenseFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property DeletedLicensesGUIDs() As Global.System.Collections.ArrayList
            Get
                Return CType(Me("DeletedLicensesGUIDs"), Global.System.Collections.ArrayList)
            End Get
            Set(ByVal value As Global.System.Collections.ArrayList)
                Me("DeletedLicensesGUIDs") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property KnownMultimeters() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("KnownMultimeters"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set(ByVal value As Global.System.Collections.Specialized.StringCollection)
                Me("KnownMultimeters") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property IsUpdated() As Boolean
            Get
                Return CType(Me("IsUpdated"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("IsUpdated") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Licensing.My.MySettings
            Get
                Return Global.Licensing.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
