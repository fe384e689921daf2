' Provides a base for graph items that expose a time range and a value range and render themselves
' as path figures, with every measurement-specific member left abstract. Sorting orders items by
' MinTime alone through Compare, which both CompareTo methods call with the instance as the first
' argument. Equality first compares the RenderableBaseObject reference and otherwise checks seven
' range, unit and type values. The hash combines those same seven values.
Imports System.Windows.Media

Public MustInherit Class AbstractRenderable
    Implements IGraphRenderable
    Implements IComparer
    Implements IComparable
    Implements IComparable(Of AbstractRenderable)
    Implements IEqualityComparer(Of AbstractRenderable)

    ''' <summary>
    ''' Starts as True; the class itself only stores this flag and never reads it.
    ''' </summary>
    Private _ShowValueInInfoWindow As Boolean = True

    ''' <summary>
    ''' Orders two items by MinTime only. An item starting at 2 against one starting at 5 gives -1,
    ''' and equal start times give 0 whatever their other values are. Both arguments must implement
    ''' IGraphRenderable, or the cast throws.
    ''' </summary>
    Public Overloads Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        If CType(x, IGraphRenderable).MinTime < CType(y, IGraphRenderable).MinTime Then
            Return -1
        End If
        If CType(x, IGraphRenderable).MinTime > CType(y, IGraphRenderable).MinTime Then
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Delegates to Compare, so typed sorting matches the non-generic ordering.
    ''' </summary>
    Overloads Function CompareTo1(other As AbstractRenderable) As Integer Implements IComparable(Of AbstractRenderable).CompareTo
        Return Compare(Me, other)
    End Function

#Region "Designer Properties"

    ''' <summary>
    ''' Passes the untyped object on to Compare, whose cast requires it to be an IGraphRenderable.
    ''' </summary>
    Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Return Compare(Me, obj)
    End Function

    Public MustOverride ReadOnly Property BaseUnit() As MeasurementItem.BaseUnits Implements IGraphRenderable.BaseUnit
    Public MustOverride Sub GetValueByTime(ByVal Time As Double, ByRef Value As List(Of MeasurementItem)) Implements IGraphRenderable.GetValueByTime

    Public MustOverride ReadOnly Property ItemType() As Measurement.ItemTypes Implements IGraphRenderable.ItemType

    Public MustOverride ReadOnly Property MaxTime() As Double Implements IGraphRenderable.MaxTime

    Public MustOverride ReadOnly Property MaxValue() As Double Implements IGraphRenderable.MaxValue

    Public MustOverride ReadOnly Property MinTime() As Double Implements IGraphRenderable.MinTime

    Public MustOverride ReadOnly Property MinValue() As Double Implements IGraphRenderable.MinValue

    Public MustOverride Function Render(ViewWindow As GraphRenderer.ViewWindow, UnitFactor As Double, UnitShiftValue As Double, TimeFactor As Double, Options As GraphRenderer.RenderOptions) As System.Windows.Media.PathFigureCollection Implements IGraphRenderable.Render

    Public MustOverride Property RenderableBaseObject As Object Implements IGraphRenderable.RenderableBaseObject

    Public Property ShowValueInInfoWindow() As Boolean
        Get
            Return _ShowValueInInfoWindow
        End Get
        Set(value As Boolean)
            _ShowValueInInfoWindow = value
        End Set
    End Property

    ''' <summary>
    ''' Never negative: MinTime 10 and MaxTime 4 give 6, the same as the reverse order.
    ''' </summary>
    Public ReadOnly Property Duration As Double Implements IGraphRenderable.Duration
        Get
            If MinTime < MaxTime Then
                Return MaxTime - MinTime
            Else
                Return MinTime - MaxTime
            End If
        End Get
    End Property

    ''' <summary>
    ''' Two items that share the same RenderableBaseObject reference are equal at once. Otherwise
    ''' every derived value must match exactly under plain Double comparison.
    ''' </summary>
    Private Shadows Function Equals(x As AbstractRenderable, y As AbstractRenderable) As Boolean Implements IEqualityComparer(Of AbstractRenderable).Equals
        If x.RenderableBaseObject Is y.RenderableBaseObject Then Return True
        If x.Duration <> y.Duration Then Return False
        If x.ItemType <> y.ItemType Then Return False
        If x.BaseUnit <> y.BaseUnit Then Return False
        If x.MaxTime <> y.MaxTime Then Return False
        If x.MinTime <> y.MinTime Then Return False
        If x.MinValue <> y.MinValue Then Return False
        If x.MaxValue <> y.MaxValue Then Return False
        Return True
    End Function

    Public Function IsEqual(obj As AbstractRenderable) As Object
        Return Me.Equals(Me, obj)
    End Function

    ''' <summary>
    ''' XORs the hashes of the same seven values that Equals compares; RenderableBaseObject is not
    ''' included.
    ''' </summary>
    Public Overloads Function GetHashCode(ByVal obj As AbstractRenderable) As Integer Implements IEqualityComparer(Of AbstractRenderable).GetHashCode
        With obj
            Return CInt((((((.BaseUnit.GetHashCode Xor .Duration.GetHashCode) Xor .ItemType.GetHashCode) Xor .MaxTime.GetHashCode) Xor .MaxValue.GetHashCode) Xor .MinTime.GetHashCode) Xor .MinValue.GetHashCode)
        End With
    End Function
#End Region

End Class
