Imports System.Windows.Media
Imports System.Windows
Imports System.Globalization

''' <summary>
''' Draws a preview of a rows-by-columns grid, about 35 by 20 units, from two bound Integer values.
''' </summary>
Public Class TableLayoutImageConverter : Implements System.Windows.Data.IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

        If values.Count <> 2 Then
            Throw New ArgumentException("Values have to consist out of two single integer values. #153354")
        End If

        Dim numRows As Integer
        Dim numCols As Integer

        'Numbers of cells inside canvas
        If values(0).GetType IsNot GetType(Integer) Or values(1).GetType IsNot GetType(Integer) Then
            ' Any value that is not an Integer, such as a Double or a String from the binding,
            ' falls back to a 5 by 5 grid.
            numRows = 5
            numCols = 5
        Else
            numRows = values(0)
            numCols = values(1)
            If numRows = 0 Or numCols = 0 Then
                numRows = 5
                numCols = 5
            End If
        End If

        Dim geomGroup As New GeometryGroup
        'border
        Dim canvasWidth As Integer = 35
        Dim canvasHeight As Integer = 20

        Dim cellTopHeight As Integer
        Dim cellLeftWidth As Integer

        'length of an inner cell edge  now for top and for most left
        cellTopHeight = canvasHeight / numRows
        ' '/' gives a Double that is rounded on assignment. With 3 rows, 20 / 3 = 6.67 becomes 7,
        ' and the next step makes the height 21. A count of 0 has already fallen back to the
        ' 5 by 5 grid above.
        cellLeftWidth = canvasWidth / numCols

        'because of rounding issues, we might only be able to draw
        'sthhg progressing in steps. We may not be able to fill
        'the entire width of the canvas. Therefore, let's recalculate
        'the canvas dimensions. Approximately.
        canvasWidth = cellLeftWidth * numCols
        canvasHeight = cellTopHeight * numRows

        Dim valuePosX As Integer = 0
        Dim valuePosY As Integer = 0

        geomGroup.Children.Add(New RectangleGeometry(New Rect(0, 0, canvasWidth, canvasHeight)))

        'lines to the side
        For curGridCoord As Integer = 0 To numRows Step 1
            ' The loop from 0 To numRows draws numRows + 1 lines, so both outer edges are drawn
            ' again over the rectangle.
            geomGroup.Children.Add(New LineGeometry(New Point(0, valuePosY), New Point(canvasWidth, valuePosY)))
            valuePosY += cellTopHeight
        Next
        For curGridCoord As Integer = 0 To numCols Step 1
            'lines from top to bottom
            geomGroup.Children.Add(New LineGeometry(New Point(valuePosX, 0), New Point(valuePosX, canvasHeight)))
            valuePosX += cellLeftWidth
        Next

        Dim graphDrawing As New GeometryDrawing()
        graphDrawing.Geometry = geomGroup
        graphDrawing.Pen = New Pen(Brushes.Black, 1)
        Dim drawingImg As New DrawingImage(graphDrawing)
        ' Freezing makes the image immutable, so it can be shared across bindings and threads.
        drawingImg.Freeze()
        Return drawingImg
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        ' There is no reverse conversion, so use this only in one-way bindings.
        Return Nothing
    End Function
End Class
