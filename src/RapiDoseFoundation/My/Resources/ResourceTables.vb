' Resource tables the code reads by key only (graph fill colours, state texts): each class hands
' out the ResourceManager of its .resx, like the generated designers beside it.

Namespace My.Resources

    ''' <summary>
    ''' Builds the ResourceManager for the graph fill colour table only on the first read of
    ''' ResourceManager. Every later read returns the same instance.
    ''' </summary>
    Friend Class GraphFillColorsByBaseUnit

        ''' <summary>
        ''' Stays Nothing until ResourceManager is first read. After that it is shared by all
        ''' callers for the rest of the run.
        ''' </summary>
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    ' The base name must match the embedded resource name of the .resx, and
                    ' lookups search this class's assembly. If the name does not match, the
                    ' constructor still succeeds, and the failure
                    ' (MissingManifestResourceException) only shows up on the first GetString or
                    ' GetObject call.
                    resourceMan = New Global.System.Resources.ResourceManager("RapiDoseFoundation.GraphFillColorsByBaseUnit", GetType(GraphFillColorsByBaseUnit).Assembly)
                End If
                Return resourceMan
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Follows the same lazy pattern as the base-unit colour table, but keyed by item type.
    ''' </summary>
    Friend Class GraphFillColorsByItemType

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("RapiDoseFoundation.GraphFillColorsByItemType", GetType(GraphFillColorsByItemType).Assembly)
                End If
                Return resourceMan
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Uses the same lazy pattern for the state texts. The online states and the error levels below
    ''' each have their own table and their own cached manager.
    ''' </summary>
    Friend Class ResourcesStates

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("RapiDoseFoundation.ResourcesStates", GetType(ResourcesStates).Assembly)
                End If
                Return resourceMan
            End Get
        End Property
    End Class

    Friend Class ResourcesOnlineStates

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("RapiDoseFoundation.ResourcesOnlineStates", GetType(ResourcesOnlineStates).Assembly)
                End If
                Return resourceMan
            End Get
        End Property
    End Class

    Friend Class ResourcesErrorLevels

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("RapiDoseFoundation.ResourcesErrorLevels", GetType(ResourcesErrorLevels).Assembly)
                End If
                Return resourceMan
            End Get
        End Property
    End Class

End Namespace
