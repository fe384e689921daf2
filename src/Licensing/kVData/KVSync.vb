' XML-serializable kV parameter set written with the root element ParameterSet. Anode,
' CoefficientName, TubeID and Filter hold no state of their own: they read and write fields of
' SimpleParameters, converting the integer anode and filter IDs to and from AnodeFilterID with
' CType. Serialize and DeSerialize move the whole object, including every public coefficient grid,
' to and from a file through XmlSerializer.
Imports System.Xml.Serialization
Imports System.IO
Namespace kVData
<XmlRoot("ParameterSet")> _
Public Class KVSync
    Public Property Anode As AnodeFilterID
        Get
            Return CType(SimpleParameters.AnodeID, AnodeFilterID)
        End Get
        Set(ByVal value As AnodeFilterID)
            SimpleParameters.AnodeID = value
        End Set
    End Property
    Public Property CoefficientName As String
        Get
            Return SimpleParameters.Name
        End Get
        Set(ByVal value As String)
            SimpleParameters.Name = value
        End Set
    End Property

    Public Property TubeID As Integer
        Get
            Return SimpleParameters.TubeID
        End Get
        Set(ByVal value As Integer)
            SimpleParameters.TubeID = value
        End Set
    End Property

    Public Property Filter As AnodeFilterID
        Get
            Return CType(SimpleParameters.FilterID, AnodeFilterID)
        End Get
        Set(ByVal value As AnodeFilterID)
            SimpleParameters.FilterID = value
        End Set
    End Property

    ''' <summary>
    ''' All four wrapper properties above dereference this object, so it must not be Nothing when
    ''' they are used.
    ''' </summary>
    Public SimpleParameters As New SimpleParametersClass
    Public A1 As New CoeffAClass
    Public A2 As New CoeffAClass
    Public B1 As New CoeffBClass
    Public B2 As New CoeffBClass
    Public E As New CoeffEClass
    Public A3 As New CoeffAClass
    Public AD As New CoeffDClass
    Public DD As New CoeffDClass

    Public Sub Serialize(ByVal FileName As String)
        ' Creates the target file or overwrites an existing one.
        Dim myWriter As New StreamWriter(FileName)
        Dim mySerializer As New XmlSerializer(GetType(KVSync))
        mySerializer.Serialize(myWriter, Me)
        myWriter.Close()
    End Sub

    Public Shared Function DeSerialize(ByVal FileName As String) As KVSync
        ' Opened before the Try, so a missing file throws without reaching Finally; once open, the
        ' reader is closed even if the XML does not deserialize.
        Dim myReader As New StreamReader(FileName)
        Try
            Dim mySerializer As New XmlSerializer(GetType(KVSync))
            DeSerialize = DirectCast(mySerializer.Deserialize(myReader), KVSync)
        Finally
            myReader.Close()
        End Try
    End Function
End Class
End Namespace
