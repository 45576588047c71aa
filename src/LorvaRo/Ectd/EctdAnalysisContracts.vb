' Immutable data types that carry eCTD analysis settings and results. They hold discovery
' outcomes, findings, XML envelope values and leaf identities. Constructors turn null strings into
' empty strings and copy incoming sequences into read-only lists, so readers seldom need null
' checks. EctdEuEnvelopeMetadata answers its named properties through FindValue and FindAttribute.
' Those search the EctdEnvelopeValue list by element local name, and read attributes through
' EctdEnvelopeValue.GetAttribute.
Imports System.Collections.Generic

Namespace Ectd
''' <summary>
''' Defaults when created: referenced-file verification is on, checksum verification is off, and
''' MaxXmlCharacters starts at 50,000,000.
''' </summary>
Public NotInheritable Class EctdAnalysisOptions
    Public Property VerifyReferencedFiles As Boolean = True
    Public Property VerifyChecksums As Boolean
    Public Property MaxXmlCharacters As Long = 50000000
End Class

Public NotInheritable Class EctdFinding
    ''' <summary>
    ''' A null code or message becomes an empty string. Sequence number, source path and leaf id are
    ''' stored as given and stay Nothing when omitted, so readers must allow for Nothing in those
    ''' three.
    ''' </summary>
    Public Sub New(severity As EctdFindingSeverity, code As String, message As String,
                   Optional sequenceNumber As String = Nothing,
                   Optional sourcePath As String = Nothing,
                   Optional leafId As String = Nothing)
        _Severity = severity
        _Code = If(code, String.Empty)
        _Message = If(message, String.Empty)
        _SequenceNumber = sequenceNumber
        _SourcePath = sourcePath
        _LeafId = leafId
    End Sub

    Public ReadOnly Property Severity As EctdFindingSeverity
    Public ReadOnly Property Code As String
    Public ReadOnly Property Message As String
    Public ReadOnly Property SequenceNumber As String
    Public ReadOnly Property SourcePath As String
    Public ReadOnly Property LeafId As String
End Class

Public NotInheritable Class EctdSequenceLocation
    Public Sub New(sequenceNumber As String, sequenceRootPath As String, indexXmlPath As String)
        _SequenceNumber = sequenceNumber
        _SequenceRootPath = sequenceRootPath
        _IndexXmlPath = indexXmlPath
    End Sub

    Public ReadOnly Property SequenceNumber As String
    Public ReadOnly Property SequenceRootPath As String
    Public ReadOnly Property IndexXmlPath As String
End Class

''' <summary>
''' Holds the source path, its detected layout, the sequences found and any findings, each list
''' fixed when the object is built.
''' </summary>
Public NotInheritable Class EctdDiscoveryResult
    Public Sub New(sourcePath As String, layout As EctdSourceLayout,
                   sequences As IEnumerable(Of EctdSequenceLocation),
                   findings As IEnumerable(Of EctdFinding))
        _SourcePath = sourcePath
        _Layout = layout
        _Sequences = Freeze(sequences)
        _Findings = Freeze(findings)
    End Sub

    Public ReadOnly Property SourcePath As String
    Public ReadOnly Property Layout As EctdSourceLayout
    Public ReadOnly Property Sequences As IReadOnlyList(Of EctdSequenceLocation)
    Public ReadOnly Property Findings As IReadOnlyList(Of EctdFinding)

    ''' <summary>
    ''' Copies the input into a new list and wraps it read-only, so later changes to the caller's
    ''' collection do not show through. A null input gives an empty list, never Nothing.
    ''' </summary>
    Private Shared Function Freeze(Of T)(values As IEnumerable(Of T)) As IReadOnlyList(Of T)
        Return New List(Of T)(If(values, Enumerable.Empty(Of T)())).AsReadOnly()
    End Function
End Class

Public NotInheritable Class EctdXmlAttribute
    ''' <summary>
    ''' Every part is null-coalesced to an empty string, so comparisons on these properties need no
    ''' null checks.
    ''' </summary>
    Public Sub New(name As String, localName As String, namespaceUri As String, value As String)
        _Name = If(name, String.Empty)
        _LocalName = If(localName, String.Empty)
        _NamespaceUri = If(namespaceUri, String.Empty)
        _Value = If(value, String.Empty)
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property LocalName As String
    Public ReadOnly Property NamespaceUri As String
    Public ReadOnly Property Value As String
End Class

Public NotInheritable Class EctdEnvelopeValue
    Public Sub New(xmlPath As String, localName As String, namespaceUri As String, value As String,
                   attributes As IEnumerable(Of EctdXmlAttribute))
        _XmlPath = If(xmlPath, String.Empty)
        _LocalName = If(localName, String.Empty)
        _NamespaceUri = If(namespaceUri, String.Empty)
        _Value = If(value, String.Empty)
        _Attributes = New List(Of EctdXmlAttribute)(If(attributes, Enumerable.Empty(Of EctdXmlAttribute)())) _
            .AsReadOnly()
    End Sub

    Public ReadOnly Property XmlPath As String
    Public ReadOnly Property LocalName As String
    Public ReadOnly Property NamespaceUri As String
    Public ReadOnly Property Value As String
    Public ReadOnly Property Attributes As IReadOnlyList(Of EctdXmlAttribute)

    ''' <summary>
    ''' Matches only on local name, ignoring case and namespace, and returns the first match in list
    ''' order. A missing attribute and an attribute with an empty value both give an empty string.
    ''' </summary>
    Public Function GetAttribute(localName As String) As String
        Dim attribute = Attributes.FirstOrDefault(
            Function(item) String.Equals(item.LocalName, localName, StringComparison.OrdinalIgnoreCase))
        Return If(attribute?.Value, String.Empty)
    End Function
End Class

Public NotInheritable Class EctdEuEnvelopeMetadata
    ''' <summary>
    ''' Shared instance with no values; every lookup on it returns an empty string.
    ''' </summary>
    Public Shared ReadOnly Empty As EctdEuEnvelopeMetadata = New EctdEuEnvelopeMetadata(Array.Empty(Of EctdEnvelopeValue)())

    Public Sub New(values As IEnumerable(Of EctdEnvelopeValue))
        _Values = New List(Of EctdEnvelopeValue)(If(values, Enumerable.Empty(Of EctdEnvelopeValue)())).AsReadOnly()
    End Sub

    Public ReadOnly Property Values As IReadOnlyList(Of EctdEnvelopeValue)

    Public ReadOnly Property SubmissionType As String
        Get
            Return FindAttribute("submission", "type")
        End Get
    End Property

    Public ReadOnly Property SubmissionMode As String
        Get
            Return FindAttribute("submission", "mode")
        End Get
    End Property

    Public ReadOnly Property SubmissionUnitType As String
        Get
            Return FindAttribute("submission-unit", "type")
        End Get
    End Property

    Public ReadOnly Property AgencyCode As String
        Get
            Return FindAttribute("agency", "code")
        End Get
    End Property

    Public ReadOnly Property ProcedureType As String
        Get
            Return FindAttribute("procedure", "type")
        End Get
    End Property

    Public ReadOnly Property SequenceNumber As String
        Get
            Return FindValue("sequence")
        End Get
    End Property

    Public ReadOnly Property RelatedSequenceNumber As String
        Get
            Return FindValue("related-sequence")
        End Get
    End Property

    Public ReadOnly Property SubmissionDescription As String
        Get
            Return FindValue("submission-description")
        End Get
    End Property

    ''' <summary>
    ''' Returns the text of the first value whose local name matches without regard to case, or an
    ''' empty string when none does.
    ''' </summary>
    Public Function FindValue(localName As String) As String
        Dim value = Values.FirstOrDefault(
            Function(item) String.Equals(item.LocalName, localName, StringComparison.OrdinalIgnoreCase))
        Return If(value?.Value, String.Empty)
    End Function

    ''' <summary>
    ''' Only the first element with the given local name is checked. For example, with two
    ''' "submission" elements where only the second has a type attribute,
    ''' FindAttribute("submission", "type") returns an empty string.
    ''' </summary>
    Public Function FindAttribute(elementLocalName As String, attributeLocalName As String) As String
        Dim value = Values.FirstOrDefault(
            Function(item) String.Equals(item.LocalName, elementLocalName, StringComparison.OrdinalIgnoreCase))
        Return If(value?.GetAttribute(attributeLocalName), String.Empty)
    End Function
End Class

Public NotInheritable Class EctdLeafIdentity
    Public Sub New(sourceXmlVirtualPath As String, leafId As String)
        ' Backslashes become forward slashes, so "m1\eu\index.xml" and "m1/eu/index.xml" give the
        ' same identity.
        _SourceXmlVirtualPath = If(sourceXmlVirtualPath, String.Empty).Replace("\"c, "/"c)
        _LeafId = If(leafId, String.Empty)
    End Sub

    Public ReadOnly Property SourceXmlVirtualPath As String
    Public ReadOnly Property LeafId As String

    ''' <summary>
    ''' Only the path part is lower-cased, and the leaf id keeps its case. For example, path
    ''' "M1\EU\Index.xml" with leaf "Leaf7" gives the key "m1/eu/index.xml#Leaf7".
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Return SourceXmlVirtualPath.ToLowerInvariant() & "#" & LeafId
        End Get
    End Property
End Class
End Namespace
