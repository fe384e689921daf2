''' <summary>
''' Turns three kinds of connector state into display text. Each overload looks up the enum value's
''' name as a key in its own resource table, and the compiler picks the overload from the argument's
''' enum type.
''' </summary>
Public Class TranslateState

    Public Shared ReadOnly Property Translation(ByVal state As MultiMeterConnector.State.States)
        Get
            ' A name with no entry in the resource table yields "-" instead of Nothing, so callers
            ' always get text to display.
            If My.Resources.ResourcesStates.ResourceManager.GetString(state.ToString) Is Nothing Then
                Return "-"
            End If
            Return My.Resources.ResourcesStates.ResourceManager.GetString(state.ToString)

        End Get
    End Property

    Public Shared ReadOnly Property Translation(ByVal state As MultiMeterConnector.State.OnlineStates)
        Get
            If My.Resources.ResourcesOnlineStates.ResourceManager.GetString(state.ToString) Is Nothing Then
                Return "-"
            End If
            Return My.Resources.ResourcesOnlineStates.ResourceManager.GetString(state.ToString)

        End Get
    End Property

    Public Shared ReadOnly Property Translation(ByVal state As MultiMeterConnector.State.ErrorLevels)
        Get
            If My.Resources.ResourcesErrorLevels.ResourceManager.GetString(state.ToString) Is Nothing Then
                Return "-"
            End If
            Return My.Resources.ResourcesErrorLevels.ResourceManager.GetString(state.ToString)
        End Get
    End Property

End Class
