' Runs an animation on a WPF Image that shrinks its width to half its rendered width and back.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation


Public Class easteregg

    Public Shared Sub AnimateImage(ByVal image As System.Windows.Controls.Image)
        Try
            Dim animation As System.Windows.Media.Animation.DoubleAnimation
            animation = New System.Windows.Media.Animation.DoubleAnimation
            With animation
                ' The animation starts from the laid-out width. An image 200 wide goes to 100 in
                ' one second, and AutoReverse brings it back in another.
                .From = image.ActualWidth
                .To = image.ActualWidth / 2
                .Duration = TimeSpan.FromSeconds(1)
                .AutoReverse = True
            End With
            ' Any exception from building or starting the animation is swallowed, so the call
            ' never throws.
            image.BeginAnimation(FrameworkElement.WidthProperty, animation)
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Sub MoveImage(ByVal MyImage As System.Windows.Controls.Image, _
                          ByVal AnimationGround As System.Windows.FrameworkElement)


    End Sub
End Class
