' Records what was found about one PDF as plain settable properties with no logic, where text
' values start as empty strings and lists start as empty instances rather than Nothing.
Namespace Ectd.Validation

    Friend NotInheritable Class EctdPdfInspection

        Public Property Opened As Boolean

        Public Property InspectionBoundaryReached As Boolean

        Public Property OpenCredentialRequired As Boolean

        Public Property DefiniteFormatFailure As Boolean

        Public Property OpenFailureMessage As String = String.Empty

        ''' <summary>
        ''' Nullable, so Nothing means no version was recorded, which is different from any numeric
        ''' value.
        ''' </summary>
        Public Property EffectiveVersion As Double?

        Public Property IsEncrypted As Boolean

        ''' <summary>
        ''' Nullable, so Nothing means no flags were recorded, which is different from a value of
        ''' zero.
        ''' </summary>
        Public Property PermissionFlags As Long?

        Public Property PageCount As Integer

        Public Property HasAttachments As Boolean

        ''' <summary>
        ''' Starts empty, and this class does nothing to keep it in step with HasAttachments.
        ''' </summary>
        Public Property AttachmentNames As List(Of String) = New List(Of String)

        Public Property HasBookmarks As Boolean

        Public Property HasDigitalSignatureEvidence As Boolean

        Public Property PageMode As String = String.Empty

        Public Property HasExplicitPageLayout As Boolean

        Public Property HasExplicitOpeningDestination As Boolean

        Public Property IsLinearized As Boolean

        Public Property Title As String = String.Empty

        Public Property Author As String = String.Empty

        Public Property Subject As String = String.Empty

        Public Property Keywords As String = String.Empty

        Public Property Creator As String = String.Empty

        Public Property Producer As String = String.Empty

        Public Property LinkEvidenceIncomplete As Boolean

        ''' <summary>
        ''' Starts empty, and LinkEvidenceIncomplete is set separately from this list.
        ''' </summary>
        Public Property Links As List(Of EctdPdfLinkInspection) = New List(Of EctdPdfLinkInspection)

    End Class

End Namespace
