' Neutral, logic-free description of one requested change to the project tree; Kind is a free
' string and no field is validated here.
Imports System.Collections.Generic
Imports System.Text.Json.Serialization

Namespace Automation
''' <summary>Descrizione neutra della modifica desiderata dell'albero progetto.</summary>
Public NotInheritable Class ProjectChange
  Public Property Kind As String = ""
  Public Property NodeId As String = ""
  Public Property ParentNodeId As String = ""
  Public Property SourcePath As String = ""
  Public Property ExpectedSha256 As String = ""
  Public Property Name As String = ""
  Public Property DocumentId As String = ""
  Public Property DocumentDate As String = ""
  Public Property AllowDuplicateContent As Boolean
  ''' <summary>
  ''' Unlike the string fields, the dictionaries have no initializer and are Nothing until assigned.
  ''' </summary>
  Public Property Attributes As Dictionary(Of String, String)
  Public Property SectionMappings As Dictionary(Of String, String)
  ''' <summary>
  ''' Uses -1 as its default rather than 0.
  ''' </summary>
  Public Property SequenceNumber As Integer = -1
  ''' <summary>
  ''' No initializer, so Nothing rather than an empty string.
  ''' </summary>
  Public Property SequenceStatus As String
  Public Property SubmissionDate As String
  Public Property DecisionDate As String
  Public Property ApplicationType As Integer?
  Public Property Reason As String
  ''' <summary>
  ''' Left out of written JSON while it holds 0, the default for Long.
  ''' </summary>
  <JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)>
  Public Property MaxExpandedBytes As Long
  <JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)>
  Public Property MaxArchiveEntries As Integer
  Public Property CountryCode As String = ""
  Public Property AllowNonPdf As Boolean
  Public Property Properties As Dictionary(Of String, String)
End Class
End Namespace
