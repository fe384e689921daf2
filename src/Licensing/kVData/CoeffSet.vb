' Fixed-size coefficient grids of doubles with zero-based (row, column) indexers: CoeffAClass is 7
' rows of 6, CoeffBClass 5 rows of 7, CoeffDClass 4 rows of 4 and CoeffEClass one row of 7. A grid
' indexer checks the row, picks the matching public line object and hands the column to that
' line's indexer, which checks the column and maps it to a named field. Both checks throw an
' Exception with "parameter out of range", so a bad row fails before any line is reached and a bad
' column fails inside the line. Lines are created with their grid, so a new grid reads 0.0
' everywhere.
Namespace kVData

''' <summary>
''' Seven lines of six: row r selects CoeffLine(r+1) and column c selects value(c+1), so this(2, 5)
''' is CoeffLine3.value6.
''' </summary>
Public Class CoeffAClass
    Public CoeffLine1 As New CoeffLine6Vals
    Public CoeffLine2 As New CoeffLine6Vals
    Public CoeffLine3 As New CoeffLine6Vals
    Public CoeffLine4 As New CoeffLine6Vals
    Public CoeffLine5 As New CoeffLine6Vals
    Public CoeffLine6 As New CoeffLine6Vals
    Public CoeffLine7 As New CoeffLine6Vals

    Default Public Property Value(ByVal line As Integer, ByVal col As Integer) As Double
        Get
            ' This check is what keeps l from staying Nothing, since the Select Case below has no
            ' Case Else.
            If line < 0 Or line > 6 Then
                Throw New Exception("parameter out of range")
            End If
            Dim l As CoeffLine6Vals = Nothing
            Select Case line
                Case 0
                    l = CoeffLine1
                Case 1
                    l = CoeffLine2
                Case 2
                    l = CoeffLine3
                Case 3
                    l = CoeffLine4
                Case 4
                    l = CoeffLine5
                Case 5
                    l = CoeffLine6
                Case 6
                    l = CoeffLine7
            End Select
            ' Column range 0 to 5 is enforced by CoeffLine6Vals, so (0, 6) throws there after the
            ' row has passed.
            Return l.Value(col)
        End Get
        Set(ByVal value As Double)
            ' Same row check and mapping as the getter, so a value written at (r, c) reads back at
            ' (r, c).
            If line < 0 Or line > 6 Then
                Throw New Exception("parameter out of range")
            End If
            Dim l As CoeffLine6Vals = Nothing
            Select Case line
                Case 0
                    l = CoeffLine1
                Case 1
                    l = CoeffLine2
                Case 2
                    l = CoeffLine3
                Case 3
                    l = CoeffLine4
                Case 4
                    l = CoeffLine5
                Case 5
                    l = CoeffLine6
                Case 6
                    l = CoeffLine7
            End Select
            ' l refers to the grid's own line object, so the write is also visible through the
            ' matching public CoeffLine field.
            l.Value(col) = value
        End Set
    End Property
End Class

''' <summary>
''' Five lines of seven: rows 0 to 4 and columns 0 to 6, so this(4, 6) is CoeffLine5.value7.
''' </summary>
Public Class CoeffBClass
    Public CoeffLine1 As New CoeffLine7Vals
    Public CoeffLine2 As New CoeffLine7Vals
    Public CoeffLine3 As New CoeffLine7Vals
    Public CoeffLine4 As New CoeffLine7Vals
    Public CoeffLine5 As New CoeffLine7Vals
    Default Public Property Value(ByVal line As Integer, ByVal col As Integer) As Double
        Get
            ' Only rows 0 to 4 exist here; row 5 throws although CoeffAClass would accept it.
            If line < 0 Or line > 4 Then
                Throw New Exception("parameter out of range")
            End If
            Dim l As CoeffLine7Vals = Nothing
            Select Case line
                Case 0
                    l = CoeffLine1
                Case 1
                    l = CoeffLine2
                Case 2
                    l = CoeffLine3
                Case 3
                    l = CoeffLine4
                Case 4
                    l = CoeffLine5
            End Select
            ' Columns 0 to 6 are checked by CoeffLine7Vals.
            Return l.Value(col)
        End Get
        Set(ByVal value As Double)
            If line < 0 Or line > 4 Then
                Throw New Exception("parameter out of range")
            End If
            Dim l As CoeffLine7Vals = Nothing
            Select Case line
                Case 0
                    l = CoeffLine1
                Case 1
                    l = CoeffLine2
                Case 2
                    l = CoeffLine3
                Case 3
                    l = CoeffLine4
                Case 4
                    l = CoeffLine5
            End Select
            l.Value(col) = value
        End Set
    End Property
End Class

''' <summary>
''' Four lines of four: this(3, 0) is CoeffLine4.value1, and row or column 4 throws.
''' </summary>
Public Class CoeffDClass
    Public CoeffLine1 As New CoeffLine4Vals
    Public CoeffLine2 As New CoeffLine4Vals
    Public CoeffLine3 As New CoeffLine4Vals
    Public CoeffLine4 As New CoeffLine4Vals

    Default Public Property Value(ByVal line As Integer, ByVal col As Integer) As Double
        Get
            If line < 0 Or line > 3 Then
                Throw New Exception("parameter out of range")
            End If
            Dim l As CoeffLine4Vals = Nothing
            Select Case line
                Case 0
                    l = CoeffLine1
                Case 1
                    l = CoeffLine2
                Case 2
                    l = CoeffLine3
                Case 3
                    l = CoeffLine4
            End Select
            ' CoeffLine4Vals rejects columns outside 0 to 3.
            Return l.Value(col)
        End Get
        Set(ByVal value As Double)
            If line < 0 Or line > 3 Then
                Throw New Exception("parameter out of range")
            End If
            Dim l As CoeffLine4Vals = Nothing
            Select Case line
                Case 0
                    l = CoeffLine1
                Case 1
                    l = CoeffLine2
                Case 2
                    l = CoeffLine3
                Case 3
                    l = CoeffLine4
            End Select
            l.Value(col) = value
        End Set
    End Property
