' Adds helpers for a dictionary of graph path formats keyed by item type, where reads and writes
' never throw over a key, and a helper that places a text block in the middle of a WPF canvas.
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls
Imports RapiDoseFoundation.GraphRenderer
Imports RapiDoseFoundation.Measurement

Module Extensions

#Region "Functions"

    ''' <summary>
    ''' Returns Nothing for an absent key, where the indexer would throw.
    ''' </summary>
    <Extension()> _
    Function GetByKey(ByVal dict As Dictionary(Of ItemTypes, GraphPathFigureFormat), _
                          ByVal Key As ItemTypes) As GraphPathFigureFormat

        Dim tmpValue As GraphPathFigureFormat = Nothing

        If dict.TryGetValue(Key, tmpValue) Then
            Return tmpValue
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Replaces the value of an existing key and adds a new key otherwise, so a repeated key never
    ''' makes Add throw.
    ''' </summary>
    <Extension()> _
    Sub AddOrSet(ByVal dict As Dictionary(Of ItemTypes, GraphPathFigureFormat), _
                          ByVal Key As ItemTypes, ByVal Value As GraphPathFigureFormat)

        If dict.ContainsKey(Key) Then
            dict.Item(Key) = Value
        Else
            dict.Add(Key, Value)
        End If

    End Sub

    ''' <summary>
    ''' Reads ActualWidth and ActualHeight, so the canvas must already be laid out. Each call adds
    ''' another text block and leaves earlier ones in place.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Sub SetCenteredText(ByVal canvas As System.Windows.Controls.Canvas, ByVal message As String, _
                        color As System.Windows.Media.Brush, fontSize As Integer)
        Dim txtBlock As New System.Windows.Controls.TextBlock()
        txtBlock.Text = message
        txtBlock.Foreground = color
        txtBlock.FontSize = fontSize
        txtBlock.FontFamily = New System.Windows.Media.FontFamily("Calibri")
        ' Measuring fills DesiredSize, which the centering below needs before the block is
        ' rendered.
        txtBlock.Measure(canvas.RenderSize)
        canvas.Children.Add(txtBlock)
        ' A 200-wide canvas with 80-wide text gives a left offset of 60.
        System.Windows.Controls.Canvas.SetLeft(txtBlock, (canvas.ActualWidth - txtBlock.DesiredSize.Width) / 2)
        System.Windows.Controls.Canvas.SetTop(txtBlock, (canvas.ActualHeight - txtBlock.DesiredSize.Height) / 2)
    End Sub

#End Region
End Module
