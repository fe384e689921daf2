Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")>  _
    Friend Class ItemVeryShortLabels
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RapiDoseFoundation.ItemVeryShortLabels", GetType(ItemVeryShortLabels).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseDose() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseDoseRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseRateWave() As String
            Get
                Return ResourceManager.GetString("ExternalDoseRateWave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Filtration() As String
            Get
                Return ResourceManager.GetString("Filtration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseDoseRate", resourceCulture)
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
        
        Friend Shared ReadOnly Property PulseDuration() As String
            Get
                Return ResourceManager.GetString("PulseDuration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseIsTypical() As String
            Get
                Return ResourceManager.GetString("PulseIsTypical", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
