' Models screen layouts made of a column count, a row count and a list of items, each pairing a
' measurement item type with foreground and background colours. It keeps such layouts in an
' observable collection that can be written to XML and read back. A profile's identity is its
' Guid, which both equality paths compare through its hash code. The collection caches the
' distinct item types used across all profiles and empties that cache whenever the collection
' itself changes. Cloning at every level produces independent copies, and cloned profiles get
' fresh Guids and lose their default and predefined flags.
Imports System.Collections.ObjectModel

''' <summary>
''' Represents a profile for a complex Wpf user display control
''' </summary>
''' <remarks></remarks>
Public Class DisplayProfile
    Implements ICloneable
    Implements IEqualityComparer
    Implements IEquatable(Of DisplayProfile)

    Private _rowCount As Integer
    Private _columnCount As Integer
    Private _name As String
    Private _predefined As Boolean
    Private _default As Boolean
    Private _fields As New List(Of DisplayProfileItem)
    ''' <summary>
    ''' A new Guid is created on every construction, including inside Clone. The Guid constructor
    ''' overwrites it, and so does XmlSerializer through the public Guid property when it reads a
    ''' file.
    ''' </summary>
    Private _guid As System.Guid = System.Guid.NewGuid

    ''' <summary>
    ''' Returns or set a guid (identifier) used as key within the DisplayProfileList list whith it's values.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Guid As System.Guid
        Get
            Return _guid
        End Get
        Set(value As System.Guid)
            _guid = value
        End Set
    End Property

    Public Property DefaultProfile As Boolean
        Get
            Return _default
        End Get
        Set(value As Boolean)
            _default = value
        End Set
    End Property
    Public Property ColumnCount As Integer
        Get
            Return _columnCount
        End Get
        Set(value As Integer)
            _columnCount = value
        End Set
    End Property
    Public Property Fields As List(Of DisplayProfileItem)
        Get
            Return _fields
        End Get
        Set(value As List(Of DisplayProfileItem))
            _fields = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property
    Public Property Predefined As Boolean
        Get
            Return _predefined
        End Get
        Set(value As Boolean)
            _predefined = value
        End Set
    End Property
    Public Property RowCount As Integer
        Get
            Return _rowCount
        End Get
        Set(value As Integer)
            _rowCount = value
        End Set
    End Property

    ''' <summary>
    ''' Scans Fields in order and stops at the first item of the given type; an empty Fields list
    ''' gives False.
    ''' </summary>
    Public Function FieldsContainItemType(ItemType As Measurement.ItemTypes) As Boolean
        For Each profileItem As DisplayProfileItem In Me.Fields
            If profileItem.ItemType = ItemType Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A string representation of the object.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' For Name "Main", DefaultProfile True and a 3 by 2 grid this yields "Main --- (Default
        ' Profil) 3x2"; without the flag the middle text is left out.
        Dim defaultProfileString As String = ""
        If DefaultProfile = True Then
            defaultProfileString = "(Default Profil) "
        End If
        Return _name & " --- " & defaultProfileString & CStr(ColumnCount) & "x" & RowCount
    End Function

    ''' <summary>
    ''' Returns a cloned object of this instance as on objecte type.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Each item is cloned, so editing the copy's Fields never touches this profile's items.
        Dim fields As New List(Of DisplayProfileItem)
        For Each field As DisplayProfileItem In Me.Fields
            fields.Add(CType(field.Clone, DisplayProfileItem))
        Next
        ' The parameterless constructor gives the copy a new Guid, so it does not compare equal to
        ' its source.
        Dim newObj As New DisplayProfile
        With newObj
            .ColumnCount = Me.ColumnCount
            ' A copy is never flagged as default or predefined, even when this profile is.
            .DefaultProfile = False
            .Fields = fields
            .Name = Me.Name
            .Predefined = False
            .RowCount = Me.RowCount
        End With
        Return newObj
    End Function

    ''' <summary>
    ''' Creates a new instance of a DisplayProfile and sets it's guid to the specified value.
    ''' </summary>
    ''' <param name="Guid"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Guid As System.Guid)
        _guid = Guid
    End Sub
    Public Sub New()
    End Sub

#Region "Designer Properties"

    ''' <summary>
    ''' Throws ArgumentException when the runtime types differ. Otherwise two objects are equal when
    ''' their Guid hash codes match, and both must be DisplayProfile instances for the cast in
    ''' GetHashCode to succeed.
    ''' </summary>
    Public Shadows Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer.Equals
        If x.GetType IsNot y.GetType() Then
            Throw New ArgumentException("x and y mustnot have different types.")
        End If
        If Me.GetHashCode(x) = Me.GetHashCode(y) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Hashes only the Guid, so profiles with identical content but different Guids hash
    ''' differently.
    ''' </summary>
    Public Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer.GetHashCode
        Dim source As DisplayProfile = CType(obj, DisplayProfile)
        Return source.Guid.GetHashCode
    End Function

    ''' <summary>
    ''' Compares the Guid hashes of this profile and other; other must not be Nothing, because its
    ''' Guid is read.
    ''' </summary>
    Public Shadows Function Equals(other As DisplayProfile) As Boolean Implements IEquatable(Of DisplayProfile).Equals
        If Me.GetHashCode(Me) = Me.GetHashCode(other) Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region
