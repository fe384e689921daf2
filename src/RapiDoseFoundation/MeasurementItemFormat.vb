' Describes how one measurement item is displayed: its kind of value (text, true/false text pair,
' number, date/time or combined text), its colours and date format, and for numbers its digits,
' unit, SI-prefix scaling and time base. The shared factory methods build an instance already tied
' to a parent MeasurementFormat and item type. They set only the fields that kind needs and leave
' the rest at their initial values. Clone gives a shallow copy, so the original and the copy share
' the parent reference.
Imports System.Windows.Media

Public Class MeasurementItemFormat
    Implements ICloneable

    ''' <summary>
    ''' Set only by the constructor and exposed read-only; it is Nothing for formats built with the
    ''' parameterless constructor.
    ''' </summary>
    Private _parent As MeasurementFormat

    '------------------------------------------------------------------------------------------------------------------
    'public enums
    '------------------------------------------------------------------------------------------------------------------
    Public Enum ValueTypes
        Text
        TextPair
        Number
        DateTime
        CombinedText
    End Enum

    Public Enum DateFormats
        LongTime
        LongDate
        ShortTime
        ShortDate
        UTC
        DateAndTime
        ShortDateTime
    End Enum

    Public Enum ScalingTypes
        Auto
        Fix
        None
    End Enum

    ''' <summary>
    ''' Each value is the base-ten exponent of its SI prefix, so kilo = 3 stands for a factor of
    ''' 10^3 and milli = -3 for 10^-3.
    ''' </summary>
    Public Enum FixScalings
        tera = +12
        giga = +9
        mega = +6
        kilo = +3
        deka = +1
        None = 0
        centi = -2
        milli = -3
        micro = -6
        nano = -9
        pico = -12
        femto = -15
        atto = -18
    End Enum

    Public Enum TimeBases
        Millisecond
        Second
        Minute
        Hour
    End Enum

    '------------------------------------------------------------------------------------------------------------------
    'public Properties
    '------------------------------------------------------------------------------------------------------------------
    Private _valueType As ValueTypes = ValueTypes.Number
    Private _itemType As Measurement.ItemTypes

    Public Property MyDateFormat() As DateFormats
        Get
            Return _dateFormat
        End Get
        Set(ByVal value As DateFormats)
            _dateFormat = value
        End Set
    End Property

    Public Property ItemType() As Measurement.ItemTypes
        Get
            Return _itemType
        End Get
        Set(ByVal value As Measurement.ItemTypes)
            _itemType = value
        End Set
    End Property

    Public Property BackColor() As Windows.Media.Color
        Get
            Return _backColor
        End Get
        Set(ByVal value As Windows.Media.Color)
            _backColor = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Number, so an instance made with New and no factory is a number format; the text
    ''' and text-pair factories overwrite it.
    ''' </summary>
    Public Property ValueType() As ValueTypes
        Get
            Return _valueType
        End Get
        Set(ByVal value As ValueTypes)
            _valueType = value
        End Set
    End Property

    Public Property ForeColor() As Windows.Media.Color
        Get
            Return _foreColor
        End Get
        Set(ByVal value As Windows.Media.Color)
            _foreColor = value
        End Set
    End Property


    Public ReadOnly Property ParentMeasurementFormat() As MeasurementFormat
        Get
            Return _parent
        End Get
    End Property

    ''' <summary>
    ''' These initializers run before any constructor body even though they are declared after the
    ''' properties, so every new instance starts with LongTime, black on white.
    ''' </summary>
    Private _dateFormat As DateFormats = DateFormats.LongTime
    Private _foreColor As Color = Colors.Black
    Private _backColor As Color = Colors.White
    ''' <summary>
    ''' Integer.MaxValue is the starting value; of the factories, only CreateNumberFormat replaces
    ''' it.
    ''' </summary>
    Public DecimalDigitCount As Integer = Integer.MaxValue
    Public DisplayUnit As String
    Public DisplayUnitFactor As Double = 1.0
    Public ScalingType As ScalingTypes
    Public FixScalingFactor As FixScalings
    Public TimeBase As TimeBases
    Public TrueText As String
    Public FalseText As String

    '------------------------------------------------------------------------------------------------------------------
    'public shared functions
    '------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetScalingPrefix(ByVal MyScaling As FixScalings) As String
        ' For example, kilo (3) returns "k" and deka (1) returns the two-letter "da"; None gives
        ' an empty string so no prefix is shown.
        Select Case MyScaling
            Case FixScalings.None : Return ""
            Case FixScalings.tera : Return "T"
            Case FixScalings.giga : Return "G"
            Case FixScalings.mega : Return "M"
            Case FixScalings.kilo : Return "k"
            Case FixScalings.deka : Return "da"
            Case FixScalings.centi : Return "c"
            Case FixScalings.milli : Return "m"
            Case FixScalings.micro : Return "µ"
            Case FixScalings.nano : Return "n"
            Case FixScalings.pico : Return "p"
            Case FixScalings.femto : Return "f"
            Case FixScalings.atto : Return "a"
            Case Else
                ' Reached only by a value cast into the enum that matches no member, such as the
                ' integer 5.
                Throw New Exception("Scaling not available!")
        End Select
    End Function

    ''' <summary>
    ''' Only the parent and item type are stored; every other setting keeps its initial value until
    ''' a factory or caller sets it.
    ''' </summary>
    Public Sub New(ByRef parent As MeasurementFormat, ByVal MyType As Measurement.ItemTypes)
        _parent = parent
        _itemType = MyType
    End Sub

    ''' <summary>
    ''' A format with no parent, for no item type (axis and scale labels).
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, Measurement.ItemTypes.None)
    End Sub

    Public Shared Function CreateTextPairFormat(ByVal parent As MeasurementFormat, ByVal MyType As Measurement.ItemTypes, ByVal MyTrueText As String, ByVal MyFalseText As String) As MeasurementItemFormat
        Dim re As New MeasurementItemFormat(parent, MyType)
        With re
            .ValueType = ValueTypes.TextPair
            .TrueText = MyTrueText
            .FalseText = MyFalseText
        End With
        Return re
    End Function

    Public Shared Function CreateTextFormat(ByVal parent As MeasurementFormat, ByVal MyType As Measurement.ItemTypes) As MeasurementItemFormat
        Dim re As New MeasurementItemFormat(parent, MyType)
        With re
            .ValueType = ValueTypes.Text
        End With
        Return re
    End Function

    Public Shared Function CreateNumberFormat(ByRef parent As MeasurementFormat, ByVal MyType As Measurement.ItemTypes, ByVal DecimalDigitCount As Integer _
        , ByVal DisplayUnit As String, Optional ByVal ScalingType As ScalingTypes = ScalingTypes.Auto _
        , Optional ByVal FixScalingFactor As FixScalings = FixScalings.None, Optional ByVal TimeBase As TimeBases = TimeBases.Second) As MeasurementItemFormat
        Dim re As New MeasurementItemFormat(parent, MyType)
        ' Inside the With block the leading dot binds to the new instance, so each field gets the
        ' parameter of the same name; the optional arguments default to Auto scaling, no fixed
        ' prefix and seconds.
        With re
            .ValueType = ValueTypes.Number
            .DecimalDigitCount = DecimalDigitCount
            .DisplayUnit = DisplayUnit
            .ScalingType = ScalingType
            .FixScalingFactor = FixScalingFactor
            .TimeBase = TimeBase
        End With
        Return re
    End Function

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone copies fields one level deep: value fields are duplicated, while the
        ' parent reference and the strings point to the same objects as the original.
        Return MemberwiseClone()
    End Function

End Class
