' Keeps at most one splash window: Create builds it on the first call and shows it, and later
' calls show that same window with its first image and size. Destroy closes it, so the next Create
' builds a new one.
Imports System
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls

Public Class Splash
       ''' <summary>
       ''' implementationsdatum: 10.07.2012
       ''' </summary>
       Private Shared _splashWindow As SplashWindow

       Public Shared Sub Create(ByVal SplashImage As ImageSource, ByVal Width As Double, ByVal Height As Double)
           If _splashWindow Is Nothing Then
               _splashWindow = New SplashWindow(SplashImage, Width, Height)
           End If
           _splashWindow.Show()
       End Sub

       Public Shared Sub Destroy()
           If Not _splashWindow Is Nothing Then
               _splashWindow.Close()
               _splashWindow = Nothing
           End If
       End Sub
   End Class