End Class
''' <summary>
''' Represents a collection of DisplayProfiles and some functionality to store this to a XML file.
''' </summary>
''' <remarks></remarks>
Public Class DisplayProfileList
    Inherits ObservableCollection(Of DisplayProfile)
    Implements ICloneable

    ''' <summary>
    ''' Holds the distinct item types. An empty collection stands for "not yet computed", and the
    ''' CollectionChanged handler sets it to that state.
    ''' </summary>
    Private _allContainingItemTypesCache As ReadOnlyCollection(Of Measurement.ItemTypes)

    ''' <summary>
    ''' Writes the whole list as XML to Filename and replaces any existing file; serializer and IO
    ''' exceptions reach the caller.
    ''' </summary>
    Public Sub Serialize(Filename As String)
        Using fileWriter As System.IO.StreamWriter = New System.IO.StreamWriter(Filename)
            Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(DisplayProfileList))
            ser.Serialize(fileWriter, Me)
        End Using
    End Sub

    ''' <summary>
    ''' Reads a file in the form Serialize writes; parse and IO errors propagate to the caller.
    ''' </summary>
    Public Shared Function Deserialize(Filename As String) As DisplayProfileList
        Using fileReader As System.IO.StreamReader = New System.IO.StreamReader(Filename)
            Dim dser As New System.Xml.Serialization.XmlSerializer(GetType(DisplayProfileList))
            Return CType(dser.Deserialize(fileReader), DisplayProfileList)
        End Using
    End Function

    Public ReadOnly Property AllContainingItemTypes() As ReadOnlyCollection(Of Measurement.ItemTypes)
        Get
            ' An empty cache counts as missing, so a list whose profiles hold no items rebuilds it
            ' on every read.
            If _allContainingItemTypesCache IsNot Nothing AndAlso _allContainingItemTypesCache.Count > 0 Then
                Return _allContainingItemTypesCache
            End If
            Dim allItemTypes As New List(Of Measurement.ItemTypes)
            ' Collects each item type once, in first-seen order across profiles and their fields.
            For Each profile As DisplayProfile In Me.Items
                For Each profileItem As DisplayProfileItem In profile.Fields
                    If Not allItemTypes.Contains(profileItem.ItemType) Then
                        allItemTypes.Add(profileItem.ItemType)
                    End If
                Next
            Next
            _allContainingItemTypesCache = New ReadOnlyCollection(Of Measurement.ItemTypes)(allItemTypes)
            Return _allContainingItemTypesCache
        End Get
    End Property

    Public Shared ReadOnly Property GetDefaultFilename
        Get
            Dim fileName As String = "DisplayProfiles.xml"
            Try
                ' Splits the all-users application data path into segments and rebuilds every
                ' segment but the last, each followed by a separator, which gives the parent
                ' folder. For C:\Data\A\B the result is C:\Data\A\DisplayProfiles.xml.
                Dim dirPath() As String = Microsoft.VisualBasic.Split(My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData, System.IO.Path.DirectorySeparatorChar)
                Dim parentDirectory As String = ""
                For i As Integer = 0 To dirPath.Count - 2
                    parentDirectory = parentDirectory & dirPath(i) & System.IO.Path.DirectorySeparatorChar
                Next
                Return System.IO.Path.Combine(parentDirectory, fileName)
            Catch ex As Exception
                Return System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, fileName)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Starts the list with the single given profile.
    ''' </summary>
    Public Sub New(displayProfile As DisplayProfile)
        MyBase.New()
        Me.Add(displayProfile)
    End Sub
    ''' <summary>
    ''' Adds the profiles in array order; each Add raises CollectionChanged and resets the type
    ''' cache.
    ''' </summary>
    Public Sub New(ParamArray displayProfiles As DisplayProfile())
        MyBase.New()
        For Each profile As DisplayProfile In displayProfiles
            Me.Add(profile)
        Next
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Runs on every add, remove, replace, move or reset of profiles. Changes inside a profile's
    ''' Fields list raise no event here, so the cache keeps its earlier contents.
    ''' </summary>
    Private Sub DisplayProfileList_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles Me.CollectionChanged
        _allContainingItemTypesCache = New ReadOnlyCollection(Of Measurement.ItemTypes)(New List(Of Measurement.ItemTypes))
    End Sub

    ''' <summary>
    ''' Each cloned profile gets a new Guid and loses its default and predefined flags, so the copy
    ''' shares no profile instances with this list.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim newList As New DisplayProfileList

        For Each profile As DisplayProfile In Me.Items
            newList.Add(CType(profile.Clone, DisplayProfile))
        Next
        Return newList
    End Function
End Class

Public Class DisplayProfileItem
    Implements ICloneable

    ''' <summary>
    ''' New items start with no item type and show black text on white.
    ''' </summary>
    Private _itemType As Measurement.ItemTypes = Measurement.ItemTypes.None
    Private _backColor As System.Windows.Media.Color = System.Windows.Media.Colors.White
    Private _foreColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black

    Public Property BackColor As System.Windows.Media.Color
        Get
            Return _backColor
        End Get
        Set(value As System.Windows.Media.Color)
            _backColor = value
        End Set
    End Property
    Public Property ForeColor As System.Windows.Media.Color
        Get
            Return _foreColor
        End Get
        Set(value As System.Windows.Media.Color)
            _foreColor = value
        End Set
    End Property
    Public Property ItemType As Measurement.ItemTypes
        Get
            Return _itemType
        End Get
        Set(value As Measurement.ItemTypes)
            _itemType = value
        End Set
    End Property

    ''' <summary>
    ''' Colors are structures, so the copy holds its own colour values.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim newObj As New DisplayProfileItem
        newObj.BackColor = Me.BackColor
        newObj.ForeColor = Me.ForeColor
        newObj.ItemType = Me.ItemType
        Return newObj
    End Function
End Class
