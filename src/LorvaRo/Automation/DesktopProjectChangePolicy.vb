' Holds one boolean switch and three caller-supplied delegates, two of which receive an open
' SQLite connection and its transaction.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Automation
    Friend NotInheritable Class DesktopProjectChangePolicy
        Public Property UseDesktopFileConventions As Boolean
        Public Property NormalizeRename As Func(Of String, String, String)
        ''' <summary>
        ''' This delegate returns a callback that takes a ProjectChangeItem, rather than doing the
        ''' work directly.
        ''' </summary>
        Public Property PrepareChange As Func(Of SQLite.SQLiteConnection, SQLite.SQLiteTransaction, ProjectChange, Action(Of ProjectChangeItem))
        Public Property BeforeCommit As Action(Of SQLite.SQLiteConnection, SQLite.SQLiteTransaction, ProjectChangesResult)
    End Class
End Namespace
