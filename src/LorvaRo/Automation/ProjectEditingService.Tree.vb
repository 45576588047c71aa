' Carries out the tree-editing change kinds of an apply-changes batch: moving a file to another
' section, renaming a node, replacing a node's attributes and editing project properties. Each
' handler receives the shared EditBatch, writes through its connection and transaction, and
' returns a ProjectChangeItem built by NewItem for the result list. Refusals are raised as
' ProjectChangeException with a code, and the caller adds the change's index and rolls the whole
' batch back, so a handler that throws midway leaves none of its writes behind. Store exceptions
' that signal bad input are translated into those codes here.
Imports System.Globalization

Namespace Automation

    Partial Friend NotInheritable Class ProjectEditingService

        ''' <summary>
        ''' Moves a file under another section through DossierFileMainSectionStore, which also takes
        ''' the section's number and document code. Protected files keep their place.
        ''' </summary>
        Private Shared Function MoveNode(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            ' The node must be a file and not protected, and both checks come before the section
            ' lookup, so a protected file is refused even when the target section is also wrong.
            Dim node = RequireFile(batch, change.NodeId)
            If node.IsProtected Then Throw New ProjectChangeException("FILE_PROTECTED", "A file of a protected sequence cannot be moved.", node.NodeId)
            Dim section = RequireSection(batch, change.ParentNodeId)
            Dim documentCode = ResolveSectionDocumentCode(batch, section)
            ' The index is taken from the target section before Assign runs, then written to the
            ' file's row after Assign, which sets the file's position among that section's
            ' children.
            Dim index = NextChildIndex(batch, section.NodeId)
            ' Section number, level and document code come from the target section, while the
            ' country code stays the file's own.
            DossierFileMainSectionStore.Assign(batch.Connection, node.NodeId, section.NodeId, section.MainCtdNumber, documentCode, node.CountryCode, section.Level)
            batch.Execute("UPDATE TreeNodeData SET [Index]=@Index WHERE NodeId=@NodeId;", "@Index", index, "@NodeId", node.NodeId)
            Dim item = NewItem(change, node.NodeId)
            item.TargetNodeId = section.NodeId
            item.FilePath = node.FilePath
            Return item
        End Function

        ''' <summary>
        ''' A file's readable name is its FileName; a section keeps its base name and takes the new
        ''' one as its name override.
        ''' </summary>
        Private Shared Function RenameNode(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim node = RequireNode(batch, change.NodeId)
            ' A missing name counts as empty and spaces are trimmed, so a name made only of spaces
            ' is refused.
            Dim name = If(change.Name, String.Empty).Trim()
            If name = String.Empty Then Throw New ProjectChangeException("INVALID_ARGUMENT", "name is required.")
            ' Only FileName changes for a file; FilePath is not touched, so item.FilePath below
            ' still holds the stored path.
            If node.IsFile Then
                batch.Execute("UPDATE TreeNodeData SET FileName=@Name WHERE NodeId=@NodeId;", "@Name", name, "@NodeId", node.NodeId)
            Else
                ' Starts from the tree row's values so a section without a DossierSectionData row
                ' still gets a full record; NameOverride is the only field always taken from the
                ' change.
                Dim record As New DossierSectionDataRecord With {
                    .NodeId = node.NodeId,
                    .BaseName = node.FileName,
                    .NameOverride = name,
                    .SectionNumber = node.OtdNumber,
                    .EaesDocCode = node.EaesDocCode,
                    .EaesFolderName = node.EaesFolderName
                }
                ' When a DossierSectionData row exists, its base name, number, codes and regional
                ' country code replace the tree values, so the rename keeps what is stored there;
                ' RegionalCountryCode is only filled from this row.
                Using command = batch.NewCommand("SELECT BaseName, SectionNumber, EaesDocCode, EaesFolderName, RegionalCountryCode FROM DossierSectionData WHERE NodeId=@NodeId;", "@NodeId", node.NodeId)
                    Using reader = command.ExecuteReader()
                        If reader.Read() Then
                            record.BaseName = Text(reader("BaseName"))
                            record.SectionNumber = Text(reader("SectionNumber"))
                            record.EaesDocCode = Text(reader("EaesDocCode"))
                            record.EaesFolderName = Text(reader("EaesFolderName"))
                            record.RegionalCountryCode = Text(reader("RegionalCountryCode"))
                        End If
                    End Using
                End Using
                ' Written inside the batch transaction, so a later failing change of the same
                ' batch also undoes the rename.
                DossierSectionDataStore.Upsert(batch.Connection, record, batch.Transaction)
            End If
            Dim item = NewItem(change, node.NodeId)
            item.FilePath = node.FilePath
            Return item
        End Function

        Private Shared Function SetAttributes(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim node = RequireNode(batch, change.NodeId)
            ' ApplyAttributes builds a fresh record from the given keys alone and reads no
            ' existing values, so fields not named in the change are not carried over into the
            ' stored record.
            ApplyAttributes(batch, node.NodeId, change.Attributes)
            Return NewItem(change, node.NodeId)
        End Function

        ''' <summary>
        ''' Keys as the package inspection names them (ActiveSubstanceName, AuxiliarySubstanceName,
        ''' DrugProductName, IndicationText, AttributeMnf or ManufacturerName), or CustomAttributeText;
        ''' an optional "kind" picks the DossierNodeAttributes kind. No value clears the node's
        ''' attributes.
        ''' </summary>
        Private Shared Sub ApplyAttributes(batch As EditBatch, nodeId As String, attributes As Dictionary(Of String, String))
            If attributes Is Nothing Then Throw New ProjectChangeException("INVALID_ARGUMENT", "attributes are required.")
            ' Keys are trimmed and compared case-insensitively, so when "Api" and " api" both
            ' appear the later value wins; values are trimmed and Nothing becomes empty.
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each pair In attributes
                values(pair.Key.Trim()) = If(pair.Value, String.Empty).Trim()
            Next
            Dim record As New DossierNodeAttributesRecord With {.NodeId = nodeId}
            Dim kind As String = Nothing
            For Each pair In values
                ' Each field accepts its full key or a short alias; any other key aborts the
                ' change, even when its value is empty.
                Select Case pair.Key.ToLowerInvariant()
                    Case "kind", "attributekind" : kind = pair.Value.ToLowerInvariant()
                    Case "activesubstancename", "api" : record.ActiveSubstanceName = pair.Value
                    Case "auxiliarysubstancename", "solvent" : record.AuxiliarySubstanceName = pair.Value
                    Case "drugproductname", "product" : record.DrugProductName = pair.Value
                    Case "indicationtext", "indication" : record.IndicationText = pair.Value
                    Case "attributemnf", "manufacturername" : record.ManufacturerName = pair.Value
                    Case "customattributetext", "custom" : record.CustomAttributeText = pair.Value
                    Case Else
                        Throw New ProjectChangeException("INVALID_ATTRIBUTE", "Unknown attribute: " & pair.Key)
                End Select
            Next
            ' Without an explicit kind the first non-empty field in this order decides: active
            ' substance, auxiliary substance, product, indication, custom text, then manufacturer,
            ' which maps to ApiKind. For {"product":"X","manufacturername":"Y"} the kind is
            ' ProductKind. Unset fields are Nothing, which VB compares equal to "".
            If kind Is Nothing Then
                kind = If(record.ActiveSubstanceName <> "", DossierNodeAttributesStore.ApiKind,
                       If(record.AuxiliarySubstanceName <> "", DossierNodeAttributesStore.SolventKind,
                       If(record.DrugProductName <> "", DossierNodeAttributesStore.ProductKind,
                       If(record.IndicationText <> "", DossierNodeAttributesStore.IndicationKind,
                       If(record.CustomAttributeText <> "", DossierNodeAttributesStore.CustomKind,
                       If(record.ManufacturerName <> "", DossierNodeAttributesStore.ApiKind, ""))))))
            End If
            ' An empty dictionary, only empty values or an explicit empty kind all end here and
            ' delete the node's attribute row instead of storing an empty one.
            If kind = String.Empty Then
                DossierNodeAttributesStore.Delete(batch.Connection, nodeId, batch.Transaction)
                Return
            End If
            record.AttributeKind = kind
            ' An ArgumentException from the store becomes an INVALID_ATTRIBUTE refusal carrying
            ' the store's message.
            Try
                DossierNodeAttributesStore.Upsert(batch.Connection, record, batch.Transaction)
            Catch ex As ArgumentException
                Throw New ProjectChangeException("INVALID_ATTRIBUTE", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Updates the descriptive project properties; the regulatory profile stays as it is
        ''' (ProjectMetadataStore refuses to change it).
        ''' </summary>
        Private Shared Function SetProperties(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            If change.Properties Is Nothing OrElse change.Properties.Count = 0 Then
                Throw New ProjectChangeException("INVALID_ARGUMENT", "properties are required.")
            End If
            ' Read inside the batch transaction, so property edits made by an earlier change of
            ' the same batch are the starting point.
            Dim metadata = ProjectMetadataStore.Read(batch.Connection, batch.Transaction)
            For Each pair In change.Properties
                Dim value = If(pair.Value, String.Empty).Trim()
                ' Characters are checked before the key, so a disallowed value under an unknown
                ' key is reported as disallowed characters, with the key as details.
                If DossierPropertiesInputPolicy.ContainsDisallowedCharacters(value) Then
                    Throw New ProjectChangeException("INVALID_PROPERTY", "The value contains disallowed characters: " & DossierPropertiesInputPolicy.GetDisallowedCharacters(value), pair.Key)
                End If
                ' Keys are trimmed and lowercased and a Nothing key falls to Case Else; only these
                ' five names, plus the alias "inn", can be changed.
                Select Case If(pair.Key, String.Empty).Trim().ToLowerInvariant()
                    Case "productname" : metadata.ProductName = value
                    Case "internationalnonproprietaryname", "inn" : metadata.InternationalNonproprietaryName = value
                    Case "dosage" : metadata.Dosage = value
                    Case "dosageform" : metadata.DosageForm = value
                    Case "marketingauthorizationholder" : metadata.MarketingAuthorizationHolder = value
                    Case Else
                        Throw New ProjectChangeException("INVALID_PROPERTY", "This property cannot be changed: " & pair.Key)
                End Select
            Next
            Try
                ' All listed properties are applied in memory first and stored by one Upsert; an
                ' InvalidOperationException from the store becomes INVALID_PROPERTY.
                ProjectMetadataStore.Upsert(batch.Connection, metadata, batch.Transaction)
            Catch ex As InvalidOperationException
                Throw New ProjectChangeException("INVALID_PROPERTY", ex.Message)
            End Try
            ' No node ID is passed because the edited values belong to the project metadata, not
            ' to a tree node.
            Return NewItem(change)
        End Function

    End Class

End Namespace
