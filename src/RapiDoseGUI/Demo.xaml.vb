' A window that switches the measurement's connector between a multimeter engine and a simulated
' one, then connects, starts or stops whichever engine is set. Failures of these engine calls are
' swallowed. Closing only hides the window so the same instance can be shown again.
Imports RapiDoseFoundation

Public Class Demo

#Region " Deklarationen "

  Private _measurement As Measurement
#End Region

#Region " Konstruktor "

  Public Sub New(ByRef measurement As Measurement)
    InitializeComponent()
    _measurement = measurement
  End Sub


#End Region


#Region " Standardereignisse "

  
  Private Sub ButtonMMEngine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' Each new engine gets this window's Dispatcher.
    _measurement.MeasurementConnector.SetEngine(New MultiMeterEngine(Dispatcher))
  End Sub

  Private Sub ButtonMMSimEngine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    _measurement.MeasurementConnector.SetEngine(New MultiMeterSimEngine(Dispatcher))
  End Sub

  Private Sub ButtonConnect_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonConnect.Click
    ' An exception, including one from having no engine set, is discarded without feedback.
    Try
      _measurement.MeasurementConnector.Engine.Connect()
    Catch ex As Exception

    End Try

  End Sub

  Private Sub ButtonStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonStart.Click
    Try
      _measurement.MeasurementConnector.Engine.StartMeasurement()
    Catch ex As Exception

    End Try
  End Sub

  Private Sub ButtonStop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonStop.Click
    Try
      _measurement.MeasurementConnector.Engine.StopMeasurement()
    Catch ex As Exception

    End Try
  End Sub

  Private Sub Demo_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    Hide()
    ' Cancelling the close keeps the window and its measurement reference alive for later reuse.
    e.Cancel = True
  End Sub

#End Region

End Class
