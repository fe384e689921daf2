Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Friend Class GraphColorsByBaseUnit

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RapiDoseFoundation.GraphColorsByBaseUnit", GetType(GraphColorsByBaseUnit).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Ampere() As String
            Get
                Return ResourceManager.GetString("Ampere", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Candela() As String
            Get
                Return ResourceManager.GetString("Candela", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Count() As String
            Get
                Return ResourceManager.GetString("Count", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Gray() As String
            Get
                Return ResourceManager.GetString("Gray", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Hertz() As String
            Get
                Return ResourceManager.GetString("Hertz", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Meter() As String
            Get
                Return ResourceManager.GetString("Meter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ScopeVolt() As String
            Get
                Return ResourceManager.GetString("ScopeVolt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Second() As String
            Get
                Return ResourceManager.GetString("Second", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Volt() As String
            Get
                Return ResourceManager.GetString("Volt", resourceCulture)
            End Get
        End Property
    End Class

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class GraphColorsByItemType

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RapiDoseFoundation.GraphColorsByItemType", GetType(GraphColorsByItemType).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property ExternalDoseRateWave() As String
            Get
                Return ResourceManager.GetString("ExternalDoseRateWave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExternalkVWave() As String
            Get
                Return ResourceManager.GetString("ExternalkVWave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InternalDoseChannelDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelDoseRate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InternalDoseRateWave() As String
            Get
                Return ResourceManager.GetString("InternalDoseRateWave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InternalkVWave() As String
            Get
                Return ResourceManager.GetString("InternalkVWave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property kVp() As String
            Get
                Return ResourceManager.GetString("kVp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PulseDuration() As String
            Get
                Return ResourceManager.GetString("PulseDuration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PulseSection() As String
            Get
                Return ResourceManager.GetString("PulseSection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ScopeWave() As String
            Get
                Return ResourceManager.GetString("ScopeWave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TimeTrigger() As String
            Get
                Return ResourceManager.GetString("TimeTrigger", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