End Class

''' <summary>
''' Single line of seven read with one index, so this(6) is CoeffLine1.value7; the range check lives
''' only in CoeffLine7Vals.
''' </summary>
Public Class CoeffEClass
    Public CoeffLine1 As New CoeffLine7Vals

    Default Public Property Value(ByVal col As Integer) As Double
        Get
            Return Me.CoeffLine1.Value(col)
        End Get
        Set(ByVal value As Double)
            Me.CoeffLine1.Value(col) = value
        End Set
    End Property
End Class

''' <summary>
''' Four doubles with one-based field names behind a zero-based indexer; each field is serialized as
''' an XML attribute of the same name.
''' </summary>
Public Class CoeffLine4Vals
    <Xml.Serialization.XmlAttribute("value1")> Public value1 As Double
    <Xml.Serialization.XmlAttribute("value2")> Public value2 As Double
    <Xml.Serialization.XmlAttribute("value3")> Public value3 As Double
    <Xml.Serialization.XmlAttribute("value4")> Public value4 As Double

    Default Public Property Value(ByVal col As Integer) As Double
        Get
            ' The range check precedes the Select Case, so every column reaching it has a matching
            ' Case.
            If col < 0 Or col > 3 Then Throw New Exception("parameter out of range")
            Select Case col
                Case 0
                    Return value1
                Case 1
                    Return value2
                Case 2
                    Return value3
                Case 3
                    Return value4
            End Select
        End Get
        Set(ByVal value As Double)
            ' Same range check on write, so an out-of-range column changes no field.
            If col < 0 Or col > 3 Then Throw New Exception("parameter out of range")
            Select Case col
                Case 0
                    value1 = value
                Case 1
                    value2 = value
                Case 2
                    value3 = value
                Case 3
                    value4 = value
            End Select
        End Set
    End Property
End Class

''' <summary>
''' Six doubles, columns 0 to 5 mapped to value1 to value6; these form the CoeffAClass lines.
''' </summary>
Public Class CoeffLine6Vals
    <Xml.Serialization.XmlAttribute("value1")> Public value1 As Double
    <Xml.Serialization.XmlAttribute("value2")> Public value2 As Double
    <Xml.Serialization.XmlAttribute("value3")> Public value3 As Double
    <Xml.Serialization.XmlAttribute("value4")> Public value4 As Double
    <Xml.Serialization.XmlAttribute("value5")> Public value5 As Double
    <Xml.Serialization.XmlAttribute("value6")> Public value6 As Double
    Default Public Property Value(ByVal col As Integer) As Double
        Get
            ' Rejects col outside 0 to 5 before the Select Case is reached.
            If col < 0 Or col > 5 Then Throw New Exception("parameter out of range")
            Select Case col
                Case 0
                    Return value1
                Case 1
                    Return value2
                Case 2
                    Return value3
                Case 3
                    Return value4
                Case 4
                    Return value5
                Case 5
                    Return value6
            End Select
        End Get
        Set(ByVal value As Double)
            If col < 0 Or col > 5 Then Throw New Exception("parameter out of range")
            Select Case col
                Case 0
                    value1 = value
                Case 1
                    value2 = value
                Case 2
                    value3 = value
                Case 3
                    value4 = value
                Case 4
                    value5 = value
                Case 5
                    value6 = value
            End Select
        End Set
    End Property
End Class

''' <summary>
''' Seven doubles, columns 0 to 6 mapped to value1 to value7; these form the CoeffBClass lines and
''' the single CoeffEClass line.
''' </summary>
Public Class CoeffLine7Vals
    <Xml.Serialization.XmlAttribute("value1")> Public value1 As Double
    <Xml.Serialization.XmlAttribute("value2")> Public value2 As Double
    <Xml.Serialization.XmlAttribute("value3")> Public value3 As Double
    <Xml.Serialization.XmlAttribute("value4")> Public value4 As Double
    <Xml.Serialization.XmlAttribute("value5")> Public value5 As Double
    <Xml.Serialization.XmlAttribute("value6")> Public value6 As Double
    <Xml.Serialization.XmlAttribute("value7")> Public value7 As Double
    Default Public Property Value(ByVal col As Integer) As Double
        Get
            ' Rejects col outside 0 to 6, so col 7 throws instead of returning a default.
            If col < 0 Or col > 6 Then Throw New Exception("parameter out of range")
            Select Case col
                Case 0
                    Return value1
                Case 1
                    Return value2
                Case 2
                    Return value3
                Case 3
                    Return value4
                Case 4
                    Return value5
                Case 5
                    Return value6
                Case 6
                    Return value7
            End Select
        End Get
        Set(ByVal value As Double)
            ' Same check on write, so a bad column leaves all seven fields unchanged.
            If col < 0 Or col > 6 Then Throw New Exception("parameter out of range")
            Select Case col
                Case 0
                    value1 = value
                Case 1
                    value2 = value
                Case 2
                    value3 = value
                Case 3
                    value4 = value
                Case 4
                    value5 = value
                Case 5
                    value6 = value
                Case 6
                    value7 = value
            End Select
        End Set
    End Property
End Class

End Namespace
