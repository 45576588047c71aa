''' <summary>
''' Central catalog for application type numeric codes and automation aliases.
''' </summary>
Public NotInheritable Class DossierApplicationTypeCatalog

    ''' <summary>
    ''' Represents the archived blank application type value.
    ''' </summary>
    Public Const EmptyApplicationTypeNx As Integer = -1

    ''' <summary>
    ''' Represents a new registration application type.
    ''' </summary>
    Public Const NewRegistrationApplicationTypeNx As Integer = 0

    ''' <summary>
    ''' Represents a transformation application type.
    ''' </summary>
    Public Const TransformationApplicationTypeNx As Integer = 1

    ''' <summary>
    ''' Represents a variation application type.
    ''' </summary>
    Public Const VariationApplicationTypeNx As Integer = 2

    ''' <summary>
    ''' Represents a registration confirmation application type.
    ''' </summary>
    Public Const RegistrationConfirmationApplicationTypeNx As Integer = 3

    ''' <summary>
    ''' Represents an answer-on-request application type.
    ''' </summary>
    Public Const AnswerOnRequestApplicationTypeNx As Integer = 4

    ''' <summary>
    ''' Represents a joined variation application type.
    ''' </summary>
    Public Const JoinedVariationApplicationTypeNx As Integer = 5

    ''' <summary>
    ''' Represents an extension application type.
    ''' </summary>
    Public Const RegistrationExtensionApplicationTypeNx As Integer = 6

    ''' <summary>
    ''' Prevents instantiation of the catalog helper.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the export filename prefix for an application type code.
    ''' </summary>
    ''' <param name="applicationTypeNx">The numeric application type code.</param>
    ''' <returns>The symbolic export prefix.</returns>
    Public Shared Function GetExportPrefix(applicationTypeNx As Integer) As String
        ' Codes outside 0 to 6, including EmptyApplicationTypeNx (-1), fall through to "UNKN".
        Select Case applicationTypeNx
            ' These prefixes become part of export file names. Changing one changes the names
            ' produced for that type.
            Case NewRegistrationApplicationTypeNx : Return "NREG"
            Case TransformationApplicationTypeNx : Return "TRAN"
            Case VariationApplicationTypeNx : Return "VARI"
            Case RegistrationConfirmationApplicationTypeNx : Return "CONF"
            Case AnswerOnRequestApplicationTypeNx : Return "ANSW"
            Case JoinedVariationApplicationTypeNx : Return "JOIN"
            Case RegistrationExtensionApplicationTypeNx : Return "AEXR"
            Case Else : Return "UNKN"
        End Select
    End Function

    ''' <summary>
    ''' Returns the automation script alias for an application type code.
    ''' </summary>
    ''' <param name="applicationTypeNx">The numeric application type code.</param>
    ''' <returns>The automation script alias used by JSON configurations.</returns>
    Public Shared Function GetAutomationName(applicationTypeNx As Integer) As String
        ' Codes outside 0 to 6, including -1, return "unknown". JSON configurations use these
        ' aliases, so renaming one affects every configuration that names it.
        Select Case applicationTypeNx
            Case NewRegistrationApplicationTypeNx : Return "new-registration"
            Case TransformationApplicationTypeNx : Return "transformation"
            Case VariationApplicationTypeNx : Return "variation"
            Case RegistrationConfirmationApplicationTypeNx : Return "confirmation"
            Case AnswerOnRequestApplicationTypeNx : Return "answer"
            Case JoinedVariationApplicationTypeNx : Return "joined-variation"
            Case RegistrationExtensionApplicationTypeNx : Return "extension"
            Case Else : Return "unknown"
        End Select
    End Function

End Class
