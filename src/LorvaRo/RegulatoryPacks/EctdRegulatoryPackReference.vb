Option Explicit On
Option Strict On

Namespace RegulatoryPacks
''' <summary>
''' Reference de pack reglementaire figee dans un projet.
''' </summary>
Public NotInheritable Class EctdRegulatoryPackReference
    ''' <summary>Identifiant du profil eCTD.</summary>
    Public Property ProfileId As String = String.Empty

    ''' <summary>Identifiant du pack.</summary>
    Public Property PackId As String = String.Empty

    ''' <summary>Version du pack.</summary>
    Public Property PackVersion As String = String.Empty

    ''' <summary>Empreinte SHA-256 du manifeste.</summary>
    Public Property ManifestSha256 As String = String.Empty

End Class
End Namespace
