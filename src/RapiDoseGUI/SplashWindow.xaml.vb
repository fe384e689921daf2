Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' implementationsdatum: 10.07.2012
''' </summary>
Public Class SplashWindow

    Friend Sub New(ByVal Image As ImageSource, ByVal Width As Double, ByVal Height As Double)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie nach dem InitializeComponent()-Aufruf Initialisierungen hinzu.
        ImageSplash.Source = Image
        ImageSplash.Width = Width
        ImageSplash.Height = Height
        ' Image and window get the same size, taken from the caller rather than from the
        ' image's own pixels.
        Me.Height = Height
        Me.Width = Width
    End Sub
End Class
