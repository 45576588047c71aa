Option Strict On
Option Explicit On
Option Infer On

Namespace Ectd
''' <summary>
''' Cible sémantique issue du dictionnaire des validations eAEU :
''' identifiant, section, code, libellé et contexte.
''' </summary>
Public NotInheritable Class EctdEaeuTarget
    ''' <summary>
    ''' Each property defaults to an empty string, so an unassigned one reads "" rather than
    ''' Nothing.
    ''' </summary>
    Public Property Id As String = ""
    Public Property Section As String = ""
    Public Property Code As String = ""
    Public Property Caption As String = ""
    Public Property Context As String = ""
End Class
End Namespace
