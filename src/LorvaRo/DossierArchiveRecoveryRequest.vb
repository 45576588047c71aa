Imports System.IO

''' <summary>
''' Represents archive identity and expected hash data needed to recover one dossier XML payload.
''' </summary>
Public Class DossierArchiveRecoveryRequest

    ''' <summary>
    ''' Gets or sets the dossier node identifier.
    ''' </summary>
    Public Property NodeId As String

    ''' <summary>
    ''' Gets or sets the dossier payload document identifier.
    ''' </summary>
    Public Property DocId As String

    ''' <summary>
    ''' Gets or sets the dossier sequence number.
    ''' </summary>
    Public Property Sequence As Integer

    ''' <summary>
    ''' Gets or sets the dossier payload file name.
    ''' </summary>
    Public Property FileName As String

    ''' <summary>
    ''' Gets or sets the full target path where recovered payload must be extracted.
    ''' </summary>
    Public Property TargetPath As String

    ''' <summary>
    ''' Gets or sets the expected integrity hashes.
    ''' </summary>
    Public Property Hashes As DossierIntegrityHashes

    ''' <summary>
    ''' Initializes a new dossier archive recovery request.
    ''' </summary>
    Public Sub New()
        ' Hashes starts as an empty instance, so expected values can be filled in without a null
        ' check. The setter still accepts Nothing.
        Hashes = New DossierIntegrityHashes()
    End Sub

End Class

''' <summary>
''' Represents one discovered dossier-related payload file inside an archive.
''' </summary>
Public Class DossierSequenceArchive

    ''' <summary>
    ''' Gets or sets the detected dossier sequence.
    ''' </summary>
    Public Property Sequence As Integer

    ''' <summary>
    ''' Gets or sets the archive file path.
    ''' </summary>
    Public Property FilePath As String

End Class
