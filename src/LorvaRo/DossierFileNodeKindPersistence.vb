' Converts DossierFileNodeKind values to and from the strings stored in the DossierFileNodeKind
' column, and builds the SQL that fills that column for older rows. Serialize writes a kind as one
' of the string constants, and Resolve reads it back. When the stored string is missing or
' unknown, Resolve works out the kind from the legacy image indices through
' DossierFileStateCatalog. BuildBackfillSql does the same job in the database, using ImageIndex
' and SelectedImageIndex.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Linq

Public NotInheritable Class DossierFileNodeKindPersistence

    Public Const ColumnName As String = "DossierFileNodeKind"

    ''' <summary>
    ''' Resolve lowercases its input before matching, so these values must stay lowercase or no
    ''' stored string will ever match them.
    ''' </summary>
    Public Const RegularValue As String = "regular"
    Public Const EmbeddedWordSourceValue As String = "embedded-word-source"
    Public Const ApprovedDocumentScanValue As String = "approved-document-scan"
    Public Const RegulatorRequestValue As String = "regulator-request"
    Public Const RegulatoryXmlValue As String = "regulatory-xml"

    ''' <summary>
    ''' Only shared members are exposed, so the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any enum value not listed returns an empty string, which Resolve and the backfill WHERE
    ''' clause both treat as "not set".
    ''' </summary>
    Public Shared Function Serialize(ByVal kind As DossierFileNodeKind) As String
        Select Case kind
            Case DossierFileNodeKind.RegularDossierFile
                Return RegularValue
            Case DossierFileNodeKind.EmbeddedWordSource
                Return EmbeddedWordSourceValue
            Case DossierFileNodeKind.ApprovedDocumentScan
                Return ApprovedDocumentScanValue
            Case DossierFileNodeKind.RegulatorRequest
                Return RegulatorRequestValue
            Case DossierFileNodeKind.RegulatoryXml
                Return RegulatoryXmlValue
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' A recognised stored string always takes precedence over the legacy indices. Null becomes
    ''' empty, and the value is trimmed and lowercased, so " Regular " resolves to
    ''' RegularDossierFile. Anything else falls through to ResolveLegacy and then ResolveNodeKind.
    ''' </summary>
    Public Shared Function Resolve(ByVal storedValue As String, ByVal legacyImageIndex As Integer, Optional ByVal legacySelectedImageIndex As Integer = -1) As DossierFileNodeKind
        Select Case If(storedValue, "").Trim().ToLowerInvariant()
            Case RegularValue
                Return DossierFileNodeKind.RegularDossierFile
            Case EmbeddedWordSourceValue
                Return DossierFileNodeKind.EmbeddedWordSource
            Case ApprovedDocumentScanValue
                Return DossierFileNodeKind.ApprovedDocumentScan
            Case RegulatorRequestValue
                Return DossierFileNodeKind.RegulatorRequest
            Case RegulatoryXmlValue
                Return DossierFileNodeKind.RegulatoryXml
            Case Else
                Return DossierFileStateCatalog.ResolveNodeKind(DossierFileStateCatalog.ResolveLegacy(legacyImageIndex, legacySelectedImageIndex).UnderlyingImageIndex)
        End Select
    End Function

    Public Shared Function BuildBackfillSql() As String
        ' Numbers are formatted with the invariant culture, so the SQL literals do not depend on
        ' the machine's locale.
        Dim imageIndexSql = String.Join(",", {4, 6, 8, 10, 14, 16, 18, 20, 24, 42, 44}.Select(Function(index) index.ToString(CultureInfo.InvariantCulture)))
        Dim imageOnlySql = String.Join(",", {14, 16}.Select(Function(index) index.ToString(CultureInfo.InvariantCulture)))
        Dim selectedOnlySql = String.Join(",", {22, 32, 34, 40}.Select(Function(index) index.ToString(CultureInfo.InvariantCulture)))

        ' Only rows whose column is null or blank are updated, so values that are already stored
        ' are never overwritten. The CASE returns its first matching WHEN, so the specific kinds
        ' are tested before the generic list. ImageIndex 14 and 16 are in both imageOnlySql and
        ' imageIndexSql. A row with ImageIndex 14 and SelectedImageIndex equal to
        ' GetSelectedImageIndex(32) therefore becomes approved-document-scan, not regular.
        Return "UPDATE TreeNodeData SET [" & ColumnName & "] = " &
            "CASE " &
            "WHEN ImageIndex=" & 22.ToString(CultureInfo.InvariantCulture) & " OR (ImageIndex IN (" & imageOnlySql & ") AND SelectedImageIndex=" & DossierFileStateCatalog.GetSelectedImageIndex(22).ToString(CultureInfo.InvariantCulture) & ") THEN '" & EmbeddedWordSourceValue & "' " &
            "WHEN ImageIndex=" & 32.ToString(CultureInfo.InvariantCulture) & " OR (ImageIndex IN (" & imageOnlySql & ") AND SelectedImageIndex=" & DossierFileStateCatalog.GetSelectedImageIndex(32).ToString(CultureInfo.InvariantCulture) & ") THEN '" & ApprovedDocumentScanValue & "' " &
            "WHEN ImageIndex=" & 34.ToString(CultureInfo.InvariantCulture) & " OR (ImageIndex IN (" & imageOnlySql & ") AND SelectedImageIndex=" & DossierFileStateCatalog.GetSelectedImageIndex(34).ToString(CultureInfo.InvariantCulture) & ") THEN '" & RegulatorRequestValue & "' " &
            "WHEN ImageIndex=" & 40.ToString(CultureInfo.InvariantCulture) & " OR (ImageIndex IN (" & imageOnlySql & ") AND SelectedImageIndex=" & DossierFileStateCatalog.GetSelectedImageIndex(40).ToString(CultureInfo.InvariantCulture) & ") THEN '" & RegulatoryXmlValue & "' " &
            "WHEN ImageIndex IN (" & imageIndexSql & ") THEN '" & RegularValue & "' " &
            "ELSE '' END " &
            "WHERE COALESCE(TRIM([" & ColumnName & "]), '') = '' " &
            "AND (ImageIndex IN (" & imageIndexSql & ") " &
            "OR ImageIndex IN (" & selectedOnlySql & ") " &
            "OR (ImageIndex IN (" & imageOnlySql & ") AND SelectedImageIndex IN (" &
            DossierFileStateCatalog.GetSelectedImageIndex(22).ToString(CultureInfo.InvariantCulture) & "," &
            DossierFileStateCatalog.GetSelectedImageIndex(32).ToString(CultureInfo.InvariantCulture) & "," &
            DossierFileStateCatalog.GetSelectedImageIndex(34).ToString(CultureInfo.InvariantCulture) & "," &
            DossierFileStateCatalog.GetSelectedImageIndex(40).ToString(CultureInfo.InvariantCulture) & ")));"
    End Function

End Class
