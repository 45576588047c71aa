' Carries the output of EU asset validation: an applicability state nested in the validator,
' immutable findings whose text fields are never null, and a result pairing an outcome with a
' fixed list of findings.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Namespace Ectd.Validation

    Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

        ''' <summary>
        ''' Unknown is zero, so an unassigned field of this enum reads as Unknown rather than either
        ''' decided state.
        ''' </summary>
        Private Enum UuidApplicability
            Unknown = 0
            NotApplicable = 1
            Required = 2
        End Enum

    End Class


    Friend NotInheritable Class EctdEuVc82AssetFinding

        Public Sub New(severity As EctdValidationSeverity,
                        code As String,
                        message As String,
                        sequenceNumber As String,
                        relativePath As String,
                        Optional leafId As String = Nothing)

            Me.Severity = severity
            ' Each Nothing string becomes String.Empty, so callers can compare or join these
            ' properties without null checks; an omitted leafId also ends up empty.
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
            Me.SequenceNumber = If(sequenceNumber, String.Empty)
            Me.RelativePath = If(relativePath, String.Empty)
            Me.LeafId = If(leafId, String.Empty)
        End Sub

        Public ReadOnly Property Severity As EctdValidationSeverity
        Public ReadOnly Property Code As String
        Public ReadOnly Property Message As String
        Public ReadOnly Property SequenceNumber As String
        Public ReadOnly Property RelativePath As String
        Public ReadOnly Property LeafId As String

    End Class


    Friend NotInheritable Class EctdEuVc82AssetValidationResult

        Public Sub New(outcome As EctdEuVc82AssetOutcome,
                        findings As IEnumerable(Of EctdEuVc82AssetFinding))

            Me.Outcome = outcome
            ' ToList copies the sequence once here, so later changes to the caller's source don't
            ' reach Findings; passing Nothing throws ArgumentNullException.
            Me.Findings = findings.ToList()
        End Sub

        Public ReadOnly Property Outcome As EctdEuVc82AssetOutcome
        Public ReadOnly Property Findings As IReadOnlyList(Of EctdEuVc82AssetFinding)

    End Class

End Namespace
