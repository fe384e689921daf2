'''<summary>
'''  Collection of kV-correction coefficients
'''</summary>
'''<remarks>
'''  This class is used to store and to handle the coefficients for kV and DAP correction.
'''  From the tube-ID and the required kV value the coefficient array can be selected. Then
'''  the actual kV result can be corrected using the estimated kV value. The same procedure
'''  is used to correct the DAP readback.
'''  Additionally the class includes all properties of the KMX sensors requested by the
'''  DetectorControl.
'''  The class is also suited to store the measurement parameters and the settings of the
''' Detector Control sections "Tube list" and "Sensor settings (kV)".
'''</remarks>
''' <summary>
''' A kVCoefficientSet is both a comparer and a comparable item. Compare never reads Me, so any
''' instance can be passed to List.Sort as the comparer. Sets sort by anode, then filter, then tube
''' ID, then name.
''' </summary>
Public Class kVCoefficientSet
    Implements System.Collections.Generic.IComparer(Of kVCoefficientSet), IComparable, IComparable(Of kVCoefficientSet)

    '''<summary>
    '''  Defines the origin of the kV coefficient list
    '''</summary>
    Public Enum DefinitionSources
        ''' <summary>
        ''' FromFlash has the value 0, so a new instance reports FromFlash until DefinitionSource is
        ''' set.
        ''' </summary>
        FromFlash     'Copied from coefficients stored in KMX flash
        Userdefined   'Defined by user and/or calculation
    End Enum

    '''<summary>
    '''  Available anode/filter materials
    '''</summary>
    Public Enum AnodeFilterID
        ''' <summary>
        ''' Unknown has the value 0, so it is the anode and filter of a new instance and sorts
        ''' before every named material. The member order below is the sort order used by Compare.
        ''' </summary>
        Unknown
        Mo
        Rh
        W
        Al
        Ag
        Pd
        Cu
    End Enum

    '''<summary>
    '''  Defines the measurement modality
    '''</summary>
    Public Enum Modality
        ''' <summary>
        ''' RadFlu has the value 0 and is the ModalityType of a new instance.
        ''' </summary>
        RadFlu
        Mammo
        Other
    End Enum

