' Strongly typed access to the part's resources (Resources.resx, embedded as Licensing.Resources).
Namespace My.Resources

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Licensing.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The public key (RSAKeyValue XML) that licence signatures are checked against.
        ''' </summary>
        Friend ReadOnly Property PubKey() As String
            Get
                Return ResourceManager.GetString("PubKey")
            End Get
        End Property
    End Module
End Namespace
