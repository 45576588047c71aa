''' <summary>
''' Outcome of an actual-data-cut access check; Allowed is 0 and is the default.
''' </summary>
Public Enum DossierActualDataCutAccessDecision
    Allowed = 0
    ProjectNotWritable
    AdministratorAuthorizationRequired
End Enum