#Region "Additional definitions for the sensor settings for KMX's"
    ''---------Fast rel.final kV filter (thV, thxf, xfs, xfr)
    ''Iteration max kV filter(IterMax)
    ''Parameters used for kV measurement
    'Iteration max kV filter
    Private _iterMax As Long
    Public Property IterMax As Long
        Get
            Return _iterMax
        End Get
        Set(ByVal value As Long)
            _iterMax = value
        End Set
    End Property

    'Intelligent kV threshold (V)
    Private _thV As Double
    Public Property thV As Double
        Get
            Return _thV
        End Get
        Set(ByVal value As Double)
            _thV = value
        End Set
    End Property

    'Intelligent xf threshold (Volt/Sample): Slope of the first welding
    Private _thxf As Double
    Public Property thxf As Double
        Get
            Return _thxf
        End Get
        Set(ByVal value As Double)
            _thxf = value
        End Set
    End Property

    'Slope of the welds in the intelligent filter: proportion of the slope in the second welding with respect to the first welding 

    Private _xfs As Double
    Public Property xfs As Double
        Get
            Return _xfs
        End Get
        Set(ByVal value As Double)
            _xfs = value
        End Set
    End Property

    Private _xfr As Double
    Private _xmax As Double
    Private _xmin As Double
    Public Property xfr As Double
        Get
            Return _xfr
        End Get
        Set(ByVal value As Double)
            _xfr = value
        End Set
    End Property

    Public Property xmax As Double
        Get
            Return _xmax
        End Get
        Set(ByVal value As Double)
            _xmax = value
        End Set
    End Property

    Public Property xmin As Double
        Get
            Return _xmin
        End Get
        Set(ByVal value As Double)
            _xmin = value
        End Set
    End Property

    '---Suddenly change in magnitude (Vsw, V1sw, xsw)
    Private _Vstart As Double
    Public Property Vstart As Double
        Get
            Return _Vstart
        End Get
        Set(ByVal value As Double)
            _Vstart = value
        End Set
    End Property
    Private _Vmin As Double
    Public Property Vmin As Double
        Get
            Return _Vmin
        End Get
        Set(ByVal value As Double)
            _Vmin = value
        End Set
    End Property
    Private _Vmax As Double
    Public Property Vmax As Double
        Get
            Return _Vmax
        End Get
        Set(ByVal value As Double)
            _Vmax = value
        End Set
    End Property

    Private _Vsw As Double
    Public Property Vsw As Double
        Get
            Return _Vsw
        End Get
        Set(ByVal value As Double)
            _Vsw = value
        End Set
    End Property

    Private _V1sw As Double
    Public Property V1sw As Double
        Get
            Return _V1sw
        End Get
        Set(ByVal value As Double)
            _V1sw = value
        End Set
    End Property

    Private _xsw As Double
    Public Property xsw As Double
        Get
            Return _xsw
        End Get
        Set(ByVal value As Double)
            _xsw = value
        End Set
    End Property

    Private _gain As Double
    Public Property Gain As Double
        Get
            Return _gain
        End Get
        Set(ByVal value As Double)
            _gain = value
        End Set
    End Property

    'time limit  
    Private _timeLimit As Double
    Public Property TimeLimit As Double
        Get
            Return _timeLimit
        End Get
        Set(ByVal value As Double)
            _timeLimit = value
        End Set
    End Property

    Private _percent1 As Double
    Public Property Percent1 As Double
        Get
            Return _percent1
        End Get
        Set(ByVal value As Double)
            _percent1 = value
        End Set
    End Property
    'Number of slow sample 
    Private _slowSamples As Double

    Public Property SlowSamples As Double
        Get
            Return _slowSamples
        End Get
        Set(ByVal value As Double)
            _slowSamples = value
        End Set
    End Property

    Private _minSampleCount As Integer
    ''' <summary>
    ''' Minimum number of samples requested (usually = 27)
    ''' </summary>
    Public Property MinSampleCount As Integer
        Get
            Return _minSampleCount
        End Get
        Set(ByVal value As Integer)
            ' No check is made here. Zero or negative counts are stored as given.
            _minSampleCount = value
        End Set
    End Property

#End Region

    'The structure contains:
    '   ). arrays that contain the coefficients
    Private _a1(7, 7) As Double
    Private _a2(7, 7) As Double
    Private _b1(7, 7) As Double
    Private _b2(7, 7) As Double
    Private _e(7, 7) As Double
    Private _a3(7, 7) As Double
    Private _ad(7, 7) As Double
    Private _dd(7, 7) As Double

    ''' <summary>
    ''' Each backing array starts as 8 by 8, with indices 0 to 7 in both dimensions. The setters
    ''' store the caller's array reference without checking its size or copying it. Later changes
    ''' the caller makes to that array show up in this set, and a wrongly sized array is accepted.
    ''' </summary>
    Public Property a1 As Double(,)
        Get
            Return _a1
        End Get
        Set(ByVal value As Double(,))
            _a1 = value
        End Set
    End Property

    Public Property a2 As Double(,)
        Get
            Return _a2
        End Get
        Set(ByVal value As Double(,))
            _a2 = value
        End Set
    End Property

    Public Property b1 As Double(,)
        Get
            Return _b1
        End Get
        Set(ByVal value As Double(,))
            _b1 = value
        End Set
    End Property

    Public Property b2 As Double(,)
        Get
            Return _b2
        End Get
        Set(ByVal value As Double(,))
            _b2 = value
        End Set
    End Property

    Public Property e As Double(,)
        Get
            Return _e
        End Get
        Set(ByVal value As Double(,))
            _e = value
        End Set
    End Property

    Public Property a3 As Double(,)
        Get
            Return _a3
        End Get
        Set(ByVal value As Double(,))
            _a3 = value
        End Set
    End Property

    Public Property ad As Double(,)
        Get
            Return _ad
        End Get
        Set(ByVal value As Double(,))
            _ad = value
        End Set
    End Property

    Public Property dd As Double(,)
        Get
            Return _dd
        End Get
        Set(ByVal value As Double(,))
            _dd = value
        End Set
    End Property

    ''---------
    Private _legalMeasurement As Boolean
    Private _internalID As Integer
    Private _iconID As Integer
    Private _name As String
    Private _description As String
    Private _definitionSource As DefinitionSources
    Private _modalityType As Modality
    Private _standardSet As Boolean
    Private _anode As AnodeFilterID
    Private _filter As AnodeFilterID
    Private _tubeID As Integer
    Private _kVPolynomFactorA As Double
    Private _kVPolynomFactorB As Double
    Private _kVPolynomFactorC As Double
    Private _doseCorrectionFactor As Double
    Private _doseCorrectionLevel As Integer
    Private _triggerLevel As Integer
    Private _HvlCorrectionFactorA As Double
    Private _HvlCorrectionFactorB As Double
    Private _HvlCorrectionFactorC As Double

    ''' <summary>
    '''   Returns or defines the definition source of the coefficient set
    ''' </summary>
    Public Property DefinitionSource As DefinitionSources
        Get
            Return _definitionSource
        End Get
        Set(value As DefinitionSources)
            _definitionSource = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the name (short description) of the set
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the long description of the coefficient set
    ''' </summary>
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the anode material
    ''' </summary>
    Public Property Anode As AnodeFilterID
        Get
            Return _anode
        End Get
        Set(value As AnodeFilterID)
            _anode = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the filter material
    ''' </summary>
    Public Property Filter As AnodeFilterID
        Get
            Return _filter
        End Get
        Set(value As AnodeFilterID)
            _filter = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the internal tube-ID
    ''' </summary>
    ''' <remarks>
    ''' Available IDs:
    ''' <ul>
    ''' <li>-1 - not defined (default)</li>
    ''' <li>0 - General purpose tube</li>
    ''' <li>1 - <see cref="Name"/></li>
    ''' <li>2 - GE mammo tube</li>
    ''' </ul>
    ''' </remarks>
    Public Property TubeID As Integer
        Get
            Return _tubeID
        End Get
        Set(value As Integer)
            _tubeID = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the measurement modality
    ''' </summary>
    Public Property ModalityType As Modality
        Get
            Return _modalityType
        End Get
        Set(value As Modality)
            _modalityType = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the measurement mode of the set
    ''' </summary>
    ''' <remarks>
    ''' If <c>true</c> the set is defined during a dose measurement where Vkvp_base = 81kV,
    ''' HVL-Al = 1.0mm, Q &lt; 1.0mAs
    ''' </remarks>
    Public Property LegalMeasurement As Boolean
        Get
            Return _legalMeasurement
        End Get
        Set(value As Boolean)
            _legalMeasurement = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the internal ID of the set.
    ''' </summary>
    ''' <remarks>
    ''' This ID can be even negative if no ID number has been assigned so far.
    ''' </remarks>
    Public Property InternalID As Integer
        Get
            Return _internalID
        End Get
        Set(value As Integer)
            _internalID = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the type of set
    ''' </summary>
    ''' <remarks>
    ''' If <c>false</c> the set is user defined or calculated
    ''' </remarks>
    Public Property StandardSet As Boolean
        Get
            Return _standardSet
        End Get
        Set(value As Boolean)
            _standardSet = value
        End Set
    End Property

    ''' <summary>
    '''   Returns or defines the icon ID of the set
    ''' </summary>
    ''' <remarks>
    ''' This icon will be used onthe foreground to represent the set in the graphic and
    ''' other applications.
    ''' </remarks>
    Public Property IconID As Integer
        Get
            Return _iconID
        End Get
        Set(value As Integer)
            _iconID = value
        End Set
    End Property

    ''' <summary>
    '''   Returns the coeffcient set to the given internal set-ID (<paramref name="searchID"/>)
    '''   from the list
    ''' </summary>
    ''' <param name="listItems">
    '''   List of coefficient sets
    ''' </param>
    ''' <param name="searchID">
    '''   Required internal coefficient set ID
    ''' </param>
    ''' <returns>
    '''   The according coefficient set if found or <c>Nulls/nothing</c> otherwise
    ''' </returns>
    Public Shared Function FindIdInList(listItems As IList(Of kVCoefficientSet),
                                        searchID As Integer) As kVCoefficientSet

        ' A null list and an empty list both give Nothing, the same result as "not found". A
        ' Nothing element inside the list throws when its InternalID is read.
        If listItems Is Nothing Then Return Nothing
        If listItems.Count = 0 Then Return Nothing

        For Each coeffSet As kVCoefficientSet In listItems
            ' Only the first set with this ID is returned, and later duplicates are never reached.
            ' Unassigned IDs may be negative, so a search for a negative ID can return any set
            ' that shares that value.
            If (coeffSet.InternalID = searchID) Then Return coeffSet
        Next
        Return Nothing
    End Function

    ''' <summary>
    '''   Returns the standard coeffcient set from the given list
    ''' </summary>
    ''' <param name="listItems">
    '''   List of coefficient sets
    ''' </param>
    ''' <returns>
    '''   The according coefficient set if found or <c>Nulls/nothing</c> otherwise
    ''' </returns>
    Public Shared Function FindStandardInList(listItems As IList(Of kVCoefficientSet)) _
                           As kVCoefficientSet
        If listItems Is Nothing Then Return Nothing
        If listItems.Count = 0 Then Return Nothing

        For Each coeffSet As kVCoefficientSet In listItems
            ' Only the first set with StandardSet = True is returned. Nothing here keeps a list to
            ' a single standard set, so list order decides which one wins.
            If (coeffSet.StandardSet) Then Return coeffSet
        Next
        Return Nothing
    End Function

    ''' <summary>
    '''   Returns the tube-name depending on the ID and the name
    ''' </summary>
    ''' <returns>
    '''   Either a predefined string or the tube's name
    ''' </returns>
    Public ReadOnly Property TubeName() As String
        Get
            ' A new instance has TubeID 0, so TubeName gives "General" until TubeID is set.
            Return GetTubeName(TubeID, Name)
        End Get
    End Property

    ''' <summary>
    '''   Returns the non-modality bound name for a given pair of tube ID and tube name
    ''' </summary>
    ''' <param name="TubeID">
    '''   Internal tube-ID (-1 = unidentified, 0 = general tube, 1 = <see cref="Name"/> tube,
    '''   2 = special case for GE mammography tubes
    ''' </param>
    ''' <param name="TubeName">
    '''   The tube's name (<c>Nothing/null</c> or empty string is considered as
    '''   <c>"./."</c>)
    ''' </param>
    ''' <returns>
    '''   Either a predefined string or the given tube name
    ''' </returns>
    Public Shared Function GetTubeName(TubeID As Integer, TubeName As String) _
                           As String
        Dim result As String = ""
        ' A whitespace-only name counts as blank. The "./." replacement matters only for TubeID 1;
        ' every other ID ignores the name. A non-blank name is returned untrimmed. TubeName is
        ' passed ByVal, so the replacement is not seen by the caller.
        If (TubeName Is Nothing) OrElse (TubeName.Trim = "") Then TubeName = "./."

        Select Case TubeID
            ' Only -1 gives "Undefined". The constructor does not set TubeID to -1.
            Case -1 : result = "Undefined"
            Case 0 : result = "General"
            Case 1 : result = TubeName
            Case 2 : result = "GE"
            ' Any other ID, including other negative values, is shown by number. For example,
            ' TubeID 5 gives "Tube ID 5" and TubeID -2 gives "Tube ID -2".
            Case Else : result = "Tube ID " & TubeID
        End Select

        Return result
    End Function

    Public Property kVPolynomFactorA() As Double
        Get
            Return _kVPolynomFactorA
        End Get
        Set(ByVal Value As Double)
            _kVPolynomFactorA = Value
        End Set
    End Property
    Public Property kVPolynomFactorB() As Double
        Get
            Return _kVPolynomFactorB
        End Get
        Set(ByVal Value As Double)
            _kVPolynomFactorB = Value
        End Set
    End Property
    Public Property kVPolynomFactorC() As Double
        Get
            Return _kVPolynomFactorC
        End Get
        Set(ByVal Value As Double)
            _kVPolynomFactorC = Value
        End Set
    End Property

    Public Property DoseCorrectionFactor() As Double
        Get
            Return _doseCorrectionFactor
        End Get
        Set(ByVal value As Double)
            _doseCorrectionFactor = value
        End Set
    End Property
    Public Property DoseCorrectionLevel() As Integer
        Get
            Return _doseCorrectionLevel
        End Get
        Set(ByVal Value As Integer)
            _doseCorrectionLevel = Value
        End Set
    End Property

    Public Property TriggerLevel() As Integer
        Get
            Return _triggerLevel
        End Get
        Set(ByVal Value As Integer)
            _triggerLevel = Value
        End Set
    End Property

    Public Property HvlCorrectionFactorA() As Double
        Get
            Return _HvlCorrectionFactorA
        End Get
        Set(ByVal Value As Double)
            _HvlCorrectionFactorA = Value
        End Set
    End Property
    Public Property HvlCorrectionFactorB() As Double
        Get
            Return _HvlCorrectionFactorB
        End Get
        Set(ByVal Value As Double)
            _HvlCorrectionFactorB = Value
        End Set
    End Property
    Public Property HvlCorrectionFactorC() As Double
        Get
            Return _HvlCorrectionFactorC
        End Get
        Set(ByVal Value As Double)
            _HvlCorrectionFactorC = Value
        End Set
    End Property

    ''' <summary>
    '''   Compares this with another kV data set
    ''' </summary>
    ''' <param name="x">
    '''   The first coefficient set for comparison
    ''' </param>
    ''' <param name="y">
    '''   The second coefficient set for comparison
    ''' </param>
    ''' <returns>
    '''   <list type="bullet">
    '''   <listheader>
    '''   The method returns one of three values:
    '''   </listheader>
    '''   <item><c> 0</c>
    '''   If both objects are equal
    '''   </item>
    '''   <item><c>1</c> 
    '''   If the first object has a 'higher' sorting position (e.g. 'higher' Tube-ID)
    '''   than the second one.
    '''   </item>
    '''   <item><c>-1</c>
    '''   If the first object has a 'lower' sorting position than the second one.
    '''   </item>
    '''   </list>
    ''' </returns>
    ''' <seealso cref="IComparer"/>
    Public Function Compare(x As kVCoefficientSet, y As kVCoefficientSet) As Integer _
                     Implements System.Collections.Generic.IComparer(Of kVCoefficientSet).Compare

        ' Compare the whole object or ...
        If (x Is y) Then Return 0 ' ... the object references are equal

        ' If x and y are different references, both must be non-null, because the anode check
        ' below reads x.Anode and y.Anode. Only the case where both are Nothing returns 0 without
        ' touching them. Two sets with the same anode, filter, tube ID and name compare as 0 even
        ' when their coefficients differ. List.Sort is not stable, so the order of such sets may
        ' change.
        Dim result As Integer

        ' Compare coefficient sets by the anode (int)
        If (x.Anode > y.Anode) Then Return 1
        ' Anode and filter are compared by their enum values. Reordering or inserting members in
        ' AnodeFilterID therefore changes the sort order of every list.
        If (x.Anode < y.Anode) Then Return -1

        ' Compare by the filter
        If (x.Filter > y.Filter) Then Return 1
        If (x.Filter < y.Filter) Then Return -1

        ' Compare by the tube ID
        If (x.TubeID > y.TubeID) Then Return 1
        If (x.TubeID < y.TubeID) Then Return -1

        ' Compare the names ...
        result = String.Compare(x.Name, y.Name)
        ' String.Compare is culture-sensitive and case-sensitive. It may return values other than
        ' -1 and 1, so callers should test only the sign. A Nothing name sorts before any non-null
        ' name, and two Nothing names compare equal.
        If (result <> 0) Then Return result

        Return 0    ' Last chance for equality
    End Function

    Public Function CompareTo(obj As Object) As Integer _
                    Implements System.IComparable.CompareTo
        ' DirectCast throws InvalidCastException for any object that is not a kVCoefficientSet.
        ' Nothing passes the cast and then fails in Compare, because Me is never Nothing.
        Return CompareTo(DirectCast(obj, kVCoefficientSet))
    End Function

    Public Function CompareTo(other As kVCoefficientSet) As Integer Implements IComparable(Of kVCoefficientSet).CompareTo
        ' Me is passed as x, so a positive result means this set sorts after other.
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' MemberwiseClone is a shallow copy. The eight coefficient arrays (a1 to dd) are shared
    ''' between the clone and the original, so writing clone.a1(0, 0) also changes the original. To
    ''' edit one copy on its own, assign it new arrays.
    ''' </summary>
    Public Function Clone() As kVCoefficientSet
        Return DirectCast(MemberwiseClone(), kVCoefficientSet)
    End Function
End Class
