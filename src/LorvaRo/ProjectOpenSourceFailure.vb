''' <summary>
''' Reasons a project open source fails; None is 0 and is the default.
''' </summary>
Friend Enum ProjectOpenSourceFailure
    None = 0
    ProjectFolderMissing
    ProjectPathTooLong
    BackupArchiveMissing
    ProjectFilesMissing
    ProjectMetadataMissing
    BackupMetadataMissing
End Enum
