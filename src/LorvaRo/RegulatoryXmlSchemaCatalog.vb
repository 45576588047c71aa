' Maps a schema index to the namespace URIs and schemaLocation string of one of two document
' versions, and detects which version an XML file declares. The arrays are parallel: the same
' index picks entries of one version from each, and ValidateIndex guards every lookup. Adding a
' version means appending to every array at the same position.
Imports System.Xml

Public NotInheritable Class RegulatoryXmlSchemaCatalog

    ''' <summary>
    ''' These constants are positions in each of the parallel arrays below.
    ''' </summary>
    Public Const Version100Index As Integer = 0
    Public Const Version110Index As Integer = 1

    Private Shared ReadOnly DocumentNamespaces As String() = {
        "urn:EEC:R:DrugRegistrationDocDossierContentDetails:v1.0.0",
        "urn:EEC:R:DrugRegistrationDocDossierContentDetails:v1.1.0"}
    Private Shared ReadOnly ComplexNamespaces As String() = {
        "urn:EEC:M:ComplexDataObjects:v0.4.6",
        "urn:EEC:M:ComplexDataObjects:v0.4.11"}
    Private Shared ReadOnly HealthComplexNamespaces As String() = {
        "urn:EEC:M:HC:ComplexDataObjects:v1.0.3",
        "urn:EEC:M:HC:ComplexDataObjects:v1.0.17"}
    Private Shared ReadOnly HealthSimpleNamespaces As String() = {
        "urn:EEC:M:HC:SimpleDataObjects:v1.0.3",
        "urn:EEC:M:HC:SimpleDataObjects:v1.0.17"}
    Private Shared ReadOnly SimpleNamespaces As String() = {
        "urn:EEC:M:SimpleDataObjects:v0.4.6",
        "urn:EEC:M:SimpleDataObjects:v0.4.11"}
    ''' <summary>
    ''' Each entry pairs the namespace and the schema file name, separated by a space, as
    ''' xsi:schemaLocation expects.
    ''' </summary>
    Private Shared ReadOnly SchemaLocations As String() = {
        DocumentNamespaces(Version100Index) & " EEC_R_DrugRegistrationDocDossierContentDetails_v1.0.0.xsd",
        DocumentNamespaces(Version110Index) & " EEC_R_DrugRegistrationDocDossierContentDetails_v1.1.0.xsd"}

    Private Sub New()
    End Sub

    Public Shared Function GetDocumentNamespace(schemaIndex As Integer) As String
        Return DocumentNamespaces(ValidateIndex(schemaIndex))
    End Function

    Public Shared Function GetComplexNamespace(schemaIndex As Integer) As String
        Return ComplexNamespaces(ValidateIndex(schemaIndex))
    End Function

    Public Shared Function GetHealthComplexNamespace(schemaIndex As Integer) As String
        Return HealthComplexNamespaces(ValidateIndex(schemaIndex))
    End Function

    Public Shared Function GetHealthSimpleNamespace(schemaIndex As Integer) As String
        Return HealthSimpleNamespaces(ValidateIndex(schemaIndex))
    End Function

    Public Shared Function GetSimpleNamespace(schemaIndex As Integer) As String
        Return SimpleNamespaces(ValidateIndex(schemaIndex))
    End Function

    Public Shared Function GetSchemaLocation(schemaIndex As Integer) As String
        Return SchemaLocations(ValidateIndex(schemaIndex))
    End Function

    ''' <summary>
    ''' Streams the file with XmlReader and stops at the first element with the document's local
    ''' name; returns the index whose namespace matches exactly (ordinal), or -1 if that namespace
    ''' is unknown or no such element exists. Missing files and malformed XML raise the reader's
    ''' exceptions.
    ''' </summary>
    Public Shared Function DetectSchemaIndex(xmlPath As String) As Integer

        If String.IsNullOrWhiteSpace(xmlPath) Then
            Throw New ArgumentException("XML path is required.", NameOf(xmlPath))
        End If

        Using stream As New System.IO.FileStream(
            xmlPath,
            System.IO.FileMode.Open,
            System.IO.FileAccess.Read,
            System.IO.FileShare.Read)
            Using reader = XmlReader.Create(stream)
                Do While reader.Read()
                    If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "DrugRegistrationDocDossierContentDetails" Then
                        For index = 0 To DocumentNamespaces.Length - 1
                            If String.Equals(reader.NamespaceURI, DocumentNamespaces(index), StringComparison.Ordinal) Then
                                Return index
                            End If
                        Next
                        ' Returns without reading further, so only the first matching element is
                        ' considered.
                        Return -1
                    End If
                Loop
            End Using
        End Using
        Return -1

    End Function

    Private Shared Function ValidateIndex(schemaIndex As Integer) As Integer
        ' The bound comes from DocumentNamespaces, so every other array must have the same length
        ' for the lookups to stay in range.
        If schemaIndex < 0 OrElse schemaIndex >= DocumentNamespaces.Length Then
            Throw New ArgumentOutOfRangeException(NameOf(schemaIndex), "Unsupported regulatory XML schema index.")
        End If
        Return schemaIndex
    End Function

End Class
