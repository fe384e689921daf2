'------------------------------------------------------------------------------
' Strongly typed access to My/Resources.resx (placeholder art and sound in Resources/).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("RapiDoseGUI.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property MagnifierCursor() As Byte()
            Get
                Return CType(ResourceManager.GetObject("MagnifierCursor", resourceCulture), Byte())
            End Get
        End Property

        Friend ReadOnly Property BongCenter() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("BongCenter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BongLeft() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("BongLeft", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BongRight() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("BongRight", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
