' Declares the contract for graph-drawable items. Each exposes its value and time bounds,
' duration, unit and item type, and builds WPF path figures for a view window scaled by unit and
' time factors.
Imports System.Windows.Media

Public Interface IGraphRenderable
  ReadOnly Property BaseUnit() As MeasurementItem.BaseUnits
  ReadOnly Property ItemType() As Measurement.ItemTypes
  ReadOnly Property MinValue() As Double
  ReadOnly Property MaxValue() As Double
  ReadOnly Property MinTime() As Double
  ReadOnly Property MaxTime() As Double
  ReadOnly Property Duration() As Double
  Property RenderableBaseObject() As Object

  Function Render(ByVal ViewWindow As GraphRenderer.ViewWindow, _
                  ByVal UnitFactor As Double, ByVal UnitShiftValue As Double, _
                  ByVal TimeFactor As Double, ByVal Options As GraphRenderer.RenderOptions) As PathFigureCollection

  ''' <summary>
  ''' Value is passed ByRef, so an implementation may fill or replace the caller's list of items
  ''' found at the given time.
  ''' </summary>
  Sub GetValueByTime(ByVal Time As Double, ByRef Value As List(Of MeasurementItem))
End Interface
