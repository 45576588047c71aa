Imports System.IO
Imports LorvaRo.Automation

Public Class ProjectSessionTests
    Implements IDisposable

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "lorvaro-sessions-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(_root, True)
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub ExclusiveOperationKeepsOtherWritersOutUntilDisposed()
        Dim context = DossierOperationContext.Create(DossierOperationKind.RegulatoryExport)
        Dim session = HeadlessProjectOperationSessionManager.AcquireExclusive(context, _root)
        Try
            Assert.Contains(HeadlessProjectOperationSessionManager.GetActiveSessions(), Function(s) s.SessionId = session.SessionId)
            ' A second headless operation and a desktop writer both see lock contention.
            Dim second = Assert.ThrowsAny(Of IOException)(Function() HeadlessProjectOperationSessionManager.AcquireExclusive(context, _root))
            Assert.Equal(ProjectWriteLockFailureKind.Contention, ProjectWriteLockErrorPolicy.ClassifyProjectWriteLockFailure(second))
            Dim desktop = Assert.ThrowsAny(Of IOException)(Function() ProjectWriteSessionLease.Acquire(Path.Combine(_root, "TRANS")))
            Assert.True(FileLockErrorPolicy.IsFileLockContention(desktop))
            Assert.Contains(session.SessionId, File.ReadAllText(Path.Combine(_root, "TRANS", ProjectWriteSessionLease.OwnerFileName)))
        Finally
            session.Dispose()
        End Try

        Assert.DoesNotContain(HeadlessProjectOperationSessionManager.GetActiveSessions(), Function(s) s.SessionId = session.SessionId)
        Using ProjectWriteSessionLease.Acquire(Path.Combine(_root, "TRANS"))
        End Using
    End Sub
End Class
