''' <summary>
''' Converts a Measurement or a single MeasurementItem into display-ready formatted objects holding
''' a result text, a scaled value and a unit made of prefix, base unit symbol and time-base postfix.
''' The whole-measurement overloads handle fixed fields, every ItemTypes value, or the fields of a
''' DisplayProfile, and all of them delegate to the per-item Format. The per-item Format picks a
''' path by the format's ValueType: text, Boolean text pair, date, or number. Numbers pass through
''' unit factor, time base, automatic or fixed power-of-ten prefix scaling, then rounding to the
''' item's significant digit count and fixed-decimal output in the current culture. Combined formats
''' join several items' results and feed the joined text back in as a Text item, and the label
''' properties look up resource strings by enum name with fallbacks between long, short and very
''' short tables.
''' </summary>
Public Class MeasurementFormatter

	''' <summary>
	''' Formats a measurement according tot format rules derived from the MeasurementFormat
	''' </summary>
	''' <param name="MyMeasurement">The measurement to be formatted</param>
	Public Shared Function Format(ByVal MyMeasurement As Measurement, ByVal MyFormat As MeasurementFormat) As FormattedMeasurement

		' A Nothing measurement yields this empty object with none of its fields filled.
		Dim myFormattedMeasurement As New FormattedMeasurement
		If MyMeasurement Is Nothing Then Return myFormattedMeasurement

		With myFormattedMeasurement
            .BaseMeasurement = MyMeasurement

            ' FormatSimple applies no format rules and takes the value's ToString as the result.
            .Index = FormatSimple(MyMeasurement.Index)
            ' The Pulsed item must hold a Boolean; otherwise FormatBoolean throws
            ' ArgumentException.
            .IsPulsed = FormatBoolean(MyMeasurement.Pulsed, "pulsed", "not pulsed")
            ' These fields go through the full per-item Format with their matching
            ' MeasurementItemFormat, and the measurement is passed so a combined format can look
            ' up its other items.
            .InternalDose = Format(MyMeasurement.InternalDoseChannelDose, MyFormat.InternalDoseChannelDose, MyMeasurement)
			.InternalDoseRate = Format(MyMeasurement.InternalDoseChannelDoseRate, MyFormat.InternalDoseChannelDoseRate, MyMeasurement)
			.kVp = Format(MyMeasurement.kVp, MyFormat.kVp, MyMeasurement)
			.Duration = Format(MyMeasurement.Duration, MyFormat.Duration, MyMeasurement)
            .Filtration = Format(MyMeasurement.Filtration, MyFormat.Filtration, MyMeasurement)

			.UserSetkV = Format(MyMeasurement.UserSetkV, MyFormat.UserSetkV, MyMeasurement)
			.UserSetmA = Format(MyMeasurement.UserSetmA, MyFormat.UserSetmA, MyMeasurement)
			.UserSetTime = Format(MyMeasurement.UserSetTime, MyFormat.UserSetTime, MyMeasurement)
			.UserSetmAs = Format(MyMeasurement.UserSetmAs, MyFormat.UserSetmAs, MyMeasurement)
			.UserSetSSD = Format(MyMeasurement.UserSetSSD, MyFormat.UserSetSSD, MyMeasurement)

            .UserLocation = FormatSimple(MyMeasurement.UserLocation)
            .UserComment = FormatSimple(MyMeasurement.UserComment)

            .MammoAnodeFilterCombination = FormatSimple(MyMeasurement.MammoAnodeFilterCombination)
            .MammoAnodeMaterial = FormatSimple(MyMeasurement.MammoAnodeMaterial)
            .MammoFilterMaterial = FormatSimple(MyMeasurement.MammoFilterMaterial)
        End With

		Return myFormattedMeasurement
    End Function

    ''' <summary>
    ''' Builds a single-column list holding one formatted entry per ItemTypes enum value.
    ''' </summary>
    Public Shared Function Format(ByVal myMeasurement As Measurement, ByVal myFormat As MeasurementFormat, ByVal formatAllValues As Boolean) As FormattedMeasurementItemList

        ' Only True is accepted; False throws ArgumentException before any list is built.
        If formatAllValues = False Then Throw New ArgumentException("Parameter must not be false", "formatAllValues")
        Dim myFormattedItemList As New FormattedMeasurementItemList

        ' RowCount comes from the measurement's item count, while the loop below adds one entry
        ' per ItemTypes value.
        myFormattedItemList.RowCount = myMeasurement.Items.Count
        myFormattedItemList.ColumnCount = 1

        For Each itemType As Measurement.ItemTypes In [Enum].GetValues(GetType(Measurement.ItemTypes))
            Dim itemFormat As MeasurementItemFormat
            ' A type without its own format gets a new MeasurementItemFormat built from the parent
            ' format, so every enum value still produces an entry.
            If myFormat.Items.ContainsKey(itemType) Then
                itemFormat = myFormat.Items(itemType)
            Else
                itemFormat = New MeasurementItemFormat(myFormat, itemType)
            End If
            Dim item As MeasurementItem = myMeasurement.Item(itemType)
            Dim formatted As FormattedMeasurementItem = Format(item, itemFormat, myMeasurement)
            myFormattedItemList.Add(formatted)
        Next
        Return myFormattedItemList
    End Function

    ''' <summary>
    ''' Lays the items out on the grid size of the display profile, one entry per profile field in
    ''' field order, and applies that field's colors.
    ''' </summary>
    Public Shared Function Format(ByVal MyMeasurement As Measurement, ByVal MyFormat As MeasurementFormat, ByVal MyDisplayProfile As DisplayProfile) As FormattedMeasurementItemList

        Dim myFormattedItemList As New FormattedMeasurementItemList
        myFormattedItemList.RowCount = MyDisplayProfile.RowCount
        myFormattedItemList.ColumnCount = MyDisplayProfile.ColumnCount

        For Each Field As DisplayProfileItem In MyDisplayProfile.Fields

            Dim Value As New MeasurementItem()
            ' With no measurement, a blank item that carries only the field's type is formatted,
            ' and the per-item Format then gives empty strings for it.
            If MyMeasurement IsNot Nothing Then
                Value = MyMeasurement.GetItemByType(Field.ItemType)
            Else
                Value.ItemType = Field.ItemType
            End If
            ' A measurement that lacks the field's type shows the "./." placeholder text instead.
            If Value Is Nothing Then
                Value = New MeasurementItem()
                Value.ItemType = Field.ItemType
                Value.Value = "./."
            End If

            Dim ItemFormat As MeasurementItemFormat = MyFormat.GetItemByType(Field.ItemType)
            Dim ColoredFormat As MeasurementItemFormat = Nothing
            ' The colors go onto the object returned by Clone, not onto the format stored in
            ' MyFormat; with no format for the type, ColoredFormat stays Nothing and the entry
            ' comes out blank.
            If ItemFormat IsNot Nothing Then
                ColoredFormat = ItemFormat.Clone
                With ColoredFormat
                    .BackColor = Field.BackColor
                    .ForeColor = Field.ForeColor
                End With
            End If

            ' ColoredFormat is declared as MeasurementItemFormat, so this call goes to the
            ' per-item overload, which routes combined formats back here at runtime.
            Dim formatted As FormattedMeasurementItem = Format(Value, ColoredFormat, MyMeasurement)
            myFormattedItemList.Add(formatted)
        Next
        Return myFormattedItemList
    End Function

    ''' <summary>
    ''' Formats a MeasurementItem according to rules specified by the MeasurementItemFormat
    ''' </summary>
    ''' <param name="Value">The MeasurementItem to be formatted</param>
    ''' <param name="ItemFormat">The MeasurementItemFormat specifying the formatting of a MeasurementItem</param>
    Public Shared Function Format(ByVal Value As MeasurementItem, ByVal ItemFormat As MeasurementItemFormatCombined, ByVal measurement As Measurement) As FormattedMeasurementItem

        ' The per-item Format enters here with Value set to Nothing, since the item is rebuilt
        ' below; an item passed in with a value that is active or valid is rejected.
        If Value IsNot Nothing Then
            If Value.Value IsNot Nothing Then
                If Value.IsActive Or Value.IsValid Then
                    Throw New MeasurementFormatter.MeasurementFormatterException("Value is not nothing!", Nothing)
                End If
            End If
        End If

        ' Without a measurement there are no parts to look up, so a "./." placeholder tagged with
        ' the combined type is returned.
        If measurement Is Nothing Then
            Dim myFormattedMeasurementItem As New FormattedMeasurementItem
            myFormattedMeasurementItem.ItemType = ItemFormat.ItemType
            myFormattedMeasurementItem.Result = "./."
            Return myFormattedMeasurementItem
        End If

        ' This overload only handles CombinedText; any other ValueType throws.
        If Not ItemFormat.ValueType = MeasurementItemFormat.ValueTypes.CombinedText Then
            Throw New MeasurementFormatter.MeasurementFormatterException("Wrong ValueType of Format.", Nothing)
        End If

        ' IsActive and IsValid start True and drop to False as soon as any part is inactive or
        ' invalid.
        Dim Result As String = ""
        Dim IsActive As Boolean = True
        Dim IsValid As Boolean = True
        Dim Sensor As SensorDescription = Nothing
        ' The parts are formatted in the enumeration order of MeasurementItemCombination, each
        ' with its own format, and the last part's sensor is the one kept.
        For Each Part As KeyValuePair(Of Measurement.ItemTypes, MeasurementItemFormat) In ItemFormat.MeasurementItemCombination

            Dim item As MeasurementItem = measurement.GetItemByType(Part.Key)

            ' Each part's trimmed result is followed by a space, so results "80 kV" and "2.5 mAs"
            ' build "80 kV 2.5 mAs ", and the trailing space is trimmed when the item is rebuilt.
            Result &= Format(item, Part.Value, measurement).Result.Trim & " "

            If Not item.IsActive Then IsActive = False
            If Not item.IsValid Then IsValid = False
            Sensor = item.Sensor
        Next

        ' When any part is inactive or invalid and the flag is set, only the first part is shown,
        ' and the state and sensor come from that part alone.
        If (Not IsActive Or Not IsValid) And ItemFormat.TakeFirstIfCombinationIsNotValid Then
            Result = ""
            Dim item As MeasurementItem = measurement.GetItemByType(ItemFormat.MeasurementItemCombination.First().Key)
            Result &= Format(item, ItemFormat.MeasurementItemCombination.First().Value, measurement).Result.Trim & " "
            Sensor = item.Sensor
            isActive = item.IsActive
            IsValid = item.IsValid
        End If

        ' The joined text becomes a new unitless item of the combined type that carries the pooled
        ' state.
        Value = New MeasurementItem(ItemFormat.ItemType, Result.Trim)
        Value.BaseUnit = MeasurementItem.BaseUnits.None
        Value.IsActive = IsActive
        Value.IsValid = IsValid
        Value.Sensor = Sensor

        ' Switching the copy to Text sends the recursive call into the plain Text branch, which
        ' outputs the joined string unchanged instead of re-entering the combined path.
        Dim myItemFormat As MeasurementItemFormat = ItemFormat.Clone
        myItemFormat.ValueType = MeasurementItemFormat.ValueTypes.Text
        Return Format(Value, myItemFormat, measurement)

    End Function

    ''' <summary>
    ''' Formats a MeasurementItem according to rules specified by the MeasurementItemFormat
    ''' </summary>
    ''' <param name="Value">The MeasurementItem to be formatted</param>
    ''' <param name="ItemFormat">The MeasurementItemFormat specifying the formatting of a MeasurementItem</param>
    Public Shared Function Format(ByVal Value As MeasurementItem, ByVal ItemFormat As MeasurementItemFormat, Optional ByVal measurement As Measurement = Nothing) As FormattedMeasurementItem

        Dim myFormattedMeasurementItem As New FormattedMeasurementItem
        ' The type is set from the format first so that early returns still carry it; it is
        ' replaced by the value's own type further down.
        If ItemFormat IsNot Nothing Then myFormattedMeasurementItem.ItemType = ItemFormat.ItemType
        With myFormattedMeasurementItem

            Try
                If ItemFormat IsNot Nothing Then
                    ' The exact runtime type is compared, so only a MeasurementItemFormatCombined
                    ' instance, and not a subclass, is routed to the combined overload, and Value
                    ' is not passed on.
                    If ItemFormat.ValueType = MeasurementItemFormat.ValueTypes.CombinedText Then
                        If ItemFormat.GetType Is GetType(MeasurementItemFormatCombined) Then
                            Return MeasurementFormatter.Format(Nothing, CType(ItemFormat, MeasurementItemFormatCombined), measurement)
                        End If
                    End If
                End If

                ' A Nothing value skips all formatting, and the object is returned with at most
                ' its ItemType set.
                If Value IsNot Nothing Then

                    .BaseItem = Value
                    .ItemType = Value.ItemType
                    .IsActive = Value.IsActive
                    .IsValid = Value.IsValid
                    .BaseUnitEnum = Value.BaseUnit
                    If ItemFormat IsNot Nothing Then
                        .BackColor = ItemFormat.BackColor
                        .ForeColor = ItemFormat.ForeColor
                    End If

                    ' Checks and initialisations
                    If Value.Value Is Nothing Then
                        ' A missing value produces empty strings but keeps the copied state flags,
                        ' type and colors.
                        .Result = ""
                        .ScaledValue = ""
                        .Unit = ""
                        Return myFormattedMeasurementItem
                    End If

                    ' Getting the number of significant digits of the base item value
                    ' ----------------------------------------------------------------
                    Dim SignificantDigitCount As Integer = Value.SignificantDigitCount
                    ' A count of 0 falls back to the length of the value's text, so 12.5 gives 4
                    ' because the separator is counted; a minus sign is counted as well.
                    If SignificantDigitCount = 0 Then SignificantDigitCount = Value.Value.ToString.Length

                    ' Element Value (if this level) formatting
                    ' ----------------------------------------
                    If ItemFormat Is Nothing Then
                        ' With no format, the result stays empty while BaseItem and the state
                        ' flags are still filled.
                        .Result = ""
                        .ScaledValue = ""
                        .Unit = ""

                        Return myFormattedMeasurementItem
                    End If

                    Select Case ItemFormat.ValueType
                        Case MeasurementItemFormat.ValueTypes.Text
                            ' In the Text, TextPair and DateTime branches ScaledValue equals
                            ' Result, and no unit is set.
                            .Result = CType(Value.Value, String)
                            .ScaledValue = .Result
                            Return myFormattedMeasurementItem

                        Case MeasurementItemFormat.ValueTypes.TextPair
                            ' TextPair requires a Boolean value and picks TrueText or FalseText
                            ' from the format.
                            If Value.Value.GetType IsNot GetType(Boolean) Then Throw New Exception("ItemFormat does not match value type")
                            .Result = (IIf(Value.Value, ItemFormat.TrueText, ItemFormat.FalseText))
                            .ScaledValue = .Result
                            Return myFormattedMeasurementItem

                        Case MeasurementItemFormat.ValueTypes.DateTime
                            ' DateTime requires a Date value, and MyDateFormat selects the
                            ' conversion, which follows the current culture except for UTC.
                            If Value.Value.GetType IsNot GetType(Date) Then Throw New Exception("ItemFormat does not match value type")
                            Select Case ItemFormat.MyDateFormat
                                Case MeasurementItemFormat.DateFormats.UTC
                                    .Result = CDate(Value.Value).ToUniversalTime
                                Case MeasurementItemFormat.DateFormats.DateAndTime
                                    .Result = CDate(Value.Value).ToString
                                Case MeasurementItemFormat.DateFormats.LongDate
                                    .Result = CDate(Value.Value).ToLongDateString
                                Case MeasurementItemFormat.DateFormats.LongTime
                                    .Result = CDate(Value.Value).ToLongTimeString
                                Case MeasurementItemFormat.DateFormats.ShortDate
                                    .Result = CDate(Value.Value).ToShortDateString
                                Case MeasurementItemFormat.DateFormats.ShortTime
                                    .Result = CDate(Value.Value).ToShortTimeString
                                Case MeasurementItemFormat.DateFormats.ShortDateTime
                                    ' ShortDateTime separates the date from the time with three
                                    ' spaces.
                                    .Result = CDate(Value.Value).ToShortDateString & "   " & CDate(Value.Value).ToShortTimeString
                            End Select
                            .ScaledValue = .Result
                            Return myFormattedMeasurementItem
                        Case MeasurementItemFormat.ValueTypes.Number
                            ' A Number item that holds a string passes through unchanged; other
                            ' values, and ValueTypes not listed here, go on to numeric formatting
                            ' after scaling by DisplayUnitFactor.
                            If Value.Value.GetType Is GetType(String) Then
                                .Result = CType(Value.Value, String)
                                .ScaledValue = .Result
                                Return myFormattedMeasurementItem
                            End If
                    End Select


                    ' Unit formatting
                    ' ---------------

                    ' Unit conversion
                    Dim ScaledValue As Double = Value.Value * ItemFormat.DisplayUnitFactor

                    ' Setting the unit
                    If ItemFormat.DisplayUnit Is Nothing Then
                        ' An unset or blank DisplayUnit falls back to the base unit's symbol; any
                        ' other DisplayUnit is used as written in all three branches below,
                        ' although GetUnitSymbol is still evaluated first and throws for an
                        ' unlisted base unit.
                        .BaseUnit = GetUnitSymbol(.BaseItem.BaseUnit)
                    Else
                        If ItemFormat.DisplayUnit.Trim = "" Then
                            .BaseUnit = GetUnitSymbol(.BaseItem.BaseUnit)
                        Else
                            If GetUnitSymbol(.BaseItem.BaseUnit) = ItemFormat.DisplayUnit Then
                                .BaseUnit = ItemFormat.DisplayUnit
                            ElseIf ItemFormat.DisplayUnit = "R" Then
                                .BaseUnit = ItemFormat.DisplayUnit
                            Else
                                .BaseUnit = ItemFormat.DisplayUnit
                            End If
                        End If
                    End If


                    ' Dealing eventual time bases for all values with a time base
                    ' -----------------------------------------------------------
                    If Value.IsTimeBased Then

                        ' Time-based values are treated as per second, so Minute multiplies by 60
                        ' (0.5 Gy/s gives 30 Gy/min), Hour by 3600 and Millisecond divides by
                        ' 1000, and the postfix is set only for time-based items.
                        If ItemFormat.TimeBase = MeasurementItemFormat.TimeBases.Minute Then
                            ScaledValue *= 60
                            .UnitPostfix = "/min"
                        ElseIf ItemFormat.TimeBase = MeasurementItemFormat.TimeBases.Hour Then
                            ScaledValue *= 3600
                            .UnitPostfix = "/h"
                        ElseIf ItemFormat.TimeBase = MeasurementItemFormat.TimeBases.Millisecond Then
                            ScaledValue /= 1000
                            .UnitPostfix = "/ms"
                        Else
                            ' is already in seconds
                            .UnitPostfix = "/s"
                        End If
                    End If

                    ' Scaling and setting the scaling prefix
                    ' --------------------------------------
                    Dim BaseValue As Double = ScaledValue
                    ' With neither Auto nor Fix scaling, BaseValue stays equal to ScaledValue and
                    ' no prefix is set.
                    Select Case ItemFormat.ScalingType
                        Case MeasurementItemFormat.ScalingTypes.Auto
                            ' Auto scaling for 0|1000[x]
                            AutoScale(BaseValue, .UnitPrefix)

                        Case MeasurementItemFormat.ScalingTypes.Fix
                            ' Fixed scaling
                            BaseValue = ScaledValue / 10 ^ ItemFormat.FixScalingFactor
                            ' FixScalingFactor is used as a power-of-ten exponent, so a factor of
                            ' -3 multiplies the value by 1000 before the matching prefix is set.
                            .UnitPrefix = MeasurementItemFormat.GetScalingPrefix(ItemFormat.FixScalingFactor)
                    End Select

                    ' A zero value returns early because Log10(0) is negative infinity; it prints
                    ' "0" plus the unit, and Auto scaling leaves zero without a prefix.
                    If ScaledValue = 0 Then
                        .ScaledValue = "0"
                        .Unit = .UnitPrefix & .BaseUnit & .UnitPostfix
                        .Result = .ScaledValue & " " & .Unit
                        Return myFormattedMeasurementItem
                    End If

                    ' Scaling the value to the maximum number of digits
                    ' -------------------------------------------------
                    ' Scaling the digits to the allowed number of digits
                    ' --------------------------------------------------
                    Dim mySignificantDigits As Double = 0.0
                    ' mySignificantDigitsNeeded is the number of integer digits: 123.4 gives Log10
                    ' 2.09, which rounds up to 3, and 0.05 gives -1.30, which rounds up to -1,
                    ' meaning one zero after the separator.
                    Dim mySignificantDigitsNeeded As Double = 0.0
                    If BaseValue <> 0 Then
                        mySignificantDigits = Math.Log10(Math.Abs(BaseValue))
                        mySignificantDigitsNeeded = Math.Ceiling(mySignificantDigits)
                    End If
                    ' An exact power of ten has a whole-number logarithm, so 100 gives 2, which is
                    ' raised to 3 to count its digits.
                    If mySignificantDigits = mySignificantDigitsNeeded Then mySignificantDigitsNeeded += 1

                    ' DigitScaling shifts the value so that exactly SignificantDigitCount digits
                    ' lie before the point: 123.4 with 4 digits gives 4 - 3 = 1 and so 1234.
                    Dim DigitScaling As Double = SignificantDigitCount - mySignificantDigitsNeeded

                    ' get the corrected scaled value
                    ' ------------------------------
                    Dim BaseValueCorrected As Long
                    Try
                        ' The Double is converted to a Long, which throws OverflowException when
                        ' the shifted value exceeds the Long range, as happens when a large digit
                        ' count comes from a long value text.
                        BaseValueCorrected = Math.Round(Math.Round(BaseValue * Math.Pow(10, DigitScaling)))
                    Catch Exc As OverflowException
                        ' corrected value can't be retrieved
                        ' some Math.Round functions returns a too big value
                        Try
                            ' With 15 digits the shifted value stays near 10^15, which is inside
                            ' the Long range.
                            SignificantDigitCount = 15
                            DigitScaling = SignificantDigitCount - mySignificantDigitsNeeded
                            BaseValueCorrected = Math.Round(Math.Round(BaseValue * Math.Pow(10, DigitScaling)))
                        Catch ExcWithCorrection As Exception
                            ' the correct value can't be retrieved, even with 15 significant digits
                            ' the item is declared invalid
                            .IsValid = False
                            ' The item is then returned as invalid with Result and Unit unset.
                            Return myFormattedMeasurementItem
                        End Try
                    End Try
                    ' A rounding carry adds one digit in front of the point. For example, 999.96
                    ' with 4 digits rounds to 10000, which is 1000.0 and so has 4 integer digits.
                    If Math.Abs(BaseValueCorrected) >= 10 ^ SignificantDigitCount Then mySignificantDigitsNeeded += 1

                    ' BaseValueString holds the rounded digits with a leading "-" for negatives,
                    ' and myCorrection = 1 skips that sign in every length and substring
                    ' calculation below.
                    Dim ResultStringBuilder As New Text.StringBuilder("")
                    Dim DecimalDigitCount As Integer = ItemFormat.DecimalDigitCount
                    Dim myResultExponent As Integer
                    Dim myMaxDigitCount As Integer = Math.Abs(mySignificantDigitsNeeded)
                    Dim BaseValueString As String = BaseValueCorrected.ToString
                    Dim myCorrection As Int16 = 0
                    If BaseValue < 0 Then myCorrection = 1

                    Dim valueIsZero As Boolean = False
                    ' Below 1 the digits follow "0", the separator and zero padding. For example,
                    ' 0.05 with 3 digits gives 500 and then "0.0500", with 4 decimals allowed. A
                    ' value that rounds up to 1 goes on to the branches below.
                    If Math.Abs(BaseValue) < 1 And mySignificantDigitsNeeded < 1 Then
                        If BaseValue < 0 Then ResultStringBuilder.Append("-")
                        ResultStringBuilder.Append("0")
                        ResultStringBuilder.Append(Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                        ' myMaxDigitCount zeros follow the separator, one for each leading zero
                        ' the logarithm found.
                        ResultStringBuilder.Append("0"c, myMaxDigitCount)
                        ResultStringBuilder.Append(BaseValueString.Substring(myCorrection))
                        ' The exponent here is the count of digits after the separator, 4 in the
                        ' 0.0500 example.
                        myResultExponent = SignificantDigitCount + myMaxDigitCount
                        valueIsZero = True
                    ElseIf myMaxDigitCount > BaseValueString.Length - myCorrection Then
                        ResultStringBuilder.Append(BaseValueString)
                        ResultStringBuilder.Append("0"c, CInt(Math.Abs(DigitScaling)))

                        myResultExponent = 0

                    Else
                        ' Otherwise the first myMaxDigitCount digits form the integer part and the
                        ' rest follow the separator, so 1234 with 3 integer digits becomes "123.4"
                        ' with exponent 4 - 3 = 1.
                        ResultStringBuilder.Append(BaseValueString.Substring(0, myMaxDigitCount + myCorrection))
                        If BaseValueString.Length - myCorrection > myMaxDigitCount Then
                            ResultStringBuilder.Append(Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
                            ResultStringBuilder.Append(BaseValueString.Substring(myMaxDigitCount + myCorrection))
                        End If
                        myResultExponent = SignificantDigitCount - myMaxDigitCount
                        ' Negative exponents are clamped to 0 so that the "F" format below always
                        ' gets a valid precision.
                        If myResultExponent < 0 Then myResultExponent = 0

                    End If

                    ' Formatting the mantissa
                    ' -----------------------
                    DecimalDigitCount = IIf(myResultExponent > ItemFormat.DecimalDigitCount Or myResultExponent < 0, ItemFormat.DecimalDigitCount, myResultExponent)

                    ' The decimal count is the exponent capped by the format's DecimalDigitCount,
                    ' and the text is parsed back in the current culture, so "123.4" with a limit
                    ' of 0 prints "123".
                    Dim myPreFormattedResult As Double = Double.Parse(ResultStringBuilder.ToString)
                    Dim myScaledDoubleString As String
                    ' "G" output is used only when the count is Integer.MaxValue and scaling is
                    ' not Auto; otherwise the fixed-decimal "F" format is used.
                    If (ItemFormat.ScalingType = MeasurementItemFormat.ScalingTypes.Auto) Or Not (ItemFormat.DecimalDigitCount = Integer.MaxValue) Then
                        myScaledDoubleString = "{0:F" & DecimalDigitCount & "}"
                    Else
                        myScaledDoubleString = "{0:G}"
                    End If
                    .ScaledValue = String.Format(myScaledDoubleString, myPreFormattedResult)

                    ' Setting the Unit to the placeholder field
                    ' -----------------------------------------
                    .Unit = .UnitPrefix & .BaseUnit & .UnitPostfix

                    ' The complete formatted value
                    ' ----------------------------
                    .Result = .ScaledValue & " " & .Unit

                End If
            Catch Exc As Exception
                ' Any failure inside the body, including a type mismatch or an unknown unit
                ' symbol, marks the item invalid and is rethrown wrapped with the original as its
                ' inner exception.
                .IsValid = False
                Throw New MeasurementFormatter.MeasurementFormatterException("Value formatting error", Exc)
            End Try


            ' This point is reached after full numeric formatting, or when Value is Nothing and
            ' nothing else was set.
            Return myFormattedMeasurementItem
        End With

    End Function

    ''' <summary>
    ''' Maps a base unit to its printed symbol; Count and None give an empty string, and values not
    ''' listed throw ArgumentException.
    ''' </summary>
    Private Shared Function GetUnitSymbol(ByVal Unit As MeasurementItem.BaseUnits) As String
        Select Case Unit
            Case MeasurementItem.BaseUnits.Ampere
                Return "A"

            Case MeasurementItem.BaseUnits.Candela
                Return "cd"

            Case MeasurementItem.BaseUnits.Count
                Return ""

            Case MeasurementItem.BaseUnits.Gray
                Return "Gy"

            Case MeasurementItem.BaseUnits.Meter
                Return "m"

            Case MeasurementItem.BaseUnits.None
                Return ""

            Case MeasurementItem.BaseUnits.Second
                Return "s"

            Case MeasurementItem.BaseUnits.Hertz
                Return "Hz"

            Case MeasurementItem.BaseUnits.Volt
                Return "V"

            Case Else
                Throw New ArgumentException("No Unit Symbol for this Unit available: " & Unit.ToString)
        End Select

    End Function


    ''' <summary>
    ''' Picks a prefix in steps of 1000 and divides the value to match, so 2500 takes the kilo step;
    ''' bounds are strict, so exactly 1000 stays unprefixed and exactly 0.001 goes to micro.
    ''' </summary>
    Private Shared Sub AutoScale(ByRef Value As Double, ByRef Prefix As String)

        Dim Scaling As MeasurementItemFormat.FixScalings = MeasurementItemFormat.FixScalings.None
        ' Values above 1000^5 are still given tera, so their displayed mantissa exceeds 1000.
        If (Math.Abs(Value) > 1000 ^ 5) Then
            Scaling = MeasurementItemFormat.FixScalings.tera
        ElseIf (Math.Abs(Value) > 1000 ^ 4) Then
            Scaling = MeasurementItemFormat.FixScalings.tera
        ElseIf (Math.Abs(Value) > 1000 ^ 3) Then
            Scaling = MeasurementItemFormat.FixScalings.giga
        ElseIf (Math.Abs(Value) > 1000 ^ 2) Then
            Scaling = MeasurementItemFormat.FixScalings.mega
        ElseIf (Math.Abs(Value) > 1000 ^ 1) Then
            Scaling = MeasurementItemFormat.FixScalings.kilo

        ElseIf (Math.Abs(Value) >= 1) Then
            Scaling = MeasurementItemFormat.FixScalings.None

        ElseIf (Math.Abs(Value) > 1000 ^ -1) Then
            Scaling = MeasurementItemFormat.FixScalings.milli
        ElseIf (Math.Abs(Value) > 1000 ^ -2) Then
            Scaling = MeasurementItemFormat.FixScalings.micro
        ElseIf (Math.Abs(Value) > 1000 ^ -3) Then
            Scaling = MeasurementItemFormat.FixScalings.nano
        ElseIf (Math.Abs(Value) > 1000 ^ -4) Then
            Scaling = MeasurementItemFormat.FixScalings.pico
        ElseIf (Math.Abs(Value) > 1000 ^ -5) Then
            Scaling = MeasurementItemFormat.FixScalings.femto
        ElseIf (Math.Abs(Value) > 1000 ^ -6) Then
            Scaling = MeasurementItemFormat.FixScalings.atto

        ElseIf (Math.Abs(Value) > 0 And Math.Abs(Value) < 1000 ^ -6) Then
            ' Values below 1000^-6 are also given atto, while zero takes the final branch and
            ' stays unprefixed.
            Scaling = MeasurementItemFormat.FixScalings.atto

        ElseIf (Math.Abs(Value) >= 0) Then
            Scaling = MeasurementItemFormat.FixScalings.None

        End If

        ' The enum's numeric value is used as a power-of-ten exponent, so the divisor and the
        ' prefix come from the same value.
        Value /= 10 ^ Scaling
        Prefix = MeasurementItemFormat.GetScalingPrefix(Scaling)
    End Sub

    ''' <summary>
    ''' Wraps formatting errors so that callers see a single exception type, with the original
    ''' failure kept as the inner exception.
    ''' </summary>
    Public Class MeasurementFormatterException
		Inherits Exception

		Public Sub New(ByVal Message As String, ByVal InnerException As System.Exception)
			MyBase.New(Message, InnerException)

		End Sub

	End Class

#Region "Formatting simple values (String)"
    ''' <summary>
    ''' Copies the state flags, type and unit and uses the value's ToString as the text; a Nothing
    ''' value gives an empty Result and leaves ScaledValue unset.
    ''' </summary>
    Private Shared Function FormatSimple(ByVal MyMeasurementItem As MeasurementItem) As FormattedSimpleMeasurementItem
        Dim myFormattedSimpleMeasurementItem As New FormattedSimpleMeasurementItem
        With myFormattedSimpleMeasurementItem
            .IsActive = MyMeasurementItem.IsActive
            .IsValid = MyMeasurementItem.IsValid
            .ItemType = MyMeasurementItem.ItemType
            .BaseUnitEnum = MyMeasurementItem.BaseUnit
            If MyMeasurementItem.Value IsNot Nothing Then
                .Result = MyMeasurementItem.Value.ToString
                .ScaledValue = .Result
            Else
                .Result = ""
            End If
        End With
        Return myFormattedSimpleMeasurementItem
    End Function

    ''' <summary>
    ''' Unlike FormatSimple, this does not copy IsActive or IsValid from the item.
    ''' </summary>
    Private Shared Function FormatBoolean(ByVal MyMeasurementItem As MeasurementItem, ByVal TrueText As String, ByVal FalseText As String) As FormattedSimpleMeasurementItem
        If MyMeasurementItem.Value.GetType IsNot GetType(Boolean) Then Throw New ArgumentException("MeasurementItem value has wrong type")
        Dim myFormattedSimpleMeasurementItem As New FormattedSimpleMeasurementItem
        With myFormattedSimpleMeasurementItem
            .ItemType = MyMeasurementItem.ItemType
            .BaseUnitEnum = MyMeasurementItem.BaseUnit
            ' IIf picks TrueText or FalseText from the Boolean value.
            .Result = (IIf(MyMeasurementItem.Value, TrueText, FalseText))
            .ScaledValue = .Result
        End With
        Return myFormattedSimpleMeasurementItem
    End Function

