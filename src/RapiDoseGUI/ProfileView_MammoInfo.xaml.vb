''' <summary>
''' Shows the mammography anode and filter materials and the tube type of the current measurement in
''' two text blocks. SetParent subscribes to the measurement connector's CurrentMeasurementChanged
''' event. On each change, everything is reread from the connector's CurrentFormattedMeasurement
''' rather than from the event argument.
''' </summary>
Public Class ProfileView_MammoInfo
    Dim _parent As Measurement_ProfilView

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Public Sub SetParent(ByVal parent As Measurement_ProfilView)
        _parent = parent
        ' With no parent nothing is subscribed, so the text blocks stay unchanged.
        If _parent IsNot Nothing Then
            AddHandler _parent.ParentWPFMeasurement.MeasurementConnector.CurrentMeasurementChanged, AddressOf MeasurementChanged
        End If
    End Sub

    Private Sub MeasurementChanged(ByVal formattedMeasurement As RapiDoseFoundation.FormattedMeasurement)

        Try
            If _parent.ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.MammoAnodeFilterCombination.IsActive Then
                TextBlockAnodeFilterCombination.Text = _parent.ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.MammoAnodeMaterial.Result & " " & _parent.ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.MammoFilterMaterial.Result
                ' The tube name is shown in parentheses only when it differs from GetTubeName(0,
                ' ""). Otherwise TubeName is cleared.
                If _parent.ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.BaseMeasurement.TubeType.Value <> MultiMeterConnector.kVCoefficientSet.GetTubeName(0, "") Then
                    TubeName.Text = "(" & _parent.ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.BaseMeasurement.TubeType.Value & ")"
                Else
                    TubeName.Text = ""
                End If
            Else
                ' An inactive anode/filter combination shows "n.v." and clears the tube name.
                TextBlockAnodeFilterCombination.Text = "n.v."
                TubeName.Text = ""
            End If
        Catch ex As Exception
            ' Any failure while reading the measurement blanks only the combination text; TubeName
            ' keeps its last value.
            TextBlockAnodeFilterCombination.Text = ""
        End Try

    End Sub
End Class
