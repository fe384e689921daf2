' Extends MeasurementItemFormat with a table that maps item types to their own formats, for an
' item shown as combined text built from other items. CreateCombinedFormat is the path that marks
' the result as CombinedText; calling the constructor directly leaves the inherited Number value
' type. The inherited Clone copies only the dictionary reference, so clones share one table.
Imports System.Collections.Generic

Public Class MeasurementItemFormatCombined
    Inherits MeasurementItemFormat

    '------------------------------------------------------------------------------------------------------------------
    'public Properties
    '------------------------------------------------------------------------------------------------------------------
    Private _measurementItemCombination As Dictionary(Of Measurement.ItemTypes, MeasurementItemFormat)
    ''' <summary>
    ''' Defaults to True and is only stored and returned by the property below.
    ''' </summary>
    Private _takeFirstIfCombinationIsNotValid As Boolean = True

    Public ReadOnly Property MeasurementItemCombination() As Dictionary(Of Measurement.ItemTypes, MeasurementItemFormat)
        Get
            Return _measurementItemCombination
        End Get
    End Property

    Public Property TakeFirstIfCombinationIsNotValid() As Boolean
        Get
            Return _takeFirstIfCombinationIsNotValid
        End Get
        Set(ByVal value As Boolean)
            _takeFirstIfCombinationIsNotValid = value
        End Set
    End Property

    '------------------------------------------------------------------------------------------------------------------
    'constructor
    '------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByRef parent As MeasurementFormat, ByVal MyType As Measurement.ItemTypes, ByVal measurementItemCombination As Dictionary(Of Measurement.ItemTypes, MeasurementItemFormat))
        MyBase.New(parent, MyType)
        ' The dictionary is kept by reference, not copied, so later changes made by the caller
        ' show through MeasurementItemCombination; Nothing is accepted as is.
        _measurementItemCombination = measurementItemCombination
    End Sub

    '------------------------------------------------------------------------------------------------------------------
    'public functions
    '------------------------------------------------------------------------------------------------------------------
    Public Shared Function CreateCombinedFormat(ByVal parent As MeasurementFormat, ByVal MyType As Measurement.ItemTypes, ByVal measurementItemCombination As Dictionary(Of Measurement.ItemTypes, MeasurementItemFormat)) As MeasurementItemFormat
        ' Returned as the base type, so callers need a cast to reach MeasurementItemCombination.
        Dim re As New MeasurementItemFormatCombined(parent, MyType, measurementItemCombination)
        re.ValueType = MeasurementItemFormat.ValueTypes.CombinedText
        Return re
    End Function

End Class