#End Region

#Region "Language Dependend Labels"
    ' Labels
    ' ======
    Public Shared ReadOnly Property LabelShort(ByVal ItemType As Measurement.ItemTypes) As String
        Get
            ' The lookup uses the enum name as the resource key under the current UI culture, and
            ' a missing short label falls back to LabelLong.
            If My.Resources.ItemShortLabels.ResourceManager.GetString([Enum].GetName(GetType(Measurement.ItemTypes), ItemType)) Is Nothing Then
                Return LabelLong(ItemType)
            Else
                Return My.Resources.ItemShortLabels.ResourceManager.GetString([Enum].GetName(GetType(Measurement.ItemTypes), ItemType))
            End If
        End Get
    End Property

    Public Shared ReadOnly Property LabelLong(ByVal ItemType As Measurement.ItemTypes) As String
        Get
            ' Each fallback calls another property only when the resource that property will read
            ' exists, so the chain always ends, and with no entry in any table the result is the
            ' enum name in square brackets.
            If My.Resources.ItemLongLabels.ResourceManager.GetString([Enum].GetName(GetType(Measurement.ItemTypes), ItemType)) Is Nothing Then
                If My.Resources.ItemShortLabels.ResourceManager.GetString([Enum].GetName(GetType(Measurement.ItemTypes), ItemType)) Is Nothing Then
                    If My.Resources.ItemVeryShortLabels.ResourceManager.GetString([Enum].GetName(GetType(Measurement.ItemTypes), ItemType)) Is Nothing Then
                        Return "[" & [Enum].GetName(GetType(Measurement.ItemTypes), ItemType) & "]"
                    Else
                        Return LabelVeryShort(ItemType)
                    End If

                Else
                    Return LabelShort(ItemType)
                End If
            Else
                Return My.Resources.ItemLongLabels.ResourceManager.GetString([Enum].GetName(GetType(Measurement.ItemTypes), ItemType))
            End If
        End Get
    End Property

    Public Shared ReadOnly Property LabelVeryShort(ByVal ItemType As Measurement.ItemTypes) As String
        Get
            ' A missing very short label falls back to LabelShort, which may in turn fall through
            ' to the long label.
            If My.Resources.ItemVeryShortLabels.ResourceManager.GetString([Enum].GetName(GetType(Measurement.ItemTypes), ItemType)) Is Nothing Then
                Return LabelShort(ItemType)
            Else
                Return My.Resources.ItemVeryShortLabels.ResourceManager.GetString([Enum].GetName(GetType(Measurement.ItemTypes), ItemType))
            End If
        End Get
    End Property

#End Region
End Class
