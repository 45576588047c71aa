' Holds one backup sequence's number, protection type and country.
Option Strict On
Option Explicit On

Public NotInheritable Class ProjectBackupSequenceState

    Public Property Number As Integer
    Public Property ProtectionType As Integer
    Public Property Country As String = ""

End Class
