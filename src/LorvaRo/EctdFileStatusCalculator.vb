''' <summary>
''' Derives a file status, as a system code plus a UI badge, from a dossier file state, the statuses
''' of its inbound and outbound sequences, and whether the file replaces another. One overload pair
''' takes raw sequence text and the other takes protect-type digit codes; the image-index overloads
''' first resolve a state through DossierFileStateCatalog.ResolveLegacy. Both kinds of input
''' collapse to an EctdSequenceStatus, and BuildStatusInfo then picks the codes from the lifecycle.
''' Every failure path returns a default structure whose properties are Nothing.
''' </summary>
Public NotInheritable Class EctdFileStatusCalculator
    Private Sub New()
    End Sub

    Public Shared Function Calculate(imageIndex As Integer, seqInRaw As String, seqOutRaw As String, isReplacing As Boolean) As EctdFileStatusInfo
        Return Calculate(DossierFileStateCatalog.ResolveLegacy(imageIndex, -1), seqInRaw, seqOutRaw, isReplacing)
    End Function

    Public Shared Function Calculate(state As DossierFileState, seqInRaw As String, seqOutRaw As String, isReplacing As Boolean) As EctdFileStatusInfo
        Dim seqInStatus = ParseSequenceStatus(seqInRaw)
        Dim seqOutStatus = ParseSequenceStatus(seqOutRaw)
        Return BuildStatusInfo(state, seqInStatus, seqOutStatus, isReplacing)
    End Function

    Public Shared Function CalculateFromProtectTypeCodes(imageIndex As Integer, seqInProtectTypeCode As String, seqOutProtectTypeCode As String, isReplacing As Boolean) As EctdFileStatusInfo
        Return CalculateFromProtectTypeCodes(DossierFileStateCatalog.ResolveLegacy(imageIndex, -1), seqInProtectTypeCode, seqOutProtectTypeCode, isReplacing)
    End Function

    ''' <summary>
    ''' Protect-type digits map in parallel with the dash suffixes of the text parser: 0 or 1 is
    ''' Draft, 2 or 3 is Eval, 4 is Rejected and 5 is Approved.
    ''' </summary>
    Public Shared Function CalculateFromProtectTypeCodes(state As DossierFileState, seqInProtectTypeCode As String, seqOutProtectTypeCode As String, isReplacing As Boolean) As EctdFileStatusInfo
        Dim seqInStatus = ParseSequenceProtectType(seqInProtectTypeCode)
        Dim seqOutStatus = ParseSequenceProtectType(seqOutProtectTypeCode)
        Return BuildStatusInfo(state, seqInStatus, seqOutStatus, isReplacing)
    End Function

    ''' <summary>
    ''' The lifecycle decides the shape of the result. Draft and Rejected give the inclusion code
    ''' alone. Active keeps that code but shows badge AP. The pending and excluded states append an
    ''' operation code chosen by the outbound status. For example, Excluded with Approved outbound,
    ''' Eval inbound and replacing gives SystemCode "RE-RX" and badge "XR".
    ''' </summary>
    Private Shared Function BuildStatusInfo(state As DossierFileState, seqInStatus As EctdSequenceStatus, seqOutStatus As EctdSequenceStatus, isReplacing As Boolean) As EctdFileStatusInfo
        ' Only regular dossier files with no diagnostic get a status. Returning Nothing here
        ' yields a default structure, so callers must test SystemCode for emptiness.
        If state Is Nothing OrElse state.NodeKind <> DossierFileNodeKind.RegularDossierFile OrElse state.Diagnostic <> DossierFileDiagnosticState.None Then
            Return Nothing
        End If

        Dim inPart = BuildInPart(seqInStatus, isReplacing)
        If String.IsNullOrWhiteSpace(inPart) Then
            Return Nothing
        End If

        Select Case state.Lifecycle
            Case DossierFileLifecycleState.Draft, DossierFileLifecycleState.Rejected
                Return New EctdFileStatusInfo() With {
                    .SystemCode = inPart,
                    .UIBadge = inPart
                }

            Case DossierFileLifecycleState.Active
                Return New EctdFileStatusInfo() With {
                    .SystemCode = inPart,
                    .UIBadge = "AP"
                }

            Case DossierFileLifecycleState.PendingDelete
                ' A pending deletion needs the outbound sequence still in draft or evaluation; a
                ' rejected or approved outbound sequence yields no status.
                Select Case seqOutStatus
                    Case EctdSequenceStatus.Draft
                        Return BuildTwoPartStatus(inPart, "DT", "TD")
                    Case EctdSequenceStatus.Eval
                        Return BuildTwoPartStatus(inPart, "DE", "ED")
                    Case Else
                        Return Nothing
                End Select

            Case DossierFileLifecycleState.PendingReplace
                Select Case seqOutStatus
                    Case EctdSequenceStatus.Draft
                        Return BuildTwoPartStatus(inPart, "RT", "TR")
                    Case EctdSequenceStatus.Eval
                        Return BuildTwoPartStatus(inPart, "RE", "ER")
                    Case Else
                        Return Nothing
                End Select

            Case DossierFileLifecycleState.Excluded
                Select Case seqOutStatus
                    Case EctdSequenceStatus.Draft, EctdSequenceStatus.Eval
                        ' Draft and Eval outbound share one operation code, and the badge repeats
                        ' it; for example, not replacing with Draft inbound gives "NT-DE" and
                        ' badge "DE".
                        Return If(isReplacing, BuildTwoPartStatus(inPart, "RE", "RE"), BuildTwoPartStatus(inPart, "DE", "DE"))
                    Case EctdSequenceStatus.Approved
                        ' Approved outbound gives operation code DX or RX, while the badge
                        ' reverses the letters to XD or XR.
                        Return If(isReplacing, BuildTwoPartStatus(inPart, "RX", "XR"), BuildTwoPartStatus(inPart, "DX", "XD"))
                    Case Else
                        Return Nothing
                End Select

            Case Else
                Return Nothing
        End Select
    End Function

    Private Shared Function BuildTwoPartStatus(inPart As String, outPart As String, uiBadge As String) As EctdFileStatusInfo
        If String.IsNullOrWhiteSpace(inPart) OrElse String.IsNullOrWhiteSpace(outPart) Then
            Return Nothing
        End If

        Return New EctdFileStatusInfo() With {
            .SystemCode = inPart & "-" & outPart,
            .UIBadge = uiBadge
        }
    End Function

    ''' <summary>
    ''' The replacing flag picks between paired codes; for example, Eval gives "RE" when replacing
    ''' and "NE" otherwise, and Approved gives "AR" or "AN". Any other enum value gives an empty
    ''' string, which BuildStatusInfo treats as no status.
    ''' </summary>
    Private Shared Function BuildInPart(seqInStatus As EctdSequenceStatus, isReplacing As Boolean) As String
        Select Case seqInStatus
            Case EctdSequenceStatus.Draft
                Return If(isReplacing, "RT", "NT")
            Case EctdSequenceStatus.Eval
                Return If(isReplacing, "RE", "NE")
            Case EctdSequenceStatus.Rejected
                Return If(isReplacing, "RJ", "NJ")
            Case EctdSequenceStatus.Approved
                Return If(isReplacing, "AR", "AN")
            Case Else
                Return ""
        End Select
    End Function

    Private Shared Function ParseSequenceStatus(sequenceValue As String) As EctdSequenceStatus
        ' Blank text, text without a dash, an empty suffix and an unrecognised suffix all fall
        ' back to Draft, so this parser never reports failure.
        If String.IsNullOrWhiteSpace(sequenceValue) Then Return EctdSequenceStatus.Draft

        Dim dashIndex = sequenceValue.IndexOf("-"c)
        If dashIndex < 0 Then Return EctdSequenceStatus.Draft

        ' Only the text after the first dash counts. "X-iii" becomes "III" and maps to Eval, but
        ' "A-B-II" leaves "B-II", which falls back to Draft.
        Dim seqCode = sequenceValue.Substring(dashIndex + 1).Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(seqCode) Then Return EctdSequenceStatus.Draft

        Select Case seqCode
            Case "N0", "I"
                Return EctdSequenceStatus.Draft
            Case "II", "III"
                Return EctdSequenceStatus.Eval
            Case "IV"
                Return EctdSequenceStatus.Rejected
            Case "V"
                Return EctdSequenceStatus.Approved
            Case Else
                Return EctdSequenceStatus.Draft
        End Select
    End Function

    Private Shared Function ParseSequenceProtectType(sequenceProtectTypeCode As String) As EctdSequenceStatus
        ' Null is treated as empty; empty and unknown codes map to Draft, the same as in the text
        ' parser.
        Select Case If(sequenceProtectTypeCode, "").Trim()
            Case "", "0", "1"
                Return EctdSequenceStatus.Draft
            Case "2", "3"
                Return EctdSequenceStatus.Eval
            Case "4"
                Return EctdSequenceStatus.Rejected
            Case "5"
                Return EctdSequenceStatus.Approved
            Case Else
                Return EctdSequenceStatus.Draft
        End Select
    End Function
End Class
