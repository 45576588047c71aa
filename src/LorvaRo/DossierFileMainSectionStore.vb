' Moves a dossier file node under a main section in an SQLite database within one transaction. It
' resolves the section's stored NodeId and clears the file's DossierNodeAttributes rows when that
' table exists. It then rewrites the file row's main-section columns and blanks its attribute
' columns. NodeIds are compared after trimming, lowercasing and removing braces, parentheses and
' hyphens, so differently formatted spellings of one identifier match.
Imports System
Imports System.Data.SQLite

Public NotInheritable Class DossierFileMainSectionStore
    Private Sub New()
    End Sub

    Public Shared Function Assign(connection As SQLiteConnection,
                                  fileNodeId As String,
                                  targetSectionNodeId As String,
                                  sectionNumber As String,
                                  registrationDocumentCode As String,
                                  countryCode As String,
                                  targetSectionLevel As Integer) As Integer
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If String.IsNullOrWhiteSpace(fileNodeId) Then Throw New ArgumentException("File NodeId is required.", NameOf(fileNodeId))
        If String.IsNullOrWhiteSpace(targetSectionNodeId) Then Throw New ArgumentException("Target section NodeId is required.", NameOf(targetSectionNodeId))
        ' Any exception before Commit lets the Using block dispose the transaction uncommitted, so
        ' the attribute deletion and the update are rolled back together.
        Using transaction As SQLiteTransaction = connection.BeginTransaction()
            ' The section's NodeId is taken in the exact form stored in the table, not the
            ' caller's spelling. An unknown section throws before anything is changed.
            Dim storedTargetNodeId As String = ResolveStoredNodeId(connection, targetSectionNodeId, transaction)
            If String.IsNullOrWhiteSpace(storedTargetNodeId) Then Throw New InvalidOperationException("The target dossier section was not found.")
            Dim updatedRows As Integer
            If TableExists(connection, "DossierNodeAttributes", transaction) Then
                ' Example of the shared normalisation: ' {AB-12} ' and 'ab12' compare equal.
                Using clearAttributes As New SQLiteCommand(
                    "DELETE FROM DossierNodeAttributes " &
                    "WHERE LOWER(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(TRIM(NodeId),'{',''),'}',''),'(',''),')',''),'-',''))=" &
                    "LOWER(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(TRIM(@NodeId),'{',''),'}',''),'(',''),')',''),'-',''));",
                    connection,
                    transaction)
                    clearAttributes.Parameters.AddWithValue("@NodeId", fileNodeId.Trim())
                    clearAttributes.ExecuteNonQuery()
                End Using
            End If
            Using command As New SQLiteCommand(
                vbLf &
                "UPDATE TreeNodeData" & vbLf &
                "SET MainNodeID=@MainNodeID," & vbLf &
                "    MainCTDNum=@MainCTDNum," & vbLf &
                "    MainDrugRegistrationDocCode=@MainDrugRegistrationDocCode," & vbLf &
                "    MainCountryCode=@MainCountryCode," & vbLf &
                "    Level=@Level," & vbLf &
                "    Attributes=''," & vbLf &
                "    AttributeType=''," & vbLf &
                "    AttributeNm=''," & vbLf &
                "    AttributeMnf=''," & vbLf &
                "    DrugProductName=''," & vbLf &
                "    ActiveSubstanceName=''," & vbLf &
                "    AuxiliarySubstanceName=''," & vbLf &
                "    IndicationText=''" & vbLf &
                "WHERE LOWER(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(TRIM(NodeId),'{',''),'}',''),'(',''),')',''),'-',''))=" & vbLf &
                "      LOWER(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(TRIM(@NodeId),'{',''),'}',''),'(',''),')',''),'-',''));",
                connection,
                transaction)
                command.Parameters.AddWithValue("@MainNodeID", storedTargetNodeId)
                ' A null section number, document code or country code is stored as an empty
                ' string.
                command.Parameters.AddWithValue("@MainCTDNum", (If(sectionNumber, String.Empty)).Trim())
                command.Parameters.AddWithValue("@MainDrugRegistrationDocCode", (If(registrationDocumentCode, String.Empty)).Trim())
                command.Parameters.AddWithValue("@MainCountryCode", (If(countryCode, String.Empty)).Trim())
                ' The file goes one level below the target section; for example, a section at
                ' level 2 gives the file level 3.
                command.Parameters.AddWithValue("@Level", targetSectionLevel + 1)
                command.Parameters.AddWithValue("@NodeId", fileNodeId.Trim())
                updatedRows = command.ExecuteNonQuery()
            End Using
            ' Zero rows means the file NodeId was not found, and more than one means several rows
            ' normalise to the same id. Either case throws before Commit, so a returned value is
            ' always 1.
            If updatedRows <> 1 Then Throw New InvalidOperationException("The selected dossier file was not updated.")
            transaction.Commit()
            Return updatedRows
        End Using
    End Function

    Private Shared Function ResolveStoredNodeId(connection As SQLiteConnection, nodeId As String, transaction As SQLiteTransaction) As String
        Using command As New SQLiteCommand(
            "SELECT NodeId FROM TreeNodeData " &
            "WHERE LOWER(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(TRIM(NodeId),'{',''),'}',''),'(',''),')',''),'-',''))=" &
            "LOWER(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(TRIM(@NodeId),'{',''),'}',''),'(',''),')',''),'-','')) LIMIT 1;",
            connection,
            transaction)
            command.Parameters.AddWithValue("@NodeId", nodeId.Trim())
            ' No match yields an empty string from Convert.ToString, which Assign treats as not
            ' found. With several matches, LIMIT 1 takes whichever row SQLite returns first.
            Return Convert.ToString(command.ExecuteScalar()).Trim()
        End Using
    End Function

    Private Shared Function TableExists(connection As SQLiteConnection, tableName As String, transaction As SQLiteTransaction) As Boolean
        ' Runs on the same connection and transaction. The name comparison uses SQLite's default
        ' case-sensitive equality.
        Using command As New SQLiteCommand("SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name=@TableName;", connection, transaction)
            command.Parameters.AddWithValue("@TableName", tableName)
            Return Convert.ToInt32(command.ExecuteScalar()) > 0
        End Using
    End Function
End Class
