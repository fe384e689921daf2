''' <summary>
''' The figures of one rendering, handed to RenderingFinished and PreviewRenderingFinished.
''' </summary>
Public Class RenderedData
    Inherits EventArgs

    Private _data As List(Of GraphRenderer.TypedPathFigureCollection)

    Public ReadOnly Property Data() As List(Of GraphRenderer.TypedPathFigureCollection)
        Get
            Return _data
        End Get
    End Property

    Public Sub New(ByVal data As List(Of GraphRenderer.TypedPathFigureCollection))
        _data = data
    End Sub
End Class
