Imports System.Windows.Threading

''' <summary>
''' The start: splash, command line, main window (which builds the measurement and setup pages),
''' then the session named on the command line. Unhandled dispatcher exceptions are shown through
''' ErrorMessage.
''' </summary>
Class Application

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        Splash.Create(New BitmapImage(New Uri("pack://application:,,,/Images/Splash.png")), 480, 320)
        Dim fileNameToOpen As String = ArgsHandler.GetInstance(e.Args).FileNameToOpen

        Dim window As MainWindow
        Try
            window = New MainWindow()
        Catch ex As Exception
            ' Setup's licence loading has shown its message already; any other start error is shown here.
            Splash.Destroy()
            If ex.Message <> "An error occoured while checking the license." Then ErrorMessage.Show(ex, ex.ToString())
            Shutdown(1)
            Return
        End Try
        MainWindow = window
        window.Show()
        window.MeasurementPage.LoadMeasurementSession(fileNameToOpen)
        Splash.Destroy()
    End Sub

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ErrorMessage.Show(e.Exception, e.Exception.ToString())
        e.Handled = True
    End Sub

End Class
